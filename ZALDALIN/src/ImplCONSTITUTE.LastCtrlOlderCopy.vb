' Before a remittance is sent, each of its transfers is checked to see whether its operation date
' is at least today plus a deadline in days, read from the transfer's profile. Depending on the
' CORRECT_DATE_OF_REM option, a late transfer either has its date moved forward or gets status 19
' or 13. Each change gets a status history row, and XML report fragments are written when asked
' for. A second routine moves eligible remittances in status 2 or 3 to status 7 and adds a history
' row for each. Both routines build SQL text in one StringBuilder, which is emptied after every
' statement, and run it on the caller's shared ADODB.Command. Dsn_FiType chooses between
' SYSDATE/trunc date syntax (value 2) and getdate() syntax.
Imports ADODB
Imports System.IO
Imports DTSCOMMONPAY


Public Class ImplCONSTITUTE
    Inherits BASE
    ''' <summary>
    ''' Returns the CORRECT_DATE_OF_REM value ("0", "1" or "2") when at least one transfer failed
    ''' the deadline check, and an empty string otherwise, including when the option holds any other
    ''' value. The caller's command object is reused for every statement, so each recordset is
    ''' closed before the next Execute.
    ''' </summary>
    Private Function m_LastCtrlBeforeSend(ByVal p_strIdRemise As String, ByVal p_strVirType As String, ByRef p_oCmd As ADODB.Command, ByRef p_objOption As REQUESTDATA, ByRef p_oRptFile As StreamWriter) As String
        Dim l_strErrKey As String = ""
        Dim l_objStrBuild As New System.Text.StringBuilder("", 512)
        Dim l_objRs As ADODB.Recordset = Nothing
        Dim l_strretMaxDate As String = ""
        Dim l_arrParam As [Array]
        Dim l_iLoop As Integer
        Dim l_strVpDTRem As String = ""
        Dim l_strDTremiseAdapt As String = ""
        Dim l_bImpact As Boolean = False
        Dim l_strProfil_Code As String = ""
        Dim l_strLastIdProf As String = ""
        ' Opens the per-remittance report element. The matching close is written at the end on
        ' every normal return, so callers get a balanced <trs> even when nothing is checked.
        If Gen_Rpt AndAlso p_oRptFile IsNot Nothing Then
            p_oRptFile.Write("<trs idrm=""{0}"">", p_strIdRemise)
        End If
        ' Only options 0, 1 and 2 run the check. Any other value skips straight to closing the
        ' report element.
        If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "0") = 0 OrElse _
            String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "1") = 0 OrElse _
            String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "2") = 0 Then
            l_objStrBuild.Append("SELECT IDTRSVIR,IDPROFIL FROM DTSPAYVIR VIR WHERE VPNAME = '")
            l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
            l_objStrBuild.Append("' AND IDREMISE = ")
            ' CLng makes a non-numeric id throw, so only a number reaches the SQL text rather than
            ' quoted input.
            l_objStrBuild.Append(CLng(p_strIdRemise))
            l_objStrBuild.Append(" AND VIR_TYPE = ")
            l_objStrBuild.Append(CLng(p_strVirType))
            p_oCmd.CommandText = l_objStrBuild.ToString()
            l_objStrBuild.Remove(0, l_objStrBuild.Length)
            l_objRs = p_oCmd.Execute()
            If Not l_objRs.EOF Then
                ' GetRows returns fields in the first dimension and rows in the second, so
                ' GetValue(0, i) is IDTRSVIR and GetValue(1, i) is IDPROFIL. The recordset is
                ' closed before the loop so the command can run other queries.
                l_arrParam = l_objRs.GetRows()
                l_objRs.Close()
                l_objRs = Nothing

                For l_iLoop = 0 To l_arrParam.GetLength(1) - 1
                    l_bImpact = False
                    ' The profile name and deadline are looked up only when IDPROFIL differs from
                    ' the previous row's. Without an ORDER BY, a profile that reappears later is
                    ' simply looked up again. When the id repeats, l_strVpDTRem carries over from
                    ' the earlier row.
                    If String.Compare(l_strLastIdProf, l_arrParam.GetValue(1, l_iLoop).ToString()) <> 0 Then
                        l_strLastIdProf = l_arrParam.GetValue(1, l_iLoop).ToString()
                        l_objStrBuild.Append("select PROFORMNAME from DTSPAYPROFIL_PAY PROFIL_PAY WHERE IDPROFIL = ")
                        l_objStrBuild.Append(l_arrParam.GetValue(1, l_iLoop).ToString())
                        p_oCmd.CommandText = l_objStrBuild.ToString()
                        l_objStrBuild.Remove(0, l_objStrBuild.Length)
                        l_objRs = p_oCmd.Execute()
                        If Not l_objRs.EOF Then
                            l_strProfil_Code = l_objRs.Fields("PROFORMNAME").Value.ToString()
                        End If
                        l_objRs.Close()
                        l_objRs = Nothing
                        ' Each transfer type 1 to 6 reads its own deadline key from the profile.
                        ' Any other type leaves l_strVpDTRem as it was, which is empty on the
                        ' first profile, so no check runs.
                        If String.Compare(p_strVirType, "1") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "Vtremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "2") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "Vdremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "3") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "Viremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "4") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "Vcremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "5") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "chqremittancedeadline", "")
                        ElseIf String.Compare(p_strVirType, "6") = 0 Then
                            l_strVpDTRem = GetValueProfilEx(Service_Name, Dsn_App, l_strProfil_Code, "prremittancedeadline", "")
                        End If
                    End If


                    ' An empty deadline means the profile sets no rule, so the transfer is neither
                    ' checked, reported nor changed.
                    If Not String.IsNullOrEmpty(l_strVpDTRem) Then
                        ' The deadline text is pasted into the SQL as a number of days added to
                        ' today at midnight. Example: with a deadline of "2" and today as day D,
                        ' the threshold is D+2 00:00. An OP_DATE of D+1 gives DATA = 0, and an
                        ' OP_DATE of D+2 gives DATA = 1.
                        l_strretMaxDate = l_strVpDTRem         'FB 9910
                        l_objStrBuild.Append("SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,")
                        'FB 0018087
                        If Dsn_FiType = 2 Then
                            'modify to TRUNC(SYSDATE)  becouse GetDate()
                            l_objStrBuild.Append("CASE WHEN OP_DATE ")
                            ' trunc(SYSDATE) drops the time of day, so the comparison is against
                            ' midnight plus whole days.
                            l_objStrBuild.Append(" >= trunc(SYSDATE) + ")
                            l_objStrBuild.Append(l_strretMaxDate)
                            l_objStrBuild.Append(" THEN 1 ELSE 0 END AS DATA")
                        Else
                            l_objStrBuild.Append("CASE WHEN OP_DATE ")
                            ' Casting getdate() to float and flooring it drops the time portion.
                            ' Any Dsn_FiType other than 2, including 3, uses this form here.
                            l_objStrBuild.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                            l_objStrBuild.Append(l_strretMaxDate)
                            l_objStrBuild.Append(" THEN 1 ELSE 0 END AS DATA")
                        End If
                        l_objStrBuild.Append(" FROM DTSPAYVIR VIR WHERE VPNAME='")
                        l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                        l_objStrBuild.Append("' AND IDTRSVIR = ")
                        l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                        p_oCmd.CommandText = l_objStrBuild.ToString()
                        l_objStrBuild.Remove(0, l_objStrBuild.Length)
                        l_objRs = p_oCmd.Execute()
                        If Not l_objRs.EOF Then
                            ' DATA <> 1 means OP_DATE falls before the threshold. If the transfer
                            ' row is not found (EOF), it is treated as not impacted.
                            If CType(l_objRs.Fields("DATA").Value, Integer) <> 1 Then
                                l_strErrKey = p_objOption.Item("CORRECT_DATE_OF_REM").ToString()
                                l_bImpact = True
                                If Gen_Rpt AndAlso p_oRptFile IsNot Nothing Then
                                    ' Thread locale 1033 gets a month-first date in the report;
                                    ' any other locale gets day-first.
                                    If GetThreadLocale() = 1033 Then
                                        l_strDTremiseAdapt = CType(l_objRs.Fields("OP_DATE").Value, Date).ToString("MM/dd/yyyy")
                                    Else
                                        l_strDTremiseAdapt = CType(l_objRs.Fields("OP_DATE").Value, Date).ToString("dd/MM/yyyy")
                                    End If
                                    ' Option 1 reports the transfer as a <cdrm> element and option
                                    ' 2 as a <row> element. Option 0 writes nothing per transfer.
                                    ' The reference is wrapped in CDATA, and the amount is rounded
                                    ' to three decimals before FormatISOAmount formats it with the
                                    ' currency.
                                    If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "1") = 0 Then

                                        p_oRptFile.Write("<cdrm><id>{0}</id><ref><![CDATA[{1}]]></ref><date>{2}</date><a>{3}</a><c>{4}</c></cdrm>", _
                                                        l_objRs.Fields("IDTRSVIR").Value.ToString(), _
                                                        l_objRs.Fields("REFERENCE").Value.ToString(), _
                                                        l_strDTremiseAdapt, _
                                                        FormatISOAmount(l_objRs.Fields("CURRENCY_AMOUNT").Value.ToString(), Math.Round(AmountToDbl(l_objRs.Fields("AMOUNT").Value.ToString()), 3)), _
                                                        l_objRs.Fields("CURRENCY_AMOUNT").Value.ToString())
                                    ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "2") = 0 Then

                                        p_oRptFile.Write("<row><id>{0}</id><ref><![CDATA[{1}]]></ref><date>{2}</date><a>{3}</a><c>{4}</c></row>", _
                                                        l_objRs.Fields("IDTRSVIR").Value.ToString(), _
                                                        l_objRs.Fields("REFERENCE").Value.ToString(), _
                                                        l_strDTremiseAdapt, _
                                                        FormatISOAmount(l_objRs.Fields("CURRENCY_AMOUNT").Value.ToString(), Math.Round(AmountToDbl(l_objRs.Fields("AMOUNT").Value.ToString()), 3)), _
                                                        l_objRs.Fields("CURRENCY_AMOUNT").Value.ToString())
                                    End If
                                End If
                            End If
                        End If
                        l_objRs.Close()
                        l_objRs = Nothing
                        ' The database change depends on the option. Option 1 corrects the date,
                        ' option 0 sets status 19, and option 2 sets status 13.
                        If l_bImpact = True Then

                            If String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "1") = 0 Then
                                ' The history row (status 6, cause 10) copies OP_DATE from
                                ' DTSPAYVIR through INSERT ... SELECT. It must run before the
                                ' UPDATE below so the history keeps the date that was replaced.
                                l_objStrBuild.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE, OP_DATE) ")
                                l_objStrBuild.Append(" select ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(",6,{fn now()}")
                                l_objStrBuild.Append(",'")
                                l_objStrBuild.Append(Replace(User_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                l_objStrBuild.Append(",N'")
                                l_objStrBuild.Append(FullUser_Name.Replace("'", "''"))
                                l_objStrBuild.Append("',10,VIR.OP_DATE FROM DTSPAYVIR VIR WHERE IDTRSVIR = ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(" AND VPNAME = '")
                                l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                                ' OP_DATE is set to exactly the threshold used in the check.
                                ' Because the check uses >=, a later run gives DATA = 1 and does
                                ' not flag the transfer again.
                                If Dsn_FiType = 2 Then
                                    l_objStrBuild.Append("UPDATE DTSPAYVIR SET OP_DATE = trunc(SYSDATE) + ")
                                    l_objStrBuild.Append(l_strVpDTRem)
                                    l_objStrBuild.Append(" WHERE IDTRSVIR = ")
                                    l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                    l_objStrBuild.Append(" AND VPNAME = '")
                                    l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                                    l_objStrBuild.Append("'")
                                Else
                                    l_objStrBuild.Append("UPDATE DTSPAYVIR SET OP_DATE = CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                    l_objStrBuild.Append(l_strVpDTRem)
                                    l_objStrBuild.Append(" WHERE IDTRSVIR = ")
                                    l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                    l_objStrBuild.Append(" AND VPNAME = '")
                                    l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                                    l_objStrBuild.Append("'")
                                End If

                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "0") = 0 Then
                                ' Option 0 leaves the date alone and sets the transfer to status
                                ' 19, then records a history row with cause 6 and the same user
                                ' columns.
                                l_objStrBuild.Append("UPDATE DTSPAYVIR SET STATUS = 19 WHERE IDTRSVIR = ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(" AND VPNAME = '")
                                l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                l_objStrBuild.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) ")
                                l_objStrBuild.Append(" values ( ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(",19,{fn now()}")
                                l_objStrBuild.Append(",'")
                                l_objStrBuild.Append(Replace(User_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                l_objStrBuild.Append(",N'")
                                l_objStrBuild.Append(FullUser_Name.Replace("'", "''"))
                                l_objStrBuild.Append("',6)")
                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            ElseIf String.Compare(p_objOption.Item("CORRECT_DATE_OF_REM").ToString(), "2") = 0 Then
                                ' Option 2 leaves the date alone and sets the transfer to status
                                ' 13, then records a history row with cause 6.
                                l_objStrBuild.Append("UPDATE DTSPAYVIR SET STATUS = 13 WHERE IDTRSVIR = ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(" AND VPNAME = '")
                                l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                l_objStrBuild.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) ")
                                l_objStrBuild.Append(" values ( ")
                                l_objStrBuild.Append(l_arrParam.GetValue(0, l_iLoop).ToString())
                                l_objStrBuild.Append(",13,{fn now()}")
                                l_objStrBuild.Append(",'")
                                l_objStrBuild.Append(Replace(User_Name, "'", "''"))
                                l_objStrBuild.Append("'")
                                l_objStrBuild.Append(",N'")
                                l_objStrBuild.Append(FullUser_Name.Replace("'", "''"))
                                l_objStrBuild.Append("',6)")
                                p_oCmd.CommandText = l_objStrBuild.ToString()
                                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            End If
                        End If
                    End If
                Next
            Else
                ' The remittance has no transfers of this type, so the empty recordset is closed
                ' and an empty key is returned.
                l_objRs.Close()
                l_objRs = Nothing
            End If
        End If
        If Gen_Rpt AndAlso p_oRptFile IsNot Nothing Then
            p_oRptFile.Write("</trs>")
        End If
        l_objStrBuild = Nothing
        ' Every impacted transfer sets the key to the same option value, so the result is either
        ' that value or "".
        Return l_strErrKey
    End Function

    ''' <summary>
    ''' Moves each eligible remittance of the given transfer type to status 7 and logs it in
    ''' DTSPAYSTATUS_REMISE. Any error frees the recordset and is raised again as a COM exception
    ''' with code 11021.
    ''' </summary>
    Private Sub m_ProcessRmForGen(ByRef p_oCmd As ADODB.Command, ByVal p_strVirType As String, ByRef p_objOption As REQUESTDATA)
        Dim l_objStrBuild As New System.Text.StringBuilder("", 512)
        Dim l_objRs As ADODB.Recordset = Nothing
        Try

            'FB 0018087
            'Processus de r´┐¢cuperation des remises non totalement rejet´┐¢es
            l_objStrBuild.Append("SELECT VIR.IDREMISE FROM DTSPAYVIR VIR,DTSPAYCAT_TRANS_PAY CAT_TRANS_PAY,DTSPAYREMISE REMISE WHERE REMISE.STATUS IN (2,3) AND REMISE.IDREMISE = VIR.IDREMISE ")
            l_objStrBuild.Append(" AND VIR.VIR_TYPE = ")
            l_objStrBuild.Append(CLng(p_strVirType))
            l_objStrBuild.Append(" AND VIR.VPNAME = '")
            l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
            l_objStrBuild.Append("' AND VIR.IDCAT = CAT_TRANS_PAY.IDCAT")
            l_objStrBuild.Append(" AND CAT_TRANS_PAY.TYPETRANS = ")
            l_objStrBuild.Append(CLng(p_strVirType))
            l_objStrBuild.Append(" AND CAT_TRANS_PAY.VPNAME = '")
            l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
            l_objStrBuild.Append("' AND  VIR.IDBATCH IS NULL AND VIR.IDREMISE not in (")
            l_objStrBuild.Append(" SELECT TRSWITHRMVAL.IDREMISE FROM DTSPAYTRSWITHRMVAL TRSWITHRMVAL WHERE ")
            l_objStrBuild.Append(" TRSWITHRMVAL.VPNAME = '")
            l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
            l_objStrBuild.Append("'")
            l_objStrBuild.Append(" AND TRSWITHRMVAL.VIR_TYPE = ")
            l_objStrBuild.Append(CLng(p_strVirType))
            l_objStrBuild.Append(")")
            ' A transfer is eligible when its category has no DAYBEFOREEXECGEN, or when now is at
            ' least OP_DATE minus that many days. Example: OP_DATE day 10 at 00:00 with
            ' DAYBEFOREEXECGEN 3 becomes eligible from day 7 at 00:00. The current time is not
            ' truncated here. GROUP BY returns each remittance once, however many of its transfers
            ' qualify.
            If Dsn_FiType = 2 Then
                l_objStrBuild.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN SYSDATE >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            ElseIf Dsn_FiType = 3 Then
                l_objStrBuild.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN CURRENT_TIMESTAMP >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            Else
                l_objStrBuild.Append(" AND CASE WHEN CAT_TRANS_PAY.DAYBEFOREEXECGEN IS NULL THEN 1 WHEN GetDate() >= VIR.OP_DATE - CAT_TRANS_PAY.DAYBEFOREEXECGEN THEN 1 ELSE 0 END = 1 GROUP BY VIR.IDREMISE")
            End If
            p_oCmd.CommandText = l_objStrBuild.ToString()
            l_objStrBuild.Remove(0, l_objStrBuild.Length)
            l_objRs = p_oCmd.Execute()
            ' The UPDATE and INSERT statements run through the same Command while this recordset
            ' stays open and is read row by row.
            While Not l_objRs.EOF

                ' For each remittance, the status update is followed by its history row, both
                ' stamped with the current user names. Quotes are doubled so the names fit inside
                ' SQL literals.
                l_objStrBuild.Append(" UPDATE DTSPAYREMISE SET STATUS = 7 WHERE VPNAME = '")
                l_objStrBuild.Append(Replace(Entity_Name, "'", "''"))
                l_objStrBuild.Append("' AND IDREMISE = ")
                l_objStrBuild.Append(l_objRs.Fields("IDREMISE").Value.ToString())
                p_oCmd.CommandText = l_objStrBuild.ToString()
                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                l_objStrBuild.Append("INSERT INTO DTSPAYSTATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                l_objStrBuild.Append(l_objRs.Fields("IDREMISE").Value.ToString())
                l_objStrBuild.Append(",7,{fn now()},'")
                l_objStrBuild.Append(Replace(User_Name, "'", "''"))
                l_objStrBuild.Append("',N'")
                l_objStrBuild.Append(FullUser_Name.Replace("'", "''"))
                l_objStrBuild.Append("')")
                p_oCmd.CommandText = l_objStrBuild.ToString()
                l_objStrBuild.Remove(0, l_objStrBuild.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                l_objRs.MoveNext()
            End While

            l_objRs.Close()
            l_objRs = Nothing

        Catch ex As Exception
            ' The shared WriteStackTrace flag means only the first error raised includes the stack
            ' trace, inside an HTML comment. Once the flag is set, later errors carry just the
            ' message.
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11021]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11021]" & ex.Message)
            End If
        Finally
            ' The builder is released whether the routine finishes or fails.
            l_objStrBuild = Nothing
        End Try
    End Sub
End Class

' Fills the empty fields of one pending transfer row from a named import template and logs each
' change it makes. The method reads the template row that matches the transfer's type and the
' entity, then walks its columns. For each column where the template holds a value and the
' transfer field is empty, or where template values are forced, it adds a SET clause. It then
' sends a single UPDATE against DTSPAYVIR_TMP, keyed by the transfer's IDTRSVIR. Each applied
' change is written as an XML item inside one fmdf element per transfer, always to the trace and
' to the caller's report stream when Gen_Rpt is set.
Imports ADODB
Imports System
Imports System.Reflection
Imports System.IO
Imports System.Runtime.InteropServices
Imports SevenZip
Imports DTSCOMMONPAY.DTSCOMMONCLASS
Imports System.Text
Imports System.Security.Principal
Imports DTSSYNCDATA

Partial Public Class ImplIMP
    Inherits BASE

#Region "Module Function"

#Region "m_ModifyDataFromModel"
    ''' <summary>
    ''' Each column in p_strCol, once upper-cased, must also exist in p_objOldValRs and in
    ''' DTSPAYVIR_TMP, because each one is looked up in the old row and written back under the same
    ''' name; a missing column raises and ends in the Catch. When p_strForceModelValues is "1",
    ''' template values overwrite filled fields; any other string lets them fill only empty ones.
    ''' p_hashDesc gives the label id per upper-case column name, and a name missing from it gives
    ''' an empty label attribute.
    ''' </summary>
    Private Sub m_ModifyDataFromModel(ByRef p_oCmd As ADODB.Command, _
                                        ByVal p_strVirType As String, _
                                        ByRef p_objOldValRs As Recordset, _
                                        ByVal p_strModelTemplate As String, _
                                        ByVal p_strForceModelValues As String, _
                                        ByVal p_blnForceCat As Boolean, _
                                        ByRef p_hwdFieldModFile As StreamWriter, _
                                        ByRef p_strCol As StringBuilder, _
                                        ByRef p_hashDesc As Hashtable)
        ' Holds the template query first. After being cleared, it collects the "COLUMN = value,"
        ' clauses that become the SET part of the UPDATE.
        Dim strSQLCmd As New StringBuilder("", 4096)
        Dim strLeftVal As String = Nothing
        Dim strRightVal As String = Nothing
        ' Dates start at Date.MinValue, which is what Nothing means for a Date, and that value
        ' serves below as the marker for "no date".
        Dim dtLeftVal As Date = Nothing
        Dim dtRightVal As Date = Nothing
        Dim strSQLCmdUpdate As New StringBuilder("")
        Dim objNewValRs As Recordset = Nothing
        Dim strColName As String = Nothing
        Dim i As Integer
        Dim fieldType As DataTypeEnum
        Dim iSearchValue As Short

        Try
            ' Opens the per-transfer element. The trace always gets it and the report only when
            ' Gen_Rpt is set. It is closed with </fmdf> before the method returns.
            Trace.TraceInformation("<fmdf id=""{0}"">", p_objOldValRs.Fields("IDTRSVIR").Value.ToString)
            If Gen_Rpt Then
                p_hwdFieldModFile.WriteLine("<fmdf id=""{0}"">", p_objOldValRs.Fields("IDTRSVIR").Value.ToString)
            End If

            ' Each transfer type maps to a VIR_TYPE code: vts 1, vdom 2, vint 3, vcom 4, chq 5,
            ' prelev 6, and the six queries differ only in that code. Matching is exact and
            ' case-sensitive, and a type outside this list builds no query text. LIBELLE and IDCAT
            ' come through a left join, so they are null when the template has no category or the
            ' category is not defined for this entity.
            If String.Compare(p_strVirType, "vts") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(",DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=1 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(", DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=2 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(", DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=3 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(", DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=4 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(", DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=5 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                strSQLCmd.Append("select ")
                strSQLCmd.Append(p_strCol.ToString)
                strSQLCmd.Append(", DTSPAYCAT_TRANS_PAY.LIBELLE,DTSPAYCAT_TRANS_PAY.IDCAT from DTSPAYVIR_TEMPLATE LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY on DTSPAYCAT_TRANS_PAY.TYPETRANS=DTSPAYVIR_TEMPLATE.VIR_TYPE and DTSPAYCAT_TRANS_PAY.IDCAT=DTSPAYVIR_TEMPLATE.IDCAT and DTSPAYCAT_TRANS_PAY.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' where DTSPAYVIR_TEMPLATE.VIR_TYPE=6 AND DTSPAYVIR_TEMPLATE.AS_IMPORT=1 AND DTSPAYVIR_TEMPLATE.VPNAME='")
                strSQLCmd.Append(Entity_Name)
                strSQLCmd.Append("' AND DTSPAYVIR_TEMPLATE.TEMPLATE_NAME=N'")
                strSQLCmd.Append(p_strModelTemplate.Replace("'", "''"))
                strSQLCmd.Append("'")
            End If

            p_oCmd.CommandText = strSQLCmd.ToString
            objNewValRs = p_oCmd.Execute
            ' Emptied so the same builder can collect the SET clauses.
            strSQLCmd.Remove(0, strSQLCmd.Length)
            ' When no importable template of this name exists for the type and entity, the
            ' not-found item goes to the report only, not the trace. The element is then closed
            ' and the transfer is left unchanged. If several rows match, only the first is read
            ' below.
            If objNewValRs.EOF Then
                If Gen_Rpt Then
                    p_hwdFieldModFile.WriteLine("<item><label i=""IDS_IMPMOD_NOFOUND"">{0}</label><old/><new/></item>", p_strModelTemplate.ToString)
                    p_hwdFieldModFile.WriteLine("</fmdf>")
                End If
                Trace.TraceInformation("</fmdf>")
                objNewValRs.Close()
                objNewValRs = Nothing
                Exit Sub
            End If

            ' The category is taken from the template only when p_blnForceCat is set, the
            ' transfer has none and the template has one. An existing IDCAT is never replaced.
            If p_blnForceCat AndAlso String.IsNullOrEmpty(p_objOldValRs.Fields("IDCAT").Value.ToString) AndAlso Not String.IsNullOrEmpty(objNewValRs.Fields("IDCAT").Value.ToString) Then
                If Gen_Rpt Then
                    p_hwdFieldModFile.WriteLine("<item><label i=""IDS_PAY_CATEGORIE""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", String.Empty, objNewValRs.Fields("LIBELLE").Value.ToString)
                End If

                ' The category clause comes first and is appended without quotes. Its report item
                ' shows an empty old value and the category label, and no trace item is written
                ' for it.
                strSQLCmd.Append("IDCAT = ")
                strSQLCmd.Append(objNewValRs.Fields("IDCAT").Value.ToString)
                strSQLCmd.Append(",")
            End If

            ' The columns looked at are exactly those of p_strCol plus LIBELLE and IDCAT, and
            ' those two are skipped below because the category is handled above.
            For i = 0 To (objNewValRs.Fields.Count - 1)
                fieldType = objNewValRs.Fields(i).Type
                strColName = String.Copy(objNewValRs.Fields(i).Name.ToUpper)
                ' A null template value converts to an empty string, so null template fields are
                ' never copied.
                If String.Compare(strColName, "LIBELLE") = 0 OrElse String.Compare(strColName, "IDCAT") = 0 OrElse String.IsNullOrEmpty(objNewValRs.Fields(i).Value.ToString) Then Continue For

                ' adDBTimeStamp is the ADO type reported for datetime columns.
                If fieldType = DataTypeEnum.adDBTimeStamp Then
                    If Not String.IsNullOrEmpty(p_objOldValRs.Fields(strColName).Value.ToString) Then
                        ' The old date is read only when present; otherwise dtLeftVal keeps
                        ' Date.MinValue, which the test below treats as empty.
                        dtLeftVal = p_objOldValRs.Fields(strColName).Value
                    End If
                    If Not String.IsNullOrEmpty(objNewValRs.Fields(strColName).Value.ToString) Then
                        dtRightVal = objNewValRs.Fields(strColName).Value
                    End If

                    'If the old value is equal to Nothing then write it.
                    If Date.Equals(dtLeftVal, Nothing) OrElse String.Compare(p_strForceModelValues, "1") = 0 Then
                        If Not Date.Equals(dtRightVal, Nothing) Then
                            Trace.TraceInformation("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", dtLeftVal.ToString, dtRightVal.ToString, p_hashDesc(strColName))

                            If Gen_Rpt Then
                                p_hwdFieldModFile.WriteLine("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", dtLeftVal.ToString, dtRightVal.ToString, p_hashDesc(strColName))
                            End If

                            strSQLCmd.Append(strColName)
                            strSQLCmd.Append(" = ")
                            ' Only the date part is kept: the value is sent as an ODBC timestamp
                            ' escape of the form {ts 'yyyy-MM-dd 00:00:00'}, so any time of day in
                            ' the template is dropped.
                            strSQLCmd.Append("{ts '")
                            strSQLCmd.Append(dtRightVal.ToString("yyyy-MM-dd"))
                            strSQLCmd.Append(" 00:00:00'}")
                            strSQLCmd.Append(",")
                        End If
                    End If
                    ' The reset is required because dtLeftVal is assigned only when the old field
                    ' is filled. Without it, a date left from an earlier column would make an
                    ' empty field look filled and block the copy.
                    dtLeftVal = Nothing
                    dtRightVal = Nothing

                ElseIf fieldType = ADODB.DataTypeEnum.adChar OrElse _
                        fieldType = ADODB.DataTypeEnum.adVarChar OrElse _
                        fieldType = ADODB.DataTypeEnum.adWChar OrElse _
                        fieldType = ADODB.DataTypeEnum.adVarWChar Then
                    strLeftVal = String.Copy(p_objOldValRs.Fields(strColName).Value.ToString)
                    ' Only the template value is trimmed. An old field holding only spaces counts
                    ' as filled and is kept unless forcing, while a template value of only spaces
                    ' trims to empty and is skipped.
                    strRightVal = String.Copy(objNewValRs.Fields(strColName).Value.ToString.Trim)
                    'If the old value is equal to Nothing then write it.
                    If String.IsNullOrEmpty(strLeftVal) OrElse String.Compare(p_strForceModelValues, "1") = 0 Then
                        If Not String.IsNullOrEmpty(strRightVal) Then
                            Trace.TraceInformation("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))

                            If Gen_Rpt Then
                                p_hwdFieldModFile.WriteLine("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))
                            End If

                            strSQLCmd.Append(strColName)
                            strSQLCmd.Append(" = N'")
                            ' Quotes are doubled and the value is sent as an N'' Unicode literal.
                            strSQLCmd.Append(strRightVal.Replace("'", "''").ToString)
                            strSQLCmd.Append("',")
                        End If
                    End If
                    strLeftVal = Nothing
                    strRightVal = Nothing

                Else
                    ' The columns named here use a threshold of -1 instead of 0 in the comparisons
                    ' below, so zero and false template values are still applied to them. For
                    ' other non-text, non-date columns, only values above zero are applied.
                    If String.Compare(strColName, "FINALITY") = 0 OrElse _
                        String.Compare(strColName, "ALERTBENEF") = 0 OrElse _
                        String.Compare(strColName, "ALERTBENEFBQ") = 0 OrElse _
                        String.Compare(strColName, "REGCONTRAT") = 0 OrElse _
                        String.Compare(strColName, "REGEXCLUSIF") = 0 OrElse _
                        String.Compare(strColName, "IDNECBENEF") = 0 OrElse _
                        String.Compare(strColName, "EXECPRIORIT") = 0 OrElse _
                        String.Compare(strColName, "EXECRTGS") = 0 OrElse _
                        String.Compare(strColName, "REGINTRAGROUP") = 0 OrElse _
                        String.Compare(strColName, "PAYACOMPENS") = 0 OrElse _
                        String.Compare(strColName, "IMP_FRAIS") = 0 OrElse _
                        String.Compare(strColName, "ACHPREVDEV") = 0 OrElse _
                        String.Compare(strColName, "MONTANTENDEVT") = 0 OrElse _
                        String.Compare(strColName, "VSTOCKAGE") = 0 OrElse _
                        String.Compare(strColName, "VVENTE") = 0 OrElse _
                        String.Compare(strColName, "WTYPEACTION") = 0 OrElse _
                        String.Compare(strColName, "REGINTRA") = 0 OrElse _
                        String.Compare(strColName, "PRELEV_TYPE") = 0 OrElse _
                        String.Compare(strColName, "FIRSTPRESENTATIONDAY") = 0 OrElse _
                        String.Compare(strColName, "ACHAT_PREALABLE") = 0 Then
                        iSearchValue = -1
                    Else
                        iSearchValue = 0
                    End If

                    If fieldType = ADODB.DataTypeEnum.adBoolean Then
                        ' VB converts a Boolean True to -1 and False to 0, so multiplying by -1
                        ' gives "1" or "0". Because both sides always yield a digit, the emptiness
                        ' tests below never hold, and a boolean field changes only when
                        ' p_strForceModelValues is "1".
                        strLeftVal = String.Copy((CType(p_objOldValRs.Fields(strColName).Value, Integer) * (-1)).ToString)
                        strRightVal = String.Copy((CType(objNewValRs.Fields(strColName).Value, Integer) * (-1)).ToString)

                        If Not String.IsNullOrEmpty(strRightVal) Then
                            If String.IsNullOrEmpty(strLeftVal) OrElse String.Compare(p_strForceModelValues, "1") = 0 Then
                                ' Example: a template False gives 0. For a listed column such as
                                ' FINALITY, 0 > -1 holds and the 0 is written. For any other
                                ' column, 0 > 0 fails, so only True (written as 1) is applied
                                ' there.
                                If CType(strRightVal.ToString, Integer) > iSearchValue Then
                                    Trace.TraceInformation("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))
                                    If Gen_Rpt Then
                                        p_hwdFieldModFile.WriteLine("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))
                                    End If

                                    strSQLCmd.Append(strColName)
                                    strSQLCmd.Append(" = ")
                                    strSQLCmd.Append(strRightVal.ToString)
                                    strSQLCmd.Append(",")
                                End If
                            End If
                        End If
                        strLeftVal = Nothing
                        strRightVal = Nothing
                    Else
                        ' Remaining types are compared as text, and a null old value gives an
                        ' empty string, so it counts as empty.
                        strLeftVal = String.Copy(p_objOldValRs.Fields(strColName).Value.ToString)
                        strRightVal = String.Copy(objNewValRs.Fields(strColName).Value.ToString)

                        If Not String.IsNullOrEmpty(strRightVal) Then
                            If String.IsNullOrEmpty(strLeftVal) OrElse String.Compare(p_strForceModelValues, "1") = 0 Then
                                ' Example: a template amount of 0 is applied to IMP_FRAIS because
                                ' 0 > -1. It is skipped for an unlisted column because 0 > 0 is
                                ' false, and a negative amount is skipped there too. The text must
                                ' parse as a Double, or the conversion raises and the Catch runs.
                                If CType(strRightVal.ToString, Double) > iSearchValue Then
                                    Trace.TraceInformation("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))
                                    If Gen_Rpt Then
                                        p_hwdFieldModFile.WriteLine("<item><label i=""{2}""/><old><![CDATA[{0}]]></old><new><![CDATA[{1}]]></new></item>", strLeftVal, strRightVal, p_hashDesc(strColName))
                                    End If

                                    strSQLCmd.Append(strColName)
                                    strSQLCmd.Append(" = ")
                                    ' Numeric values go through AmountToSql rather than being
                                    ' inserted as read.
                                    strSQLCmd.Append(MyBase.AmountToSql(strRightVal.ToString))
                                    strSQLCmd.Append(",")
                                End If
                            End If
                        End If
                        strLeftVal = Nothing
                        strRightVal = Nothing
                    End If
                End If
            Next

            ' Closed once every column has been read; the UPDATE below needs only the collected
            ' clauses.
            objNewValRs.Close()
            objNewValRs = Nothing

            ' If no clause was collected, the row is left as is and no UPDATE is sent.
            If Not String.IsNullOrEmpty(strSQLCmd.ToString) Then
                strSQLCmdUpdate.Append(" UPDATE DTSPAYVIR_TMP SET ")
                ' Every clause ends with a comma, so dropping the last character removes only the
                ' trailing one. For example, "IDCAT = 3,COL1 = N'a'," becomes "IDCAT = 3,COL1 =
                ' N'a'".
                strSQLCmdUpdate.Append(strSQLCmd.ToString.Substring(0, strSQLCmd.Length - 1))
                strSQLCmdUpdate.Append(" WHERE IDTRSVIR = ")
                ' The id is appended unquoted and is taken from the same row whose values were
                ' compared, so only that transfer is updated.
                strSQLCmdUpdate.Append(p_objOldValRs.Fields("IDTRSVIR").Value.ToString)
                p_oCmd.CommandText = strSQLCmdUpdate.ToString
                ' The UPDATE returns no rows, so ADO is told not to build a recordset for it.
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            ' Closes the element opened at the start, in the trace and then in the report.
            Trace.TraceInformation("</fmdf>")
            If Gen_Rpt Then
                p_hwdFieldModFile.WriteLine("</fmdf>")
            End If

            strSQLCmd = Nothing
            strSQLCmdUpdate = Nothing
        Catch ex As Exception
            strSQLCmd = Nothing
            strSQLCmdUpdate = Nothing
            strLeftVal = Nothing
            strRightVal = Nothing
            dtLeftVal = Nothing
            dtRightVal = Nothing

            ' Only the template recordset is passed for release; the command and the caller's
            ' recordset are not passed.
            Call FreeDbContext(objNewValRs, Nothing, Nothing, 0)

            ' WriteStackTrace is shared across calls. The first failure seen while it is False
            ' adds the stack trace inside an XML comment and sets the flag, so later failures
            ' report only the message. Both forms carry the [2001] prefix.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[2001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2001]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

#End Region

End Class

' Reads, edits and advances recurring transfer schedules held in VIR_RECCUR and its per-occurrence
' ECHEANCE rows, building every SQL statement as text on an ADODB connection opened from Dsn_Fi.
' ImplDisplayEcheancier returns an XML fragment describing one recurrence, its stored occurrences
' and a projection of future dates, while ImplMdfVirRec changes the amount and end date of one
' recurrence. ImplCreateVirFromRec works inside one transaction: it turns each due pending
' occurrence into a VIR row, records its status through m_UpdateStatus, then queues the next
' occurrence or stops the recurrence. NextDateEcheance is the date step shared by the projection
' and the queuing. The display and edit methods filter on Entity_Name, whereas the batch method
' works across entities using each row's own VPNAME.
Imports ADODB
Imports System.Text
Imports System.Data.OleDb
Imports System.Math
Imports System.Object
Imports System.DateTime
''' <summary>
''' Inherits from BASE the connection string Dsn_Fi and its dialect selector Dsn_FiType, the user
''' and entity names, the amount helpers, GetThreadLocale, FreeDbContext, RaiseComException and the
''' WriteStackTrace flag used by every handler here.
''' </summary>
Public Class ImplRECURRENCE
    Inherits ZALDALIN.BASE
    ''' <summary>
    ''' Returns an XML fragment with no root element: header elements for the recurrence followed by
    ''' a &lt;lstech&gt; list, or an empty string when no recurrence matches the id, transfer type
    ''' and current entity. Both ids go through CLng, so non-numeric text throws and is reported as
    ''' error 16000.
    ''' </summary>
    Public Function ImplDisplayEcheancier(ByVal p_strIdRec As String, ByVal p_strVirType As String) As String
        Dim l_strOut As StringBuilder = New StringBuilder("", 4096)
        Dim l_oCn As ADODB.Connection = New ADODB.Connection()
        Dim l_oCmd As ADODB.Command = New ADODB.Command()
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_oSb As StringBuilder = New StringBuilder("", 4096)
        Dim l_strRank As String = Nothing
        Dim l_dateTmp As Date = Nothing
        Dim l_dateEnd As Date = Nothing
        Dim l_strTypeRec As String = Nothing
        Dim l_strDayInterRec As String = Nothing
        Dim l_intI As Integer
        ImplDisplayEcheancier = ""
        Try
            InitCommand(l_oCmd, True)
            l_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCn.Open(Dsn_Fi)
            InitConnection(l_oCn)
            l_oCmd.ActiveConnection = l_oCn
            ' ENTITE supplies the paying entity's name, matched on a right-trimmed VPNAME, and
            ' BENEF is matched by name within the same entity; MANDAT is outer-joined so a
            ' recurrence without a mandate still returns a row with empty mandate fields.
            l_oSb.Append("SELECT ENTITE.NOM,VIR_RECCUR.ACCT_FROM,VIR_RECCUR.BENEF_NAME,BENEF.BENEF_LABEL,BENEF.BENEF_RIB,MANDAT.REFERENCE AS MDTREF,MANDAT.IDCREAN,VIR_RECCUR.REFERENCE,VIR_RECCUR.AMOUNT,VIR_RECCUR.CURRENCY_AMOUNT,VIR_RECCUR.REC_TYPE,VIR_RECCUR.REC_INTERVAL,VIR_RECCUR.REC_START_DATE,VIR_RECCUR.REC_END_DATE,VIR_RECCUR.STOPVIR FROM ENTITE,BENEF,VIR_RECCUR")
            l_oSb.Append(" LEFT OUTER JOIN MANDAT ON MANDAT.IDMANDAT = VIR_RECCUR.IDMANDAT")
            l_oSb.Append(" WHERE {fn rtrim(ENTITE.VPNAME)} = VIR_RECCUR.PAYE")
            l_oSb.Append(" AND VIR_RECCUR.BENEF_NAME = BENEF.BENEF_NAME And VIR_RECCUR.VPNAME = BENEF.VPNAME ")
            l_oSb.Append(" AND VIR_RECCUR.VIR_TYPE=")
            l_oSb.Append(CLng(p_strVirType))
            l_oSb.Append(" AND VIR_RECCUR.IDTRSVIRRECCUR=")
            l_oSb.Append(CLng(p_strIdRec))
            l_oSb.Append(" AND VIR_RECCUR.VPNAME='")
            ' Single quotes are doubled so the entity name stays inside its SQL literal, and a
            ' Nothing entity name is treated as empty text.
            l_oSb.Append(If(Me.Entity_Name, "").Replace("'", "''"))
            l_oSb.Append("'")
            l_oCmd.CommandText = l_oSb.ToString
            ' The builder is emptied here so the same instance can hold the schedule query built
            ' further down.
            l_oSb.Remove(0, l_oSb.Length)
            l_oRs = l_oCmd.Execute()
            ' Only the first matching row is read; everything below, including the schedule, is
            ' skipped when no recurrence matches.
            If Not l_oRs.EOF Then
                l_strOut.Append("<paye><![CDATA[")
                l_strOut.Append(l_oRs.Fields("NOM").Value.ToString)
                l_strOut.Append("]]></paye>")
                l_strOut.Append("<cptecre><![CDATA[")
                l_strOut.Append(l_oRs.Fields("ACCT_FROM").Value.ToString)
                l_strOut.Append("]]></cptecre>")
                l_strOut.Append("<payeur><![CDATA[")
                l_strOut.Append(l_oRs.Fields("BENEF_NAME").Value.ToString)
                l_strOut.Append(" - ")
                l_strOut.Append(l_oRs.Fields("BENEF_LABEL").Value.ToString)
                l_strOut.Append("]]></payeur>")
                l_strOut.Append("<cptedeb><![CDATA[")
                l_strOut.Append(l_oRs.Fields("BENEF_RIB").Value.ToString)
                l_strOut.Append("]]></cptedeb>")
                l_strOut.Append("<mdt><![CDATA[")
                l_strOut.Append(l_oRs.Fields("MDTREF").Value.ToString)
                l_strOut.Append(" - ")
                l_strOut.Append(l_oRs.Fields("IDCREAN").Value.ToString)
                l_strOut.Append("]]></mdt>")
                l_strOut.Append("<ref><![CDATA[")
                l_strOut.Append(l_oRs.Fields("REFERENCE").Value.ToString)
                l_strOut.Append("]]></ref>")
                l_strOut.Append("<amount><![CDATA[")
                ' The stored amount is parsed by AmountToDbl, rounded to three decimals and
                ' formatted by FormatISOAmount with the currency code; the raw currency code is
                ' also emitted on its own in <dev>.
                l_strOut.Append(FormatISOAmount(l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oRs.Fields("AMOUNT").Value.ToString), 3)))
                l_strOut.Append("]]></amount>")
                l_strOut.Append("<dev>")
                l_strOut.Append(l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString)
                l_strOut.Append("</dev>")
                ' REC_TYPE and REC_INTERVAL are kept as text because the projection passes them
                ' straight to NextDateEcheance, which compares the type with "2", "3" and "4" and
                ' converts the interval to Integer.
                l_strTypeRec = l_oRs.Fields("REC_TYPE").Value.ToString
                l_strOut.Append("<typerec>")
                l_strOut.Append(l_oRs.Fields("REC_TYPE").Value.ToString)
                l_strOut.Append("</typerec>")
                l_strDayInterRec = l_oRs.Fields("REC_INTERVAL").Value.ToString
                l_strOut.Append("<inrec>")
                l_strOut.Append(l_oRs.Fields("REC_INTERVAL").Value.ToString)
                l_strOut.Append("</inrec>")
                l_strOut.Append("<datedeb>")
                ' Dates are written month first when the thread locale is 1033 and day first
                ' otherwise; the same switch recurs for every date in this method, and
                ' ImplMdfVirRec parses submitted dates by the matching rule.
                If GetThreadLocale() = 1033 Then
                    l_strOut.Append(CType(l_oRs.Fields("REC_START_DATE").Value, Date).ToString("MM/dd/yyyy"))
                Else
                    l_strOut.Append(CType(l_oRs.Fields("REC_START_DATE").Value, Date).ToString("dd/MM/yyyy"))
                End If
                l_strOut.Append("</datedeb>")
                l_strOut.Append("<dateend>")
                ' A null end date leaves <dateend> empty and l_dateEnd at its zero value, which
                ' the projection below treats as open-ended.
                If Not l_oRs.Fields("REC_END_DATE").Value Is System.DBNull.Value Then
                    l_dateEnd = CType(l_oRs.Fields("REC_END_DATE").Value, Date)
                    If GetThreadLocale() = 1033 Then
                        l_strOut.Append(l_dateEnd.ToString("MM/dd/yyyy"))
                    Else
                        l_strOut.Append(l_dateEnd.ToString("dd/MM/yyyy"))
                    End If
                End If
                l_strOut.Append("</dateend>")
                l_strOut.Append("<s>")
                l_strOut.Append(l_oRs.Fields("STOPVIR").Value.ToString)
                l_strOut.Append("</s>")
                ' The header recordset is closed and released before the command is reused for the
                ' schedule query.
                l_oRs.Close()
                l_oRs = Nothing
                ' Columns are read back by position below: 0 RANK, 1 DATE_ECHEANCE, 2
                ' ECHEANCE.STATUS, 3 IDTRSVIR, 4 VIR.AMOUNT, 5 VIR.CURRENCY_AMOUNT, 6 VIR.OP_DATE,
                ' 7 VIR.STATUS. Reordering or inserting a column shifts every GetValue index. The
                ' outer join keeps occurrences that have no transfer yet.
                l_oSb.Append("SELECT ECHEANCE.RANK,ECHEANCE.DATE_ECHEANCE,ECHEANCE.STATUS,VIR.IDTRSVIR,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,VIR.STATUS ")
                l_oSb.Append("FROM ECHEANCE LEFT OUTER JOIN VIR ON VIR.IDTRSVIR = ECHEANCE.IDTRSVIR ")
                l_oSb.Append("WHERE ECHEANCE.IDTRSVIRRECCUR = ")
                l_oSb.Append(CLng(p_strIdRec))
                l_oSb.Append(" AND ECHEANCE.VPNAME = '")
                l_oSb.Append(If(Entity_Name, "").Replace("'", "''"))
                ' Ascending rank order matters: after the loop l_strRank and l_dateTmp hold the
                ' last row's rank and date, and those two values seed the projection of future
                ' occurrences.
                l_oSb.Append("' ORDER BY RANK ASC")
                l_oCmd.CommandText = l_oSb.ToString
                l_oRs = l_oCmd.Execute()
                l_strOut.Append("<lstech>")
                If Not l_oRs.EOF Then
                    ' GetRows returns a two-dimensional array indexed (field, row), so dimension 1
                    ' counts rows; three stored occurrences give GetLength(1) = 3 and the loop
                    ' visits rows 0 to 2.
                    Dim l_oArRet As Array = CType(l_oRs.GetRows(), Array)
                    l_oRs.Close()
                    l_oRs = Nothing
                    For l_intI = 0 To l_oArRet.GetLength(1) - 1
                        l_strRank = l_oArRet.GetValue(0, l_intI).ToString
                        l_strOut.Append("<row><r>")
                        l_strOut.Append(l_oArRet.GetValue(0, l_intI).ToString)
                        l_strOut.Append("</r>")
                        l_strOut.Append("<d>")
                        l_dateTmp = CType(l_oArRet.GetValue(1, l_intI), Date)
                        If GetThreadLocale() = 1033 Then
                            l_strOut.Append(l_dateTmp.ToString("MM/dd/yyyy"))
                        Else
                            l_strOut.Append(l_dateTmp.ToString("dd/MM/yyyy"))
                        End If
                        l_strOut.Append("</d>")
                        ' Each stored row carries a nested <vir> with the linked transfer's id,
                        ' formatted amount, operation date, currency and status, and the outer <s>
                        ' after it is the occurrence's own status. Where the outer join found no
                        ' transfer, the null columns render as empty text through DBNull.ToString.
                        l_strOut.Append("<vir>")
                        l_strOut.Append("<i>")
                        l_strOut.Append(l_oArRet.GetValue(3, l_intI).ToString)
                        l_strOut.Append("</i>")
                        l_strOut.Append("<a>")
                        l_strOut.Append(FormatISOAmount(l_oArRet.GetValue(5, l_intI).ToString, Math.Round(AmountToDbl(l_oArRet.GetValue(4, l_intI).ToString), 3)))
                        l_strOut.Append("</a>")
                        l_strOut.Append("<d>")
                        ' OP_DATE is tested for DBNull before the Date cast, because an occurrence
                        ' with no linked transfer has no operation date and the cast would throw.
                        If Not l_oArRet.GetValue(6, l_intI) Is System.DBNull.Value Then
                            If GetThreadLocale() = 1033 Then
                                l_strOut.Append(CType(l_oArRet.GetValue(6, l_intI), Date).ToString("MM/dd/yyyy"))
                            Else
                                l_strOut.Append(CType(l_oArRet.GetValue(6, l_intI), Date).ToString("dd/MM/yyyy"))
                            End If
                        End If
                        l_strOut.Append("</d>")
                        l_strOut.Append("<c>")
                        l_strOut.Append(l_oArRet.GetValue(5, l_intI).ToString)
                        l_strOut.Append("</c>")
                        l_strOut.Append("<s>")
                        l_strOut.Append(l_oArRet.GetValue(7, l_intI).ToString)
                        l_strOut.Append("</s>")
                        l_strOut.Append("</vir>")
                        l_strOut.Append("<s>")
                        l_strOut.Append(l_oArRet.GetValue(2, l_intI).ToString)
                        l_strOut.Append("</s></row>")
                    Next
                Else
                    l_oRs.Close()
                    l_oRs = Nothing
                End If
                ' Projection runs only for REC_TYPE 2, 3 and 4, the types NextDateEcheance knows
                ' how to step; for any other type the list holds only stored rows.
                If l_strTypeRec = "2" OrElse l_strTypeRec = "3" OrElse l_strTypeRec = "4" Then
                    If l_dateEnd = CDate(Nothing) Then
                        ' An open-ended schedule gets exactly 50 further rows, each one step after
                        ' the previous one. Ranks continue from the last stored rank, so a last
                        ' rank of 4 yields ranks 5 to 54. Projected rows carry status 0 and no
                        ' <vir> element.
                        For l_intI = 1 To 50
                            ' l_strRank is text; the Integer sum is converted back to text on
                            ' assignment.
                            l_strRank = CType(l_strRank, Integer) + 1
                            l_strOut.Append("<row><r>")
                            l_strOut.Append(l_strRank)
                            l_strOut.Append("</r>")
                            l_strOut.Append("<d>")
                            l_dateTmp = NextDateEcheance(l_dateTmp, l_strDayInterRec, l_strTypeRec)
                            If GetThreadLocale() = 1033 Then
                                l_strOut.Append(l_dateTmp.ToString("MM/dd/yyyy"))
                            Else
                                l_strOut.Append(l_dateTmp.ToString("dd/MM/yyyy"))
                            End If
                            l_strOut.Append("</d>")
                            l_strOut.Append("<s>0</s></row>")
                        Next
                    ElseIf l_dateTmp <> CDate(Nothing) Then
                        l_dateTmp = NextDateEcheance(l_dateTmp, l_strDayInterRec, l_strTypeRec)
                        While l_dateTmp < l_dateEnd
                            l_strRank = CType(l_strRank, Integer) + 1
                            l_strOut.Append("<row><r>")
                            l_strOut.Append(l_strRank)
                            l_strOut.Append("</r>")
                            l_strOut.Append("<d>")
                            If GetThreadLocale() = 1033 Then
                                l_strOut.Append(l_dateTmp.ToString("MM/dd/yyyy"))
                            Else
                                l_strOut.Append(l_dateTmp.ToString("dd/MM/yyyy"))
                            End If
                            l_strOut.Append("</d>")
                            l_strOut.Append("<s>0</s></row>")
                            l_dateTmp = NextDateEcheance(l_dateTmp, l_strDayInterRec, l_strTypeRec)
                        End While
                    Else
                        ' An end date with no stored occurrence leaves no date to step from, so an
                        ' error is raised instead of a projection.
                        RaiseComException("ECHEANCE TABLE WAS NOT INITIALIZED")
                    End If
                End If
                l_strOut.Append("</lstech>")
            Else
                l_oRs = Nothing
            End If
            l_oCmd = Nothing
            l_oCn.Close()
            l_oCn = Nothing
            ' The result is assigned only after the connection is closed; any failure goes to the
            ' handler first, so a partly built fragment is never returned.
            ImplDisplayEcheancier = l_strOut.ToString
        Catch p_excError As Exception
            ' FreeDbContext receives the recordset, command and connection as they stand at the
            ' failure point, with 0 as the transaction argument since this method opens no
            ' transaction.
            FreeDbContext(l_oRs, l_oCmd, l_oCn, 0)
            ' Only a handler that finds WriteStackTrace still False appends the stack trace inside
            ' an HTML comment and then sets the flag, so once one error has reported its trace,
            ' later errors, including an outer handler wrapping an inner one, carry only the
            ' numbered message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16000]" & p_excError.Message & "<!--" & p_excError.StackTrace & "-->")
            Else
                RaiseComException("[16000]" & p_excError.Message)
            End If
        Finally
            l_oSb = Nothing
            l_strTypeRec = Nothing
            l_strDayInterRec = Nothing
            l_strRank = Nothing
            l_dateTmp = CDate(Nothing)
            l_dateEnd = CDate(Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Rewrites AMOUNT and REC_END_DATE of one recurrence. The WHERE clause matches only when
    ''' STOPVIR is 1 and the id, transfer type and entity agree; in any other state no row changes
    ''' and the method still completes without error. p_oValues must supply AMOUNT, while a missing
    ''' or empty END_DATE clears the end date.
    ''' </summary>
    Public Sub ImplMdfVirRec(ByVal p_strIdRec As String, ByVal p_strVirType As String, ByRef p_oValues As REQUESTDATA)
        Dim l_oCn As ADODB.Connection = New ADODB.Connection()
        Dim l_oCmd As ADODB.Command = New ADODB.Command()
        Dim l_oSb As StringBuilder = New StringBuilder("", 4096)
        Dim l_strTab() As String = Nothing
        Try
            InitCommand(l_oCmd, True)
            l_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCn.Open(Dsn_Fi)
            InitConnection(l_oCn)
            l_oCmd.ActiveConnection = l_oCn
            l_oSb.Append("UPDATE VIR_RECCUR SET AMOUNT = ")
            ' The submitted amount goes through AmountToSql and is placed unquoted in the
            ' statement.
            l_oSb.Append(AmountToSql(p_oValues("AMOUNT").ToString))
            l_oSb.Append(",")
            If p_oValues("END_DATE") Is Nothing OrElse String.IsNullOrEmpty(p_oValues("END_DATE").ToString()) Then
                l_oSb.Append(" REC_END_DATE = NULL")
            Else
                l_oSb.Append("REC_END_DATE = {ts '")
                ' END_DATE is split on "/" and must have three parts with the year last; fewer
                ' parts make the index access throw, reported as 16002. Under locale 1033 the
                ' first part is the month, otherwise the day. One-digit parts are zero-padded, so
                ' "5/7/yyyy" becomes yyyy-05-07 under 1033 and yyyy-07-05 otherwise, written as an
                ' ODBC {ts} literal at midnight.
                l_strTab = p_oValues("END_DATE").ToString.Replace("'", "''").Split("/"c)
                l_oSb.Append(l_strTab(2))
                l_oSb.Append("-")
                If GetThreadLocale() = 1033 Then
                    If l_strTab(0).Length = 1 Then
                        l_oSb.Append("0")
                    End If
                    l_oSb.Append(l_strTab(0))
                    l_oSb.Append("-")
                    If l_strTab(1).Length = 1 Then
                        l_oSb.Append("0")
                    End If
                    l_oSb.Append(l_strTab(1))
                Else
                    If l_strTab(1).Length = 1 Then
                        l_oSb.Append("0")
                    End If
                    l_oSb.Append(l_strTab(1))
                    l_oSb.Append("-")
                    If l_strTab(0).Length = 1 Then
                        l_oSb.Append("0")
                    End If
                    l_oSb.Append(l_strTab(0))
                End If
                l_oSb.Append(" 00:00:00'}")
            End If
            l_oSb.Append(" WHERE IDTRSVIRRECCUR = ")
            l_oSb.Append(CLng(p_strIdRec))
            l_oSb.Append(" AND VIR_TYPE = ")
            l_oSb.Append(CLng(p_strVirType))
            ' ImplCreateVirFromRec picks up only STOPVIR 0 and sets 2 when a recurrence runs past
            ' its end, so this edit applies to neither of those states.
            l_oSb.Append(" AND STOPVIR=1")
            l_oSb.Append(" AND VPNAME='")
            l_oSb.Append(If(Me.Entity_Name, "").Replace("'", "''"))
            l_oSb.Append("'")
            l_oCmd.CommandText = l_oSb.ToString
            ' The update is executed without building a recordset, since nothing is read back.
            l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_oCmd = Nothing
            l_oCn.Close()
            l_oCn = Nothing
        Catch p_excError As Exception
            FreeDbContext(Nothing, l_oCmd, l_oCn, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16002]" & p_excError.Message & "<!--" & p_excError.StackTrace & "-->")
            Else
                RaiseComException("[16002]" & p_excError.Message)
            End If
        Finally
            l_oSb = Nothing
            l_strTab = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Steps a date by one occurrence: type "2" adds p_strInterRec months, "3" adds that many
    ''' weeks, "4" adds that many days, and any other type returns the zero Date. Interval "2" with
    ''' type "3" adds 14 days. AddMonths clamps to the last day of a shorter month, so a 31st
    ''' stepped by a month can land earlier and later steps continue from that day. A non-integer
    ''' interval throws during conversion, reported as 16001.
    ''' </summary>
    Private Function NextDateEcheance(ByVal p_dateLastEchean As Date, ByVal p_strInterRec As String, ByVal p_strTypeRec As String) As Date
        NextDateEcheance = CDate(Nothing)
        Try
            If p_strTypeRec = "2" Then
                NextDateEcheance = p_dateLastEchean.AddMonths(CType(p_strInterRec, Integer))
            ElseIf p_strTypeRec = "3" Then
                NextDateEcheance = p_dateLastEchean.AddDays(7 * CType(p_strInterRec, Integer))
            ElseIf p_strTypeRec = "4" Then
                NextDateEcheance = p_dateLastEchean.AddDays(CType(p_strInterRec, Integer))
            End If
        Catch p_excError As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16001]" & p_excError.Message & "<!--" & p_excError.StackTrace & "-->")
            Else
                RaiseComException("[16001]" & p_excError.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Batch step run inside one transaction. For each active recurrence of the given transfer type
    ''' with a pending occurrence due within p_strDayBeforeEchean days, it inserts a VIR transfer
    ''' copied from the recurrence, links the occurrence to it and records its status. It then
    ''' queues the next occurrence or stops the recurrence.
    ''' </summary>
    Public Sub ImplCreateVirFromRec(ByVal p_strVirType As String, ByVal p_strDayBeforeEchean As String)
        Dim l_oCn As ADODB.Connection = New ADODB.Connection()
        Dim l_oCmd As ADODB.Command = New ADODB.Command()
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_oSb As StringBuilder = New StringBuilder("", 4096)
        Dim l_orsEch As ADODB.Recordset = Nothing
        Dim l_orsD As ADODB.Recordset = Nothing
        Dim l_strField As StringBuilder = New StringBuilder("", 4096)
        Dim l_strValues As StringBuilder = New StringBuilder("", 4096)
        Dim l_intEchNb As Long
        Dim l_datEch As Date
        Dim l_strTmpFieldName As String
        Dim l_enumTmpFieldDataType As ADODB.DataTypeEnum
        Dim l_dateTmpOpDate As Date = Nothing
        Dim l_strTmpDateTimeCreat As String = Nothing
        Dim l_strTmpIdRecurrence As String = Nothing
        Dim l_strTmpRandom As String = Nothing
        ' One Random instance serves every row; its values, together with the creation timestamp,
        ' are what let each inserted VIR row be found again.
        Dim l_oRandObject As New Random()
        Dim l_intIdTx As Integer = 0
        Try
            InitCommand(l_oCmd, True)
            l_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oCn.Open(Dsn_Fi)
            InitConnection(l_oCn)
            l_oCmd.ActiveConnection = l_oCn
            ' BeginTrans returns the nesting level, which is passed to FreeDbContext on error;
            ' CommitTrans is reached only after every recurrence has been processed, so the batch
            ' commits as a whole.
            l_intIdTx = l_oCn.BeginTrans()
            l_oSb.Append("SELECT VIR_RECCUR.* FROM VIR_RECCUR")
            ' For transfer type "6" MANDAT is outer-joined and the filter below requires
            ' MANDAT.STATUS = 1; a null status from the outer join fails that test, so recurrences
            ' without a mandate are excluded for this type.
            If String.Compare(p_strVirType, "6") = 0 Then
                l_oSb.Append(" LEFT OUTER JOIN MANDAT ON MANDAT.IDMANDAT = VIR_RECCUR.IDMANDAT ")
            End If
            l_oSb.Append(" WHERE IDTRSVIRRECCUR in ")
            l_oSb.Append("(SELECT IDTRSVIRRECCUR FROM ECHEANCE WHERE ")
            ' The due test strips the time from DATE_ECHEANCE and compares it with today plus
            ' p_strDayBeforeEchean days, in the dialect picked by Dsn_FiType: trunc and SYSDATE
            ' for 2, CAST and TIMESTAMPADD for 3, and the FLOOR-of-float idiom with DATEADD and
            ' getdate otherwise. With "3", an occurrence due three days ahead is picked up today.
            ' Non-numeric text throws at CLng.
            If Dsn_FiType = 2 Then
                l_oSb.Append(" trunc(DATE_ECHEANCE) ")
                l_oSb.Append(" <= trunc(SYSDATE + ")
                l_oSb.Append(CLng(p_strDayBeforeEchean))
                l_oSb.Append(")")
            ElseIf (Dsn_FiType = 3) Then
                l_oSb.Append(" cast(DATE_ECHEANCE AS DATE) ")
                l_oSb.Append(" <= TIMESTAMPADD(day,")
                l_oSb.Append(CLng(p_strDayBeforeEchean))
                l_oSb.Append(",CURRENT_DATE)")
            Else
                l_oSb.Append(" CAST(FLOOR(CAST(DATE_ECHEANCE AS float)) AS datetime) ")
                l_oSb.Append(" <= CAST(FLOOR(CAST( DATEADD(day,")
                l_oSb.Append(CLng(p_strDayBeforeEchean))
                l_oSb.Append(",getdate()) AS float)) AS datetime)")
            End If
            ' Only occurrences with STATUS 0 count, and the recurrence must also have started by
            ' today, have STOPVIR 0 and a REC_TYPE that NextDateEcheance can step.
            l_oSb.Append(" AND STATUS = 0)")
            l_oSb.Append(" AND REC_START_DATE <= CAST({fn curdate()} AS DATE) AND STOPVIR=0 AND REC_TYPE in (2,3,4) AND VIR_TYPE =")
            l_oSb.Append(CLng(p_strVirType))
            If String.Compare(p_strVirType, "6") = 0 Then
                l_oSb.Append(" AND MANDAT.STATUS = 1")
            End If
            l_oCmd.CommandText = l_oSb.ToString
            l_oSb.Remove(0, l_oSb.Length)
            l_oRs = l_oCmd.Execute
            ' Each pass handles one recurrence and ends with MoveNext; every statement inside runs
            ' on the same command and therefore inside the open transaction.
            While Not l_oRs.EOF
                l_strField.Remove(0, l_strField.Length)
                l_strValues.Remove(0, l_strValues.Length)
                ' Each VIR_RECCUR column other than the id, the scheduling columns, the operation
                ' dates and the creation markers is copied under the same upper-cased name into
                ' the VIR insert, so VIR needs a column for each such name. Names and values are
                ' built in step, each entry prefixed by a comma, so they can follow the fixed
                ' columns of the INSERT.
                For l_intI As Integer = 0 To l_oRs.Fields.Count - 1
                    l_enumTmpFieldDataType = l_oRs.Fields(l_intI).Type
                    l_strTmpFieldName = String.Copy(l_oRs.Fields(l_intI).Name.ToUpper)
                    If Not String.Compare(l_strTmpFieldName, "IDTRSVIRRECCUR") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "REC_TYPE") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "REC_INTERVAL") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "REC_START_DATE") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "REC_END_DATE") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "STOPVIR") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "OP_DATE") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "OP_DATE_INIT") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "DATE_TIME_CREAT") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "RANDOM") = 0 AndAlso Not String.Compare(l_strTmpFieldName, "REC_DATE") = 0 Then
                        ' A column whose value renders as empty text is left out entirely, so null
                        ' values fall back to whatever VIR gives an omitted column.
                        If Not String.IsNullOrEmpty(l_oRs.Fields(l_intI).Value.ToString) Then
                            ' Timestamps keep only their date at midnight; character types become
                            ' N'' literals with quotes doubled; booleans are cast to Integer and
                            ' negated, turning True (-1 in Visual Basic) into 1; everything else
                            ' goes through AmountToSql.
                            If l_enumTmpFieldDataType = DataTypeEnum.adDBTimeStamp Then
                                l_strField.Append(",")
                                l_strField.Append(l_strTmpFieldName)
                                l_strValues.Append(",")
                                l_strValues.Append("{ts '")
                                l_strValues.Append(CType(l_oRs.Fields(l_intI).Value, Date).ToString("yyyy-MM-dd"))
                                l_strValues.Append(" 00:00:00'}")
                            ElseIf l_enumTmpFieldDataType = DataTypeEnum.adChar OrElse l_enumTmpFieldDataType = DataTypeEnum.adVarChar OrElse l_enumTmpFieldDataType = DataTypeEnum.adVarWChar OrElse l_enumTmpFieldDataType = DataTypeEnum.adWChar Then 'charactère
                                l_strField.Append(",")
                                l_strField.Append(l_strTmpFieldName)
                                l_strValues.Append(",N'")
                                l_strValues.Append(l_oRs.Fields(l_intI).Value.ToString.Replace("'", "''"))
                                l_strValues.Append("'")
                            ElseIf l_enumTmpFieldDataType = DataTypeEnum.adBoolean Then 'boolean
                                l_strField.Append(",")
                                l_strField.Append(l_strTmpFieldName)
                                l_strValues.Append(",")
                                l_strValues.Append((CType(l_oRs.Fields(l_intI).Value, Integer) * -1).ToString())
                            Else 'tout le reste
                                l_strField.Append(",")
                                l_strField.Append(l_strTmpFieldName)
                                l_strValues.Append(",")
                                l_strValues.Append(AmountToSql(l_oRs.Fields(l_intI).Value.ToString))
                            End If
                        End If
                    Else
                        ' Among the excluded columns, REC_DATE takes the server's current time,
                        ' DATE_TIME_CREAT the local time to the second, and RANDOM a fresh random
                        ' number, while IDTRSVIRRECCUR is only captured for later statements.
                        ' DATE_TIME_CREAT and RANDOM are filled only if VIR_RECCUR has those
                        ' columns, and the lookup after the insert depends on both.
                        If l_strTmpFieldName = "REC_DATE" Then
                            l_strField.Append(",")
                            l_strField.Append(l_strTmpFieldName)
                            l_strValues.Append(",{fn now()}")
                        End If
                        If l_strTmpFieldName = "DATE_TIME_CREAT" Then
                            l_dateTmpOpDate = Date.Now
                            ' Every literal character of the format is escaped, so the text is an
                            ' ODBC {ts 'yyyy-MM-dd HH:mm:ss'} literal, with InvariantInfo fixing
                            ' the digits and separators; the same string is later compared in the
                            ' lookup.
                            l_strTmpDateTimeCreat = l_dateTmpOpDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", Globalization.DateTimeFormatInfo.InvariantInfo)
                            l_strField.Append(",")
                            l_strField.Append(l_strTmpFieldName)
                            l_strValues.Append(",")
                            l_strValues.Append(l_strTmpDateTimeCreat)
                        End If
                        If l_strTmpFieldName = "RANDOM" Then
                            ' The upper bound is the Random object's hash code masked to a
                            ' non-negative Integer, so the value lies from 0 up to just below that
                            ' bound, or is 0 when the masked hash is 0.
                            l_strTmpRandom = l_oRandObject.Next(l_oRandObject.GetHashCode And Integer.MaxValue).ToString()
                            l_strField.Append(",")
                            l_strField.Append(l_strTmpFieldName)
                            l_strValues.Append(",")
                            l_strValues.Append(l_strTmpRandom)
                        End If
                        If l_strTmpFieldName = "IDTRSVIRRECCUR" Then
                            l_strTmpIdRecurrence = l_oRs.Fields(l_intI).Value.ToString
                        End If
                    End If
                Next
                ' Reads the pending occurrences of this recurrence and takes the rank and date of
                ' whichever row the query returns first as the occurrence being turned into a
                ' transfer.
                l_oSb.Append("SELECT RANK,DATE_ECHEANCE from ECHEANCE WHERE IDTRSVIRRECCUR = ")
                l_oSb.Append(l_strTmpIdRecurrence)
                l_oSb.Append(" AND STATUS = 0")
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_orsEch = l_oCmd.Execute()
                If Not l_orsEch.EOF Then
                    l_intEchNb = CType(l_orsEch.Fields("RANK").Value, Long)
                    l_datEch = CType(l_orsEch.Fields("DATE_ECHEANCE").Value, Date)
                Else
                    ' A recurrence chosen as due is expected to have a pending occurrence; finding
                    ' none raises an error instead of inserting a transfer.
                    RaiseComException("ECHEANCE TABLE WAS NOT CORRECTLY FILLED")
                End If
                ' The operation date, initial operation date and value date all take the
                ' occurrence's date. The status columns get the current user and the server's now,
                ' with STATUS 1, SOURCE 0 and RECCURRENT 1, followed by the copied columns and
                ' values.
                l_oSb.Append("INSERT INTO VIR (OP_DATE,OP_DATE_INIT,VAL_DATE,STATUS_FULLVUNAME,STATUS_VUNAME,STATUS_DATE,STATUS,SOURCE,RECCURRENT")
                l_oSb.Append(l_strField.ToString)
                l_oSb.Append(") VALUES (")
                l_oSb.Append("{ts '")
                l_oSb.Append(l_datEch.ToString("yyyy-MM-dd"))
                l_oSb.Append(" 00:00:00'},")
                l_oSb.Append("{ts '")
                l_oSb.Append(l_datEch.ToString("yyyy-MM-dd"))
                l_oSb.Append(" 00:00:00'},")
                l_oSb.Append("{ts '")
                l_oSb.Append(l_datEch.ToString("yyyy-MM-dd"))
                l_oSb.Append(" 00:00:00'},N'")
                l_oSb.Append(FullUser_Name.Replace("'", "''"))
                l_oSb.Append("','")
                l_oSb.Append(If(User_Name, "").Replace("'", "''"))
                l_oSb.Append("',{fn now()},1,0,1")
                l_oSb.Append(l_strValues.ToString)
                l_oSb.Append(")")
                l_orsEch.Close()
                l_orsEch = Nothing
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                ' The insert does not return the new id, so the row is found again by entity,
                ' user, transfer type, the exact DATE_TIME_CREAT literal and the RANDOM value just
                ' written; that pair is what separates this insert from others by the same user
                ' and entity.
                l_oSb.Append("SELECT IDTRSVIR,OP_DATE FROM VIR WHERE ")
                l_oSb.Append("VPNAME='")
                l_oSb.Append(l_oRs.Fields("VPNAME").Value.ToString.Replace("'", "''"))
                l_oSb.Append("' and VUNAME='")
                l_oSb.Append(l_oRs.Fields("VUNAME").Value.ToString.Replace("'", "''"))
                l_oSb.Append("' and VIR_TYPE=")
                l_oSb.Append(CLng(p_strVirType))
                l_oSb.Append(" and DATE_TIME_CREAT=")
                l_oSb.Append(l_strTmpDateTimeCreat)
                l_oSb.Append(" and RANDOM=")
                l_oSb.Append(l_strTmpRandom)
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_orsEch = l_oCmd.Execute()
                ' The consumed occurrence gets STATUS 1 and is linked to the new transfer, so
                ' later runs no longer treat it as pending.
                l_oSb.Append("UPDATE ECHEANCE SET STATUS = 1, IDTRSVIR = ")
                l_oSb.Append(l_orsEch.Fields("IDTRSVIR").Value.ToString())
                l_oSb.Append(" WHERE IDTRSVIRRECCUR = ")
                l_oSb.Append(l_strTmpIdRecurrence)
                l_oSb.Append(" AND RANK = ")
                l_oSb.Append(l_intEchNb)
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                ' The operation date is passed as MM/dd/yyyy text because m_UpdateStatus rebuilds
                ' a {ts} literal from fixed character positions of that layout.
                m_UpdateStatus(l_oCmd, l_orsEch.Fields("IDTRSVIR").Value.ToString(), "1", l_oRs.Fields("ACCT_FROM").Value.ToString(), l_oRs.Fields("AMOUNT").Value.ToString(), l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString(), CType(l_orsEch.Fields("OP_DATE").Value, Date).ToString("MM/dd/yyyy"), l_oRs.Fields("BENEF_NAME").Value.ToString(), l_oRs.Fields("DESTINATAIRE").Value.ToString(), l_oRs.Fields("VPNAME").Value.ToString())
                ' D compares the next occurrence date with the last occurrence computed by the
                ' database functions GetFirstEcheance and GetLastEcheance, and is -1 when
                ' REC_END_DATE is null. The Dsn_FiType 2 branch subtracts the dates directly and
                ' the other uses DATEDIFF in days; both give next minus last.
                If Dsn_FiType = 2 Then
                    l_oSb.Append("SELECT ")
                    l_oSb.Append("CASE WHEN REC_END_DATE IS NULL THEN -1 ELSE ({ts '")
                    l_oSb.Append(NextDateEcheance(l_datEch, l_oRs.Fields("REC_INTERVAL").Value.ToString(), l_oRs.Fields("REC_TYPE").Value.ToString()).ToString("yyyy-MM-dd"))
                    l_oSb.Append(" 00:00:00'} - GetLastEcheance(GetFirstEcheance(REC_START_DATE,REC_INTERVAL,OP_DATE,REC_TYPE),REC_INTERVAL,REC_END_DATE,REC_TYPE)) END AS D ")
                    l_oSb.Append("FROM VIR_RECCUR WHERE IDTRSVIRRECCUR=")
                Else
                    l_oSb.Append("SELECT ")
                    l_oSb.Append("CASE WHEN REC_END_DATE IS NULL THEN -1 ELSE (DATEDIFF(dd,dbo.GetLastEcheance(dbo.GetFirstEcheance(REC_START_DATE,REC_INTERVAL,OP_DATE,REC_TYPE),REC_INTERVAL,REC_END_DATE,REC_TYPE),{ts '")
                    l_oSb.Append(NextDateEcheance(l_datEch, l_oRs.Fields("REC_INTERVAL").Value.ToString(), l_oRs.Fields("REC_TYPE").Value.ToString()).ToString("yyyy-MM-dd"))
                    l_oSb.Append(" 00:00:00'})) END AS D ")
                    l_oSb.Append("FROM VIR_RECCUR WHERE IDTRSVIRRECCUR=")
                End If
                l_oSb.Append(l_strTmpIdRecurrence)
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_orsD = l_oCmd.Execute()
                ' A null D is reported as a bad end date. D > 0 puts the next date after the last
                ' occurrence, so STOPVIR becomes 2 and later runs, which need STOPVIR 0, skip the
                ' recurrence. D ≤ 0, including -1 for no end date, queues rank + 1 at the next
                ' date; consuming rank 3 queues rank 4 one step later.
                If l_orsD.Fields("D").Value Is DBNull.Value Then
                    RaiseComException("DATE PARAMETER IS WRONG. END DATE SHOULD BE GREATER THAN LAST ECHEANCE DATE.")
                ElseIf CType(l_orsD.Fields("D").Value, Long) > 0 Then
                    l_oSb.Append("UPDATE VIR_RECCUR SET STOPVIR = 2 WHERE IDTRSVIRRECCUR=")
                    l_oSb.Append(l_strTmpIdRecurrence)
                Else
                    ' The queued occurrence starts with no transfer (IDTRSVIR NULL) and STATUS 0,
                    ' and takes the recurrence's VPNAME.
                    l_oSb.Append("INSERT INTO ECHEANCE (IDTRSVIRRECCUR,IDTRSVIR,RANK,DATE_ECHEANCE,STATUS,VPNAME) VALUES (")
                    l_oSb.Append(l_strTmpIdRecurrence)
                    l_oSb.Append(",NULL,")
                    l_oSb.Append(l_intEchNb + 1)
                    l_oSb.Append(",")
                    l_oSb.Append("{ts '")
                    l_oSb.Append(NextDateEcheance(l_datEch, l_oRs.Fields("REC_INTERVAL").Value.ToString(), l_oRs.Fields("REC_TYPE").Value.ToString()).ToString("yyyy-MM-dd"))
                    l_oSb.Append(" 00:00:00'}")
                    l_oSb.Append(",0,'")
                    l_oSb.Append(l_oRs.Fields("VPNAME").Value.ToString.Replace("'", "''"))
                    l_oSb.Append("')")
                End If
                ' Both recordsets are closed before the final statement runs; l_orsEch was reused
                ' for the id lookup and must be released before the next pass assigns it again.
                l_orsD.Close()
                l_orsD = Nothing
                l_orsEch.Close()
                l_orsEch = Nothing
                l_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                l_oRs.MoveNext()
            End While
            l_oCn.CommitTrans()
            l_oCmd = Nothing
            l_oCn.Close()
            l_oCn = Nothing
        Catch p_excError As Exception
            ' Each recordset that may still be open goes to FreeDbContext; only the last call gets
            ' the command, the connection and the transaction level from BeginTrans.
            FreeDbContext(l_orsD, Nothing, Nothing, 0)
            FreeDbContext(l_orsEch, Nothing, Nothing, 0)
            FreeDbContext(l_oRs, l_oCmd, l_oCn, l_intIdTx)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16003]" & p_excError.Message & "<!--" & p_excError.StackTrace & "-->")
            Else
                RaiseComException("[16003]" & p_excError.Message)
            End If
        Finally
            l_oSb = Nothing
            l_strValues = Nothing
            l_strField = Nothing
            l_dateTmpOpDate = CDate(Nothing)
            l_strTmpDateTimeCreat = Nothing
            l_strTmpIdRecurrence = Nothing
            l_strTmpRandom = Nothing
            l_oRandObject = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes a STATUS_VIR history row with the given status, then applies validation rules. When
    ''' the entity's GESTION_REGLE.VALIDTIERS is 1, and a BENEF row of that entity named after the
    ''' beneficiary or the payee has VALIDTIERS 0, the transfer moves to status 10 and a second
    ''' history row with status 10 follows. It uses the caller's command, so it runs on the caller's
    ''' connection and transaction.
    ''' </summary>
    Private Sub m_UpdateStatus(ByRef p_oCmd As ADODB.Command, ByVal p_strIdTrsVir As String, ByVal p_strStatus As String, ByVal p_strAcctFrom As String, ByVal p_strAmount As String, ByVal p_strCurrencyAmount As String, ByVal p_strOpDate As String, ByVal p_strBenefName As String, ByVal p_strPayeName As String, ByVal p_strVpName As String)
        Dim l_oSb As StringBuilder = New StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_lngValidTiers As Integer
        Dim l_strStatusTable As String = "STATUS_VIR"
        Dim l_strTableVir As String = "VIR"
        Try
            'INSERT STATUS
            l_oSb.Append("insert into ")
            l_oSb.Append(l_strStatusTable)
            l_oSb.Append(" (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE) ")
            l_oSb.Append(" values ( ")
            ' The transfer id and status are inserted unquoted, so callers pass numeric text.
            l_oSb.Append(p_strIdTrsVir)
            l_oSb.Append(",")
            l_oSb.Append(p_strStatus)
            l_oSb.Append(",{fn now()}")
            l_oSb.Append(",'")
            l_oSb.Append(If(User_Name, "").Replace("'", "''"))
            l_oSb.Append("'")
            l_oSb.Append(",N'")
            l_oSb.Append(FullUser_Name.Replace("'", "''"))
            l_oSb.Append("'")
            ' Empty optional values are written as SQL null rather than as empty literals.
            If String.IsNullOrEmpty(p_strAcctFrom) Then
                l_oSb.Append(",null")
            Else
                l_oSb.Append(",N'")
                l_oSb.Append(p_strAcctFrom.Replace("'", "''"))
                l_oSb.Append("'")
            End If
            If String.IsNullOrEmpty(p_strAmount) Then
                l_oSb.Append(",null")
            Else
                l_oSb.Append(",")
                l_oSb.Append(AmountToSql(p_strAmount))
            End If
            If String.IsNullOrEmpty(p_strCurrencyAmount) Then
                l_oSb.Append(",null")
            Else
                l_oSb.Append(",N'")
                l_oSb.Append(p_strCurrencyAmount.Replace("'", "''"))
                l_oSb.Append("'")
            End If
            If String.IsNullOrEmpty(p_strOpDate) Then
                l_oSb.Append(",null")
            Else
                l_oSb.Append(",")
                l_oSb.Append("{ts '")
                ' p_strOpDate must follow the MM/dd/yyyy layout: characters 6 to 9 are the year, 0
                ' to 1 the month and 3 to 4 the day, rebuilt as yyyy-MM-dd. A shorter string makes
                ' Substring throw, reported as 16004.
                l_oSb.Append(p_strOpDate.Substring(6, 4))
                l_oSb.Append("-")
                l_oSb.Append(p_strOpDate.Substring(0, 2))
                l_oSb.Append("-")
                l_oSb.Append(p_strOpDate.Substring(3, 2))
                l_oSb.Append(" 00:00:00'}")
            End If
            l_oSb.Append(" )")
            p_oCmd.CommandText = l_oSb.ToString
            l_oSb.Remove(0, l_oSb.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_oSb.Append("select VALIDTIERS from GESTION_REGLE where VPNAME='")
            l_oSb.Append(If(p_strVpName, "").Replace("'", "''"))
            l_oSb.Append("'")
            p_oCmd.CommandText = l_oSb.ToString
            l_oSb.Remove(0, l_oSb.Length)
            l_oRs = p_oCmd.Execute()
            If Not l_oRs.EOF Then
                l_lngValidTiers = CType(l_oRs.Fields("VALIDTIERS").Value, Integer)
            Else
                ' With no GESTION_REGLE row for the entity the rule defaults to 1, so the
                ' beneficiary check still runs.
                l_lngValidTiers = 1
            End If
            l_oRs.Close()
            l_oRs = Nothing
            If l_lngValidTiers = 1 Then
                ' The beneficiary and payee names are tested in one IN list; a single match with
                ' VALIDTIERS 0 is enough to move the transfer to status 10.
                l_oSb.Append("select VALIDTIERS from BENEF WHERE BENEF_NAME in (N'")
                l_oSb.Append(p_strBenefName.Replace("'", "''"))
                l_oSb.Append("',N'")
                l_oSb.Append(p_strPayeName.Replace("'", "''"))
                l_oSb.Append("') AND VALIDTIERS = 0 AND VPNAME='")
                l_oSb.Append(If(p_strVpName, "").Replace("'", "''"))
                l_oSb.Append("'")
                p_oCmd.CommandText = l_oSb.ToString
                l_oSb.Remove(0, l_oSb.Length)
                l_oRs = p_oCmd.Execute()
                If Not l_oRs.EOF Then
                    'UPDATE IN VIR
                    l_oSb.Append("UPDATE ")
                    l_oSb.Append(l_strTableVir)
                    l_oSb.Append(" SET STATUS = 10 WHERE IDTRSVIR = ")
                    l_oSb.Append(p_strIdTrsVir)
                    ' This update filters on p_strVpName, the same entity as the lookups above.
                    l_oSb.Append(" AND VPNAME = '")
                    l_oSb.Append(If(p_strVpName, "").Replace("'", "''"))
                    l_oSb.Append("'")
                    p_oCmd.CommandText = l_oSb.ToString
                    l_oSb.Remove(0, l_oSb.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    'INSERT IN VIR STATUS
                    l_oSb.Append("insert into ")
                    l_oSb.Append(l_strStatusTable)
                    l_oSb.Append(" (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE) ")
                    l_oSb.Append(" values ( ")
                    l_oSb.Append(p_strIdTrsVir)
                    l_oSb.Append(",10,{fn now()}")
                    l_oSb.Append(",'")
                    l_oSb.Append(If(User_Name, "").Replace("'", "''"))
                    l_oSb.Append("'")
                    l_oSb.Append(",N'")
                    l_oSb.Append(FullUser_Name.Replace("'", "''"))
                    l_oSb.Append("'")
                    If String.IsNullOrEmpty(p_strAcctFrom) Then
                        l_oSb.Append(",null")
                    Else
                        l_oSb.Append(",N'")
                        l_oSb.Append(p_strAcctFrom.Replace("'", "''"))
                        l_oSb.Append("'")
                    End If
                    If String.IsNullOrEmpty(p_strAmount) Then
                        l_oSb.Append(",null")
                    Else
                        l_oSb.Append(",")
                        l_oSb.Append(AmountToSql(p_strAmount))
                    End If
                    If String.IsNullOrEmpty(p_strCurrencyAmount) Then
                        l_oSb.Append(",null")
                    Else
                        l_oSb.Append(",N'")
                        l_oSb.Append(p_strCurrencyAmount.Replace("'", "''"))
                        l_oSb.Append("'")
                    End If
                    If String.IsNullOrEmpty(p_strOpDate) Then
                        l_oSb.Append(",null")
                    Else
                        l_oSb.Append(",")
                        l_oSb.Append("{ts '")
                        l_oSb.Append(p_strOpDate.Substring(6, 4))
                        l_oSb.Append("-")
                        l_oSb.Append(p_strOpDate.Substring(0, 2))
                        l_oSb.Append("-")
                        l_oSb.Append(p_strOpDate.Substring(3, 2))
                        l_oSb.Append(" 00:00:00'}")
                    End If
                    l_oSb.Append(" )")
                    p_oCmd.CommandText = l_oSb.ToString
                    l_oSb.Remove(0, l_oSb.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                End If
                l_oRs.Close()
                l_oRs = Nothing
            End If
        Catch p_excError As Exception
            ' Only the local recordset is released here; the command and connection belong to the
            ' caller's handler.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16004]" & p_excError.Message & "<!--" & p_excError.StackTrace & "-->")
            Else
                RaiseComException("[16004]" & p_excError.Message)
            End If
        Finally
            l_oSb = Nothing
        End Try
    End Sub

End Class

' Returns one page of payment-job rows from DTSPAYJOB, left-joined to DTSPAYGENFILE, together with
' the total count of matching rows. ImplPayJobList builds a single WHERE clause from the optional
' filter, then runs it twice: once in a COUNT query and once in a ROW_NUMBER paging query. Both
' queries run inside a transaction that is rolled back at the end. The private SafeSql helpers
' check every caller value that is not quoted (operators, numbers, sort column and order) before
' it is put into the SQL, and throw ArgumentException otherwise. Any error is turned into a COM
' exception tagged [17011].
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions


Public Class ImplHISTORY
    Inherits BASE

    ''' <summary>
    ''' p_itotalRecords receives the count of all matching rows, not just the rows of the returned
    ''' page. Fields of the filter that are null or whitespace add no condition, and a Nothing
    ''' filter returns every job.
    ''' </summary>
    Function ImplPayJobList(ByVal p_oPayJobListParams As ZALDALIN.PayJobListParams, ByRef p_itotalRecords As Integer) As System.Collections.Generic.List(Of PayJob)
        ' Holds only the WHERE clause text. Because it is reused verbatim by the count query and
        ' the page query, the total and the page always apply the same conditions.
        Dim oSQLWhere As New StringBuilder("", 1024)
        Dim oCNX As New ADODB.Connection
        Dim oCMD As New ADODB.Command
        ' Kept outside Try so the Catch block can hand whatever is open to FreeDbContext.
        Dim oRs As ADODB.Recordset = Nothing
        ' Transaction level from BeginTrans, passed to FreeDbContext on error.
        Dim l_BeginTransID As Integer = 0
        Dim listOfPayJob As New System.Collections.Generic.List(Of PayJob)

        Try
            InitCommand(oCMD, True)
            ' A client-side cursor fetches the whole result into the recordset before it is read
            ' row by row.
            oCNX.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oCNX.Open(Dsn_Fi)
            InitConnection(oCNX)
            oCMD.ActiveConnection = oCNX
            ' Read-uncommitted is set only when Dsn_FiType is 1, so on that database the reads do
            ' not wait on locks but may see uncommitted rows.
            If (Dsn_FiType = 1) Then
                oCNX.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If
            ' Only SELECT statements run in this transaction, so the RollbackTrans at the end
            ' undoes nothing.
            l_BeginTransID = oCNX.BeginTrans()


            ' Each condition below starts with WHERE if the builder is still empty and with AND
            ' otherwise, so any subset of filters gives valid SQL.
            If (Not p_oPayJobListParams.filter Is Nothing) Then
                If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.idjob)) Then
                    If (oSQLWhere.Length = 0) Then
                        oSQLWhere.Append(" WHERE ")
                    Else
                        oSQLWhere.Append(" AND ")
                    End If
                    oSQLWhere.Append(" DTSPAYJOB.IDJOB Like '%")
                    ' Single quotes are doubled so the value stays inside the string literal.
                    oSQLWhere.Append(p_oPayJobListParams.filter.idjob.Replace("'", "''"))
                    oSQLWhere.Append("%' ")
                End If


                If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.statusjob)) Then
                    If (oSQLWhere.Length = 0) Then
                        oSQLWhere.Append(" WHERE ")
                    Else
                        oSQLWhere.Append(" AND ")
                    End If
                    ' The status that is tested is the same computed status that the page query
                    ' returns. A DTSPAYGENFILE status of 50008 or 50009 overrides the job status,
                    ' and a job without a generated file falls back to JOBSTATUS.
                    oSQLWhere.Append(" CASE WHEN DTSPAYGENFILE.FILESTATUS = 50008 OR DTSPAYGENFILE.FILESTATUS = 50009 THEN DTSPAYGENFILE.FILESTATUS ELSE DTSPAYJOB.JOBSTATUS END ")
                    ' "1" excludes the four listed codes, "2" keeps three of them, and any other
                    ' non-blank value keeps only 50008.
                    If (p_oPayJobListParams.filter.statusjob = "1") Then

                        oSQLWhere.Append(" NOT IN  (50008,50009,3,13) ")

                    ElseIf (p_oPayJobListParams.filter.statusjob = "2") Then

                        oSQLWhere.Append(" IN (50009,3,13) ")

                    Else

                        oSQLWhere.Append(" = 50008 ")

                    End If
                End If

                ' Every period uses DateTime.Now of this process and closes with 23:59:59 on the
                ' end day. A periodjob value outside 1 to 7 adds no condition.
                If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.periodjob)) Then

                    ' Today only, from 00:00:00 to 23:59:59.
                    If (p_oPayJobListParams.filter.periodjob = "1") Then
                        ' Aujourd'hui
                        Dim l_dateString As String = System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateString & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateString & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "2") Then

                        ' 7 derniers jours
                        Dim l_dateStringStart As String = System.DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                        ' The range runs from seven days ago through today, which is eight
                        ' calendar dates counting both ends.
                        Dim l_dateStringEnd As String = System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "3") Then

                        ' 30 derniers jours
                        Dim l_dateStringStart As String = System.DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                        ' Same shape as the previous case, but starting 30 days back.
                        Dim l_dateStringEnd As String = System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "4") Then


                        ' AddMonths(-12) keeps the day of month, clamping it when needed, so 29
                        ' February goes back to 28 February of the year before.
                        Dim l_dateStringStart As String = System.DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                        Dim l_dateStringEnd As String = System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "5") Then

                        ' DayOfWeek is 0 for Sunday, so the start is the most recent Sunday. On a
                        ' Wednesday (3), the start is three days earlier; on a Sunday, the start
                        ' is today.
                        Dim l_dateStringStart As String = System.DateTime.Now.Date.AddDays(-1 * System.DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                        Dim l_dateStringEnd As String = System.DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "6") Then

                        ' First day of the current month. Adding one month and subtracting one day
                        ' gives the month's last day, e.g. 1 Feb plus 1 month is 1 Mar, minus 1
                        ' day is 28 or 29 Feb.
                        Dim l_dateDebutDuMoisEnCours As New Date(System.DateTime.Now.Year, System.DateTime.Now.Month, 1)

                        ' The "01" in the format string is copied as literal text, so the start is
                        ' always the first of the month, matching l_dateDebutDuMoisEnCours.
                        Dim l_dateStringStart As String = System.DateTime.Now.Date.ToString("yyyy-MM-01", System.Globalization.CultureInfo.InvariantCulture)
                        Dim l_dateStringEnd As String = l_dateDebutDuMoisEnCours.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    ElseIf (p_oPayJobListParams.filter.periodjob = "7") Then

                        ' Literal "01-01" and "12-31" in the format strings pin the range to the
                        ' whole current calendar year, including its future dates.
                        Dim l_dateStringStart As String = System.DateTime.Now.Date.ToString("yyyy-01-01", System.Globalization.CultureInfo.InvariantCulture)
                        Dim l_dateStringEnd As String = System.DateTime.Now.ToString("yyyy-12-31", System.Globalization.CultureInfo.InvariantCulture)

                        If (oSQLWhere.Length = 0) Then
                            oSQLWhere.Append(" WHERE ")
                        Else
                            oSQLWhere.Append(" AND ")
                        End If
                        oSQLWhere.Append(" DTSPAYJOB.DATECREA >= {ts '" & l_dateStringStart & " 00:00:00'} ")
                        oSQLWhere.Append(" AND DTSPAYJOB.DATECREA <= {ts '" & l_dateStringEnd & " 23:59:59'} ")

                    End If

                End If


                ' The transaction sub-filters below are appended only inside this EXISTS. They
                ' therefore take effect only when trntype is set; with trntype blank they are
                ' ignored.
                If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trntype)) Then
                    If (oSQLWhere.Length = 0) Then
                        oSQLWhere.Append(" WHERE ")
                    Else
                        oSQLWhere.Append(" AND ")
                    End If
                    ' A job matches if at least one of its transactions, reached through
                    ' DTSPAYORIFILE and DTSPAYBATCH, satisfies every condition that follows. The
                    ' subquery is left open and closed only by the ")" appended after the last
                    ' sub-filter.
                    oSQLWhere.Append(" EXISTS (SELECT DTSPAYVIR.IDTRSVIR FROM DTSPAYVIR,DTSPAYBATCH,DTSPAYORIFILE WHERE DTSPAYVIR.IDBATCH = DTSPAYBATCH.IDBATCH AND DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE AND DTSPAYORIFILE.IDJOB = DTSPAYJOB.IDJOB AND DTSPAYVIR.VIR_TYPE ")
                    ' "1" selects VIR_TYPE 6. Every other non-blank value selects types 1, 2 and
                    ' 3.
                    If (p_oPayJobListParams.filter.trntype = "1") Then

                        oSQLWhere.Append(" = 6 ")

                    Else    ' "2" ou "3"

                        oSQLWhere.Append(" IN (1,2,3) ")


                    End If

                    ' For trntype "1", the payor and payee sides are swapped. Payor is matched
                    ' through the DTSPAYBENEF label and payee directly on PAYE, and the same swap
                    ' applies to the two account filters below.
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payor)) Then
                        If (p_oPayJobListParams.filter.trntype = "1") Then
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.BENEF_NAME IN (SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE DTSPAYBENEF.VPNAME = DTSPAYVIR.VPNAME AND DTSPAYBENEF.BENEF_LABEL LIKE '%{0}%')", p_oPayJobListParams.filter.payor.Replace("'", "''")))
                        Else
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.PAYEUR LIKE N'%{0}%'", p_oPayJobListParams.filter.payor.Replace("'", "''")))
                        End If
                    End If
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.paye)) Then
                        If (p_oPayJobListParams.filter.trntype = "1") Then
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.PAYE LIKE N'%{0}%'", p_oPayJobListParams.filter.paye.Replace("'", "''")))
                        Else
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.PAYE IN (SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF WHERE DTSPAYBENEF.VPNAME = DTSPAYVIR.VPNAME AND DTSPAYBENEF.BENEF_LABEL LIKE '%{0}%')", p_oPayJobListParams.filter.paye.Replace("'", "''")))
                        End If
                    End If
                    ' For trntype "1" the payor account is matched against ACCT_TO; otherwise
                    ' against ACCT_FROM.
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payoraccount)) Then
                        If (p_oPayJobListParams.filter.trntype = "1") Then
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.ACCT_TO LIKE N'%{0}%'", p_oPayJobListParams.filter.payoraccount.Replace("'", "''")))
                        Else
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.ACCT_FROM LIKE N'%{0}%'", p_oPayJobListParams.filter.payoraccount.Replace("'", "''")))
                        End If
                    End If
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payeaccount)) Then
                        If (p_oPayJobListParams.filter.trntype = "1") Then
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.ACCT_FROM LIKE N'%{0}%'", p_oPayJobListParams.filter.payeaccount.Replace("'", "''")))
                        Else
                            oSQLWhere.Append(String.Format(" AND DTSPAYVIR.ACCT_TO LIKE N'%{0}%'", p_oPayJobListParams.filter.payeaccount.Replace("'", "''")))
                        End If
                    End If

                    ' The date text is inserted into an ODBC {ts} literal with only its quotes
                    ' doubled, so it must already be in yyyy-MM-dd form for the database to accept
                    ' it.
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.execdatefrom)) Then
                        oSQLWhere.Append(" AND DTSPAYVIR.OP_DATE >= {ts '" & p_oPayJobListParams.filter.execdatefrom.Replace("'", "''") & " 00:00:00'}")
                    End If
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.execdateto)) Then
                        oSQLWhere.Append(" AND DTSPAYVIR.OP_DATE <= {ts '" & p_oPayJobListParams.filter.execdateto.Replace("'", "''") & " 00:00:00'}")
                    End If

                    ' A set operator with a blank or non-numeric amount makes SafeSqlNumber throw,
                    ' which ends the whole call through the Catch block.
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamount1type)) Then
                        oSQLWhere.Append(" AND DTSPAYVIR.AMOUNT " & SafeSqlComparison(p_oPayJobListParams.filter.trnamount1type) & " " & SafeSqlNumber(p_oPayJobListParams.filter.trnamount1))
                    End If
                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamount2type)) Then
                        oSQLWhere.Append(" AND DTSPAYVIR.AMOUNT " & SafeSqlComparison(p_oPayJobListParams.filter.trnamount2type) & " " & SafeSqlNumber(p_oPayJobListParams.filter.trnamount2))
                    End If


                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.debbic)) Then
                        oSQLWhere.Append(String.Format(" AND DTSPAYVIR.BANKEMET like N'%{0}%'", p_oPayJobListParams.filter.debbic.Replace("'", "''")))
                    End If

                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnref)) Then
                        oSQLWhere.Append(String.Format(" AND DTSPAYVIR.REFERENCE like N'%{0}%'", p_oPayJobListParams.filter.trnref.Replace("'", "''")))
                    End If

                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamountcurr)) Then
                        oSQLWhere.Append(String.Format(" AND DTSPAYVIR.CURRENCY_AMOUNT = N'{0}'", p_oPayJobListParams.filter.trnamountcurr.Replace("'", "''")))
                    End If

                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.urgent)) Then
                        ' SafeSqlInteger turns " 2 " into 2. A non-integer value throws and is
                        ' reported like any other error.
                        oSQLWhere.Append(String.Format(" AND DTSPAYVIR.EXECPRIORIT = {0}", SafeSqlInteger(p_oPayJobListParams.filter.urgent)))
                    End If

                    If (Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.motif)) Then
                        oSQLWhere.Append(String.Format(" AND DTSPAYVIR.MOTIF LIKE N'%{0}%'", p_oPayJobListParams.filter.motif.Replace("'", "''")))
                    End If

                    ' Closes the EXISTS subquery opened for trntype.
                    oSQLWhere.Append(")")

                End If
            End If


            ' The count uses the same join as the page query. A job joined to several
            ' DTSPAYGENFILE rows is counted once per row, as it is listed.
            oCMD.CommandText = "SELECT COUNT(*) PAYJOBCOUNT FROM DTSPAYJOB LEFT OUTER JOIN DTSPAYGENFILE ON DTSPAYJOB.IDJOB = DTSPAYGENFILE.IDJOB  " & oSQLWhere.ToString()
            oRs = oCMD.Execute()
            ' p_itotalRecords is left as the caller passed it if no count row comes back.
            If (Not oRs.EOF) Then
                p_itotalRecords = oRs.Fields("PAYJOBCOUNT").Value
            End If
            oRs.Close()
            oRs = Nothing

            ' Sort column and order are uppercased before checking, so "idjob" and "asc" are
            ' accepted. A Nothing sortedcolumn or sortorder fails on ToUpper and is reported
            ' through the Catch block. The column may be any name of the inner select T.
            oCMD.CommandText = "SELECT * FROM (" &
                                            "SELECT ROW_NUMBER() OVER(ORDER BY T." & SafeSqlSortColumn(p_oPayJobListParams.sortedcolumn.ToUpper()) & " " & SafeSqlSortOrder(p_oPayJobListParams.sortorder.ToUpper()) & ") SQLROWNUM, " &
                                            "T.IDJOB, T.JOBSTATUS, T.JOBERROR, T.DATECREA, T.NBRTRN, T.IDFIC, T.USER_CODE_RELANCE, T.DATE_RELANCE, T.NBTRNFILE " &
                                            "from (" & _
                                            "SELECT DTSPAYJOB.IDJOB,CASE WHEN DTSPAYGENFILE.FILESTATUS = 50008 OR DTSPAYGENFILE.FILESTATUS = 50009 THEN DTSPAYGENFILE.FILESTATUS ELSE DTSPAYJOB.JOBSTATUS END AS JOBSTATUS,CASE WHEN DTSPAYGENFILE.FILEERROR IS NOT NULL THEN DTSPAYGENFILE.FILEERROR ELSE DTSPAYJOB.JOBERROR END AS JOBERROR,DTSPAYJOB.DATECREA,DTSPAYJOB.NBRTRN,DTSPAYGENFILE.IDFIC,DTSPAYJOB.USER_CODE_RELANCE,DTSPAYJOB.DATE_RELANCE, (SELECT COUNT(*) from DTSPAYCORRID WHERE DTSPAYCORRID.IDFIC = DTSPAYGENFILE.IDFIC) AS NBTRNFILE FROM DTSPAYJOB LEFT OUTER JOIN DTSPAYGENFILE ON DTSPAYJOB.IDJOB = DTSPAYGENFILE.IDJOB " & oSQLWhere.ToString() & ") T " &
                                            ") TAB  WHERE TAB.SQLROWNUM BETWEEN " & (((p_oPayJobListParams.currentpage - 1) * p_oPayJobListParams.pagesize) + 1).ToString() & " AND " & (p_oPayJobListParams.currentpage * p_oPayJobListParams.pagesize).ToString()

            oRs = oCMD.Execute()

            While (Not oRs.EOF)

                Dim oPayJob As New PayJob()

                ' Trailing spaces are removed from the job id; leading ones are kept.
                oPayJob.idjob = oRs.Fields("IDJOB").Value.ToString().TrimEnd()
                oPayJob.joberror = If(oRs.Fields("JOBERROR").Value Is System.DBNull.Value, "", oRs.Fields("JOBERROR").Value.ToString())
                oPayJob.status = oRs.Fields("JOBSTATUS").Value
                ' A status of 50008 always comes back with an empty error text, even when an error
                ' column is filled.
                If (oPayJob.status = 50008) Then
                    oPayJob.joberror = ""
                End If
                oPayJob.nbrtrn = oRs.Fields("NBRTRN").Value
                ' 0 stands for a job that has no generated-file row in the left join.
                oPayJob.idfic = If(oRs.Fields("IDFIC").Value Is System.DBNull.Value, 0, CLng(oRs.Fields("IDFIC").Value))
                oPayJob.userrelaunch = If(oRs.Fields("USER_CODE_RELANCE").Value Is System.DBNull.Value, "", oRs.Fields("USER_CODE_RELANCE").Value.ToString())
                ' Dates are sent as invariant "yyyy-MM-dd HH:mm:ss" strings, with an empty string
                ' for a missing relaunch date.
                oPayJob.daterelaunch = If(oRs.Fields("DATE_RELANCE").Value IsNot System.DBNull.Value, CDate(oRs.Fields("DATE_RELANCE").Value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "")
                oPayJob.datecrea = CDate(oRs.Fields("DATECREA").Value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                oPayJob.nbrtrnfile = CLng(oRs.Fields("NBTRNFILE").Value)

                listOfPayJob.Add(oPayJob)

                oRs.MoveNext()
            End While
            oRs.Close()
            oRs = Nothing
            oCMD = Nothing


            ' Ends the transaction opened after connecting; the connection is then closed
            ' explicitly because nothing else here releases it.
            oCNX.RollbackTrans()
            oCNX.Close()
            oCNX = Nothing

        Catch ex As Exception

            ' Whatever was opened before the failure is passed, with the transaction level, to
            ' FreeDbContext before the error is raised.
            FreeDbContext(oRs, oCMD, oCNX, l_BeginTransID)
            ' WriteStackTrace is shared with other members of the class. Only the first error
            ' reported while it is False carries the stack trace, wrapped in an HTML comment;
            ' later errors carry the message alone.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[17011]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[17011]" + ex.Message)
            End If

        Finally
            oSQLWhere = Nothing

        End Try

        ' Holds the page rows in the order the database returned them.
        Return listOfPayJob

    End Function

    ''' <summary>
    ''' Accepts exactly one of the six operators after trimming, so " &gt;= " becomes "&gt;=".
    ''' Anything else throws.
    ''' </summary>
    Private Shared Function SafeSqlComparison(ByVal p_sOperator As String) As String
        Dim l_sOperator As String = p_sOperator.Trim()
        If (Array.IndexOf(New String() {"=", "<", ">", "<=", ">=", "<>"}, l_sOperator) < 0) Then
            Throw New ArgumentException("Invalid comparison operator")
        End If
        Return l_sOperator
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and rewrites the value in that same culture. "1,250.50"
    ''' becomes 1250.50, and Nothing, blank or non-numeric text throws.
    ''' </summary>
    Private Shared Function SafeSqlNumber(ByVal p_sValue As String) As String
        Dim l_dValue As Decimal
        If (p_sValue Is Nothing OrElse Not Decimal.TryParse(p_sValue.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, l_dValue)) Then
            Throw New ArgumentException("Invalid amount")
        End If
        Return l_dValue.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Unlike SafeSqlNumber there is no Nothing check, so callers must pass a non-null string;
    ''' ImplPayJobList only calls it after IsNullOrWhiteSpace.
    ''' </summary>
    Private Shared Function SafeSqlInteger(ByVal p_sValue As String) As String
        Dim l_iValue As Integer
        If (Not Integer.TryParse(p_sValue.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, l_iValue)) Then
            Throw New ArgumentException("Invalid priority")
        End If
        Return l_iValue.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Only uppercase letters, digits and underscores pass, which is why the caller uppercases
    ''' first. An empty string does not match and throws.
    ''' </summary>
    Private Shared Function SafeSqlSortColumn(ByVal p_sColumn As String) As String
        If (Not Regex.IsMatch(p_sColumn, "^[A-Z0-9_]+$")) Then
            Throw New ArgumentException("Invalid sort column")
        End If
        Return p_sColumn
    End Function

    ''' <summary>
    ''' An empty string passes and adds no direction, so the database applies its default ascending
    ''' order.
    ''' </summary>
    Private Shared Function SafeSqlSortOrder(ByVal p_sOrder As String) As String
        If (p_sOrder <> "" AndAlso p_sOrder <> "ASC" AndAlso p_sOrder <> "DESC") Then
            Throw New ArgumentException("Invalid sort order")
        End If
        Return p_sOrder
    End Function


End Class

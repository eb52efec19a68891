' Deletes unused beneficiaries for each task of an AP row with APTYPE 1, STATUS 1 and DATATYPE 0.
' One ADO connection is opened and the matching tasks are loaded into an array. For each task, the
' database function RunApLevelII is called, and only a result of 1 lets the task continue. The
' task's stored parameters and its AP's groups then shape one DELETE on BENEF for the task's
' VPNAME. SQL text is picked per dialect from Dsn_FiType (2 Oracle, 3 MySQL, otherwise SQL
' Server), and any failure is reported through RaiseComException with code 12006.
Imports System.Text
Imports ADODB

Partial Public Class ImplAPRUN
	Inherits BASE


	''' <summary>
	''' Takes no input and returns nothing. All work runs against the database named by Dsn_Fi, and
	''' errors reach the caller only as the COM exception raised in the Catch block.
	''' </summary>
	Private Sub m_deleteBenef()

        Dim ocn As ADODB.Connection = New ADODB.Connection()
        Dim ocmd As ADODB.Command = New ADODB.Command()
        Dim rec As ADODB.Recordset = Nothing
        ' Receives the GetRows result, a 2-D array indexed (column, row) in select order. Column 0
        ' is IDTASK, 2 is VPNAME and 3 is IDAP; column 1, DATATYPE, is not read afterwards.
        Dim tasks As Array
        Dim index As Integer

        Dim sqlstr As New StringBuilder("", 512)
        ' Kept apart from sqlstr because the DELETE text is assembled across several reads while
        ' sqlstr is reused for the parameter and AP_GRP queries in between.
        Dim sqlstrf As New StringBuilder("", 512)

        Try

            InitCommand(ocmd, True)

            ' Set before Open so the recordsets opened on this connection use a client-side
            ' cursor.
            ocn.CursorLocation = CursorLocationEnum.adUseClient

            ocn.Open(Dsn_Fi)
            InitConnection(ocn)

            ' Every query and the DELETE below run through this single command on this single
            ' connection.
            ocmd.ActiveConnection = ocn

            ' The join yields one row per task, so an AP with several tasks is processed once per
            ' task.
            sqlstr.Append("select AP_TASK.IDTASK,AP.DATATYPE,AP.VPNAME,AP.IDAP from AP,AP_TASK WHERE AP.APTYPE = 1 AND AP.STATUS = 1 AND AP.DATATYPE = 0 AND AP.IDAP = AP_TASK.IDAP")

            ocmd.CommandText = sqlstr.ToString

            rec = ocmd.Execute()

            ' Each statement is cleared right after it is handed to the command, because the loop
            ' relies on sqlstr starting empty for the next one.
            sqlstr.Remove(0, sqlstr.Length)

            If Not rec.EOF Then

                ' GetRows pulls all task rows out at once, which lets the recordset be closed so
                ' rec can be reused for each query inside the loop.
                tasks = rec.GetRows()
                rec.Close()
                rec = Nothing

                ' Dimension 1 is the row count because dimension 0 holds the columns; for example,
                ' three tasks give index 0 to 2.
                For index = 0 To tasks.GetLength(1) - 1

                    ' Only the call syntax differs between dialects: Oracle needs FROM DUAL and
                    ' SQL Server needs the dbo prefix. For example, IDTASK 42 on Oracle becomes
                    ' "SELECT RunApLevelII(42) AS RES FROM DUAL".
                    If Dsn_FiType = 2 Then 'Oracle
                        sqlstr.Append("SELECT RunApLevelII(")
                        sqlstr.Append(CStr(tasks.GetValue(0, index)))
                        sqlstr.Append(") AS RES FROM DUAL")
                    ElseIf Dsn_FiType = 3 Then 'MySql
                        sqlstr.Append("SELECT RunApLevelII(")
                        sqlstr.Append(CStr(tasks.GetValue(0, index)))
                        sqlstr.Append(") AS RES")
                    Else
                        sqlstr.Append("SELECT dbo.RunApLevelII(")
                        sqlstr.Append(CStr(tasks.GetValue(0, index)))
                        sqlstr.Append(") AS RES")
                    End If

                    ocmd.CommandText = sqlstr.ToString
                    sqlstr.Remove(0, sqlstr.Length)
                    ' On the first pass rec is already Nothing from the close above. On later
                    ' passes it still holds the previous task's AP_GRP recordset, which is closed
                    ' before being replaced.
                    If rec IsNot Nothing Then rec.Close() : rec = Nothing
                    rec = ocmd.Execute

                    ' Only RES equal to 1 leads to a deletion, and any other value skips the task.
                    ' A null RES makes the conversion throw, which ends the whole run in the
                    ' Catch.
                    If CType(rec.Fields("RES").Value, Integer) = 1 Then

                        ' Each task parameter is a separate AP_TASK_DATA row keyed by DATANAME,
                        ' and this query pivots the four into columns. The left joins keep the
                        ' task row even when a parameter is missing, yielding null for it.
                        sqlstr.Append("select ")
                        sqlstr.Append("D1.TSHORT AS beneftype, D2.TSHORT AS benefsrc, ")
                        sqlstr.Append("D5.TSHORT AS benefinactnum, D6.TSHORT AS benefinactsel")
                        sqlstr.Append(" from AP_TASK ")
                        sqlstr.Append("LEFT OUTER JOIN AP_TASK_DATA D1 ON (D1.IDTASK = AP_TASK.IDTASK AND D1.DATANAME = 'beneftype')")
                        sqlstr.Append("LEFT OUTER JOIN AP_TASK_DATA D2 ON (D2.IDTASK = AP_TASK.IDTASK AND D2.DATANAME = 'benefsrc')")
                        sqlstr.Append("LEFT OUTER JOIN AP_TASK_DATA D5 ON (D5.IDTASK = AP_TASK.IDTASK AND D5.DATANAME = 'benefinactnum')")
                        sqlstr.Append("LEFT OUTER JOIN AP_TASK_DATA D6 ON (D6.IDTASK = AP_TASK.IDTASK AND D6.DATANAME = 'benefinactsel')")
                        sqlstr.Append("WHERE AP_TASK.IDTASK = ")
                        sqlstr.Append(CStr(tasks.GetValue(0, index)))

                        ocmd.CommandText = sqlstr.ToString
                        rec.Close() : rec = Nothing
                        rec = ocmd.Execute
                        sqlstr.Remove(0, sqlstr.Length)

                        ' The base DELETE removes this VPNAME's BENEF rows whose name is used
                        ' neither as BENEF_NAME nor as PAYE by any VIR row of the same VPNAME with
                        ' STATUS other than 8 and below 2001. Doubling single quotes keeps VPNAME
                        ' a plain literal.
                        sqlstrf.Append("DELETE FROM BENEF WHERE VPNAME = '")
                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                        sqlstrf.Append("'")
                        sqlstrf.Append(" AND BENEF_NAME NOT IN (SELECT distinct VIR.BENEF_NAME FROM VIR WHERE VIR.STATUS <> 8 AND STATUS < 2001 AND VIR.VPNAME = '")
                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                        sqlstrf.Append("' AND (VIR.BENEF_NAME IS NOT NULL OR VIR.BENEF_NAME <> ''))")
                        sqlstrf.Append(" AND BENEF_NAME NOT IN (SELECT distinct VIR.PAYE FROM VIR WHERE VIR.STATUS <> 8 AND STATUS < 2001 AND VIR.VPNAME = '")
                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                        sqlstrf.Append("' AND (VIR.PAYE IS NOT NULL OR VIR.PAYE <> ''))")

                        ' The DELETE runs only inside this branch, so when the parameter query
                        ' returns no row, nothing is deleted for this task.
                        If Not rec.EOF Then

                            ' A null field gives an empty string through ToString, so an unset
                            ' parameter adds no filter. Set values are appended unquoted and
                            ' compared as numbers.
                            If Not String.IsNullOrEmpty(rec.Fields("beneftype").Value.ToString()) Then
                                sqlstrf.Append(" AND BENEF.TYPE =")
                                sqlstrf.Append(rec.Fields("beneftype").Value.ToString())
                            End If

                            If Not String.IsNullOrEmpty(rec.Fields("benefsrc").Value.ToString()) Then
                                sqlstrf.Append(" AND BENEF.SOURCE =")
                                sqlstrf.Append(rec.Fields("benefsrc").Value.ToString())
                            End If

                            ' The inactivity filter needs both a count and a unit. Unit 0 means
                            ' days, 1 months and 2 years; any other unit adds no inactivity
                            ' condition.
                            If (Not String.IsNullOrEmpty(rec.Fields("benefinactnum").Value.ToString())) And (Not String.IsNullOrEmpty(rec.Fields("benefinactsel").Value.ToString())) Then

                                ' Keeps only beneficiaries whose STATUS_BENEF row for this VPNAME
                                ' has STATUS 0 and a date at least N days old. For example, N = 30
                                ' on SQL Server renders DATEADD(day, 30, STATUS_BENEF.STATUS_DATE)
                                ' <= GETDATE(). Oracle adds the days by plain date arithmetic.
                                If CType(rec.Fields("benefinactsel").Value, Integer) = 0 Then 'jour
                                    If Dsn_FiType = 2 Then 'Oracle
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND STATUS_BENEF.STATUS_DATE + ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(" <= SYSDATE")
                                        ' The correlated subquery requires that status-0 row to
                                        ' carry the beneficiary's latest STATUS_DATE for this
                                        ' VPNAME, so an old status 0 followed by a newer status
                                        ' row does not qualify.
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    ElseIf Dsn_FiType = 3 Then 'MySql
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND TIMESTAMPADD(day, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= CURRENT_TIMESTAMP")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    Else
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND DATEADD(day, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= GETDATE()")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    End If

                                ElseIf CType(rec.Fields("benefinactsel").Value, Integer) = 1 Then 'mois

                                    ' Same filter as the day case, with the period added as
                                    ' months: add_months on Oracle, TIMESTAMPADD(Month) on MySQL
                                    ' and DATEADD(Month) otherwise.
                                    If Dsn_FiType = 2 Then 'Oracle
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND add_months(STATUS_BENEF.STATUS_DATE, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(") <= SYSDATE")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    ElseIf Dsn_FiType = 3 Then 'MySql
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND TIMESTAMPADD(Month, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= CURRENT_TIMESTAMP")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    Else
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND DATEADD(Month, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= GETDATE()")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    End If

                                ElseIf CType(rec.Fields("benefinactsel").Value, Integer) = 2 Then 'annee

                                    ' Years are handled like months but with a year-sized offset,
                                    ' so only the date-add expression changes per dialect.
                                    If Dsn_FiType = 2 Then 'Oracle
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND add_months(STATUS_BENEF.STATUS_DATE, ")
                                        ' Oracle gets the years as months through add_months, so a
                                        ' count of 2 renders add_months(STATUS_BENEF.STATUS_DATE,
                                        ' 24). The other dialects add years directly.
                                        sqlstrf.Append((CType(rec.Fields("benefinactnum").Value, Integer) * 12).ToString())
                                        sqlstrf.Append(") <= SYSDATE")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    ElseIf Dsn_FiType = 3 Then 'MySql
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND TIMESTAMPADD(Year, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= CURRENT_TIMESTAMP")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    Else
                                        sqlstrf.Append(" AND BENEF.BENEF_NAME IN (SELECT STATUS_BENEF.BENEF_NAME FROM STATUS_BENEF WHERE STATUS_BENEF.STATUS = 0 AND STATUS_BENEF.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("' AND DATEADD(Year, ")
                                        sqlstrf.Append(rec.Fields("benefinactnum").Value.ToString())
                                        sqlstrf.Append(", STATUS_BENEF.STATUS_DATE) <= GETDATE()")
                                        sqlstrf.Append(" AND (select max(S1.STATUS_DATE) from STATUS_BENEF S1 WHERE S1.BENEF_NAME = STATUS_BENEF.BENEF_NAME AND S1.VPNAME = '")
                                        sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                        sqlstrf.Append("') = STATUS_BENEF.STATUS_DATE)")
                                    End If
                                End If

                            End If

                            ' Reads the groups attached to this task's AP through IDAP, column 3.
                            ' This runs after the parameter fields have been used, so that
                            ' recordset can be closed and rec reused.
                            sqlstr.Append("SELECT IDGRP FROM AP_GRP WHERE IDAP =")
                            sqlstr.Append(tasks.GetValue(3, index).ToString())
                            ocmd.CommandText = sqlstr.ToString
                            sqlstr.Remove(0, sqlstr.Length)
                            rec.Close() : rec = Nothing
                            rec = ocmd.Execute

                            Dim listGrp As String = ""
                            ' Joins the group ids with commas for the IN list; for example, IDGRP
                            ' 4 and 9 give "4,9".
                            Do While (Not rec.EOF)
                                If String.IsNullOrEmpty(listGrp) Then
                                    listGrp = rec.Fields("IDGRP").Value.ToString()
                                Else
                                    listGrp = listGrp + "," + rec.Fields("IDGRP").Value.ToString()
                                End If
                                rec.MoveNext()
                            Loop
                            ' With no groups, no group restriction is added, and the DELETE covers
                            ' every matching beneficiary of the VPNAME.
                            If Not String.IsNullOrEmpty(listGrp) Then
                                sqlstrf.Append(" AND BENEF.BENEF_NAME in (SELECT DISTINCT BENEF_NAME FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.VPNAME = '")
                                sqlstrf.Append(CStr(tasks.GetValue(2, index)).Replace("'", "''"))
                                sqlstrf.Append("' AND GRP_BENEF_LIST.IDGRP in (")
                                sqlstrf.Append(listGrp)
                                sqlstrf.Append("))")
                            End If

                            ocmd.CommandText = sqlstrf.ToString
                            ' adExecuteNoRecords keeps ADO from building a recordset for the
                            ' DELETE. rec still holds the AP_GRP recordset, which is closed on the
                            ' next pass or after the loop.
                            ocmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                            ' Empties sqlstrf so the next task's DELETE starts from scratch.
                            sqlstrf.Remove(0, sqlstrf.Length)
                        End If
                    End If

                Next

            End If

            ' This cleanup covers only the success path; on failure the Catch passes the objects
            ' to FreeDbContext instead.
            If rec IsNot Nothing Then rec.Close() : rec = Nothing
            ocmd = Nothing
            ocn.Close()
            ocn = Nothing

            sqlstr = Nothing
            sqlstrf = Nothing

        Catch e As Exception

            sqlstr = Nothing
            sqlstrf = Nothing

            ' rec and ocmd may already be Nothing here, depending on where the failure happened.
            FreeDbContext(rec, ocmd, ocn, 0)

            ' WriteStackTrace is set on the first failure, so only an exception raised while it is
            ' False carries the stack trace inside HTML comment markers. Later ones carry just the
            ' message, and both are prefixed with [12006].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12006]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[12006]" & e.Message)
            End If

        End Try

    End Sub

End Class

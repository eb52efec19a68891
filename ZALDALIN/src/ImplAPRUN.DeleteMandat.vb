' Deletes mandates in bulk for tasks linked to AP rows of type 1, status 1 and data type 20. It
' lists those tasks and calls the database function RunApLevelII for each one. When the result is
' 1, it reads the task's filter parameters and, if the task row is found, issues a DELETE against
' MANDAT for that task's VPNAME. One ADODB connection and one command serve every query, while the
' recordset variable is reopened at each step and closed at the end of each iteration. The SQL
' text is built in two StringBuilders, and the dialect (Oracle, MySQL or SQL Server) is chosen
' from Dsn_FiType. Any error frees the database objects and is raised again as a COM exception.
Option Explicit On

Imports ADODB
Imports System.Text

Public Class ImplAPRUN
    Inherits BASE

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''
    '''Suppression des mandats
    '''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub m_deleteMandat()
        ' The connection, command and recordset are declared before Try so the Catch block can
        ' pass whatever was opened to FreeDbContext.
        Dim cnx As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim lig As Array
        Dim lp As Integer

        ' Each builder starts with room for 512 characters. str_req holds the SELECT statements
        ' and str_req2 holds the DELETE, so the DELETE can be built while the parameter recordset
        ' from str_req is still being read.
        Dim str_req As New StringBuilder("", 512)
        Dim str_req2 As New StringBuilder("", 512)

        Try

            InitCommand(cmd, True)

            ' The cursor location has to be set before Open for it to apply to the connection.
            cnx.CursorLocation = CursorLocationEnum.adUseClient
            cnx.Open(Dsn_Fi)

            InitConnection(cnx)

            cmd.ActiveConnection = cnx

            ' Returns one row per AP_TASK of a matching AP row. The column order matters because
            ' the loop reads IDTASK at index 0 and VPNAME at index 2.
            str_req.Append("select AP_TASK.IDTASK,AP.DATATYPE,AP.VPNAME,AP.IDAP from AP,AP_TASK WHERE AP.APTYPE = 1 AND AP.STATUS = 1 AND AP.DATATYPE = 20 AND AP.IDAP = AP_TASK.IDAP")

            cmd.CommandText = str_req.ToString

            rs = cmd.Execute()
            ' str_req is emptied as soon as its text is in CommandText, so each per-task query
            ' starts from an empty buffer.
            str_req.Remove(0, str_req.Length)

            If Not rs.EOF Then

                ' GetRows returns a two-dimensional array indexed (field, row), so lig.GetValue(0,
                ' lp) is the IDTASK of row lp. Copying the rows out and closing the recordset lets
                ' rs be reused inside the loop.
                lig = rs.GetRows()
                rs.Close()
                rs = Nothing

                ' GetLength(1) is the row count: with 3 tasks, lp runs 0, 1, 2.
                For lp = 0 To lig.GetLength(1) - 1

                    ' The same call is written three ways: Oracle needs FROM DUAL, MySQL takes a
                    ' bare SELECT, and SQL Server needs the dbo prefix for a scalar function. For
                    ' IDTASK 42 on SQL Server the text is SELECT dbo.RunApLevelII(42) AS RES.
                    If Dsn_FiType = 2 Then
                        ' Oracle
                        str_req.Append("SELECT RunApLevelII(")
                        str_req.Append(CType(lig.GetValue(0, lp), String))
                        str_req.Append(") AS RES FROM DUAL")
                    ElseIf Dsn_FiType = 3 Then
                        ' MySQL
                        str_req.Append("SELECT RunApLevelII(")
                        str_req.Append(CType(lig.GetValue(0, lp), String))
                        str_req.Append(") AS RES")
                    Else
                        ' Fonction stockée MS SQL Server
                        str_req.Append("SELECT dbo.RunApLevelII(")
                        str_req.Append(CType(lig.GetValue(0, lp), String))
                        str_req.Append(") AS RES")
                    End If

                    cmd.CommandText = str_req.ToString
                    str_req.Remove(0, str_req.Length)

                    rs = cmd.Execute()

                    ' Only a result of exactly 1 leads to deletion. Any other value goes straight
                    ' to closing the recordset for this task.
                    If CInt(rs.Fields("RES").Value) = 1 Then

                        ' Each LEFT OUTER JOIN pulls one named parameter from AP_TASK_DATA. The
                        ' task row is returned even when a parameter is missing, with NULL in that
                        ' column, and the aliases become the field names read below.
                        str_req.Append("select ")
                        str_req.Append("D1.TSHORT AS mandattype, D2.TSHORT AS mandatsrc, ")
                        str_req.Append("D5.TSHORT AS mandatinactnum, D6.TSHORT AS mandatinactsel")

                        str_req.Append(" from AP_TASK ")
                        str_req.Append("LEFT OUTER JOIN AP_TASK_DATA D1 ON (D1.IDTASK = AP_TASK.IDTASK AND D1.DATANAME = 'mandattype')")
                        str_req.Append("LEFT OUTER JOIN AP_TASK_DATA D2 ON (D2.IDTASK = AP_TASK.IDTASK AND D2.DATANAME = 'mandatsrc')")
                        str_req.Append("LEFT OUTER JOIN AP_TASK_DATA D5 ON (D5.IDTASK = AP_TASK.IDTASK AND D5.DATANAME = 'mandatinactnum')")
                        str_req.Append("LEFT OUTER JOIN AP_TASK_DATA D6 ON (D6.IDTASK = AP_TASK.IDTASK AND D6.DATANAME = 'mandatinactsel')")
                        str_req.Append("WHERE AP_TASK.IDTASK = ")

                        str_req.Append(CType(lig.GetValue(0, lp), String))

                        cmd.CommandText = str_req.ToString

                        ' The RES recordset is closed before rs is reassigned to the parameter
                        ' query.
                        rs.Close()
                        rs = Nothing
                        rs = cmd.Execute()
                        str_req.Remove(0, str_req.Length)

                        ' The base DELETE removes every mandate of this VPNAME except those
                        ' referenced by a VIR or VIR_RECCUR row of VIR_TYPE 6 with the same
                        ' VPNAME. The IS NOT NULL tests matter because NOT IN against a subquery
                        ' that yields a NULL matches no rows. Quotes in VPNAME are doubled each
                        ' time it is embedded in a literal, so O'Neil becomes O''Neil.
                        str_req2.Append("DELETE FROM MANDAT WHERE VPNAME = '")
                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                        str_req2.Append("'")
                        str_req2.Append(" AND IDMANDAT NOT IN (SELECT distinct VIR.IDMANDAT FROM VIR WHERE VIR.VIR_TYPE = 6 AND VIR.IDMANDAT IS NOT NULL AND VIR.VPNAME = '")
                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                        str_req2.Append("') ")

                        str_req2.Append(" AND IDMANDAT NOT IN (SELECT distinct VIR_RECCUR.IDMANDAT FROM VIR_RECCUR WHERE VIR_RECCUR.VIR_TYPE = 6 AND VIR_RECCUR.IDMANDAT IS NOT NULL AND VIR_RECCUR.VPNAME = '")
                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                        str_req2.Append("') ")

                        ' The DELETE runs only when the parameter query returns the task row, and
                        ' each filter below narrows it further.
                        If Not rs.EOF Then

                            ' A NULL field gives DBNull, whose ToString is an empty string, so an
                            ' absent parameter adds no condition.
                            If Not String.IsNullOrEmpty(rs.Fields("mandattype").Value.ToString()) Then

                                str_req2.Append(" AND MANDAT.RECURRENCE =")
                                str_req2.Append(rs.Fields("mandattype").Value.ToString())

                            End If

                            If Not String.IsNullOrEmpty(rs.Fields("mandatsrc").Value.ToString()) Then

                                str_req2.Append(" AND MANDAT.SOURCE =")
                                str_req2.Append(rs.Fields("mandatsrc").Value.ToString())

                            End If

                            ' The age filter needs both the count and the unit; if either is
                            ' missing, no age condition is added. Unit 0 means days, 1 means
                            ' months and 2 means years, and any other unit adds nothing. The
                            ' filter keeps only mandates that have a MANDATHST row with STATUS 5
                            ' whose creation time plus the count is at or before now.
                            If Not String.IsNullOrEmpty(rs.Fields("mandatinactnum").Value.ToString()) And Not String.IsNullOrEmpty(rs.Fields("mandatinactsel").Value.ToString()) Then

                                If CInt(rs.Fields("mandatinactsel").Value) = 0 Then

                                    ' Oracle adds days with plain date arithmetic, MySQL uses
                                    ' TIMESTAMPADD and SQL Server uses DATEADD. With a count of 30
                                    ' on SQL Server the condition is DATEADD(day, 30,
                                    ' MANDATHST.DATE_TIME_CREA) <= GETDATE().
                                    If Dsn_FiType = 2 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND MANDATHST.DATE_TIME_CREA + ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(" <= SYSDATE )")
                                    ElseIf Dsn_FiType = 3 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND TIMESTAMPADD(day, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= CURRENT_TIMESTAMP )")
                                    Else
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND DATEADD(day, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= GETDATE() )")
                                    End If

                                ElseIf CInt(rs.Fields("mandatinactsel").Value) = 1 Then

                                    If Dsn_FiType = 2 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND add_months(MANDATHST.DATE_TIME_CREA, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(") <= SYSDATE )")
                                    ElseIf Dsn_FiType = 3 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND TIMESTAMPADD(Month, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= CURRENT_TIMESTAMP )")
                                    Else
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND DATEADD(Month, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= GETDATE() )")
                                    End If

                                ElseIf CInt(rs.Fields("mandatinactsel").Value) = 2 Then

                                    ' The Oracle branch expresses years through add_months, so the
                                    ' count is multiplied by 12: a count of 2 becomes
                                    ' add_months(MANDATHST.DATE_TIME_CREA, 24).
                                    If Dsn_FiType = 2 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND add_months(MANDATHST.DATE_TIME_CREA, ")
                                        str_req2.Append((CInt(rs.Fields("mandatinactnum").Value) * 12).ToString())
                                        str_req2.Append(") <= SYSDATE )")
                                    ElseIf Dsn_FiType = 3 Then
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND TIMESTAMPADD(Year, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= CURRENT_TIMESTAMP )")
                                    Else
                                        str_req2.Append(" AND MANDAT.IDMANDAT IN (SELECT MANDATHST.IDMANDAT FROM MANDATHST WHERE MANDATHST.STATUS = 5 AND MANDATHST.VPNAME = '")
                                        str_req2.Append(Replace(CType(lig.GetValue(2, lp), String), "'", "''"))
                                        str_req2.Append("' AND DATEADD(Year, ")
                                        str_req2.Append(rs.Fields("mandatinactnum").Value.ToString())
                                        str_req2.Append(", MANDATHST.DATE_TIME_CREA) <= GETDATE() )")
                                    End If
                                End If
                            End If

                            cmd.CommandText = str_req2.ToString
                            ' adExecuteNoRecords tells ADODB that the DELETE returns no rows, so
                            ' no recordset is built.
                            cmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            ' Emptying str_req2 here keeps this DELETE text from being carried
                            ' into the next task's statement.
                            str_req2.Remove(0, str_req2.Length)

                        End If

                    End If

                    ' Closes whichever recordset is current: the RES result when the function did
                    ' not return 1, otherwise the parameter result.
                    rs.Close()
                    rs = Nothing

                Next

            End If
            ' These releases are reached only on success; on an error, the Catch block hands the
            ' objects to FreeDbContext instead.
            cmd = Nothing

            cnx.Close()
            cnx = Nothing

        Catch ex As Exception

            ' FreeDbContext receives the objects as they stood when the error occurred, which can
            ' include a recordset still open in the middle of the loop.
            FreeDbContext(rs, cmd, cnx, 0)

            ' While the WriteStackTrace flag is False, the error carries the stack trace inside
            ' <!-- --> after the message, and the flag is set. Once it is True, later errors carry
            ' only the message. Both forms start with the code [12014].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12014]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12014]" & ex.Message)
            End If

        Finally

            ' The builders are released in Finally, so this happens whether or not an error
            ' occurred.
            str_req = Nothing
            str_req2 = Nothing

        End Try

    End Sub

End Class

' Deletes transfer rows from VIR as directed by automatic-procedure tasks. m_deleteVir reads every
' task of procedures with APTYPE 1, STATUS 1 and DATATYPE 1 to 6, and calls the database function
' RunApLevelII for each task. Only tasks where that function returns 1 go on: a SELECT on VIR is
' built from the task's stored parameters and the procedure's categories. Each matching row goes
' to m_RunSqlDelVir, which deletes a single transfer, a whole remittance or a batch, inside a
' transaction the caller opens and commits per row. m_CreateOpBatchId uses a command passed in to
' insert a PAYBATCH row, find its IDBATCH again, append it to a comma-separated list and write its
' status and AP_EXEC rows. SQL text is chosen per dialect from Dsn_FiType (Oracle, PostgreSQL,
' otherwise SQL Server), and errors go through RaiseComException with the stack trace only while
' WriteStackTrace is still False.
Imports System.Windows.Forms
Imports Sage.fcs.client.common.contract
Imports System
Imports System.Text
Imports ADODB
Imports System.Runtime.InteropServices
Imports SevenZip
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports ADODB.Recordset

Public Class ImplAPRUN
    Inherits BASE

    ''' <summary>
    ''' Works in three nested stages on one connection and one command object: the task list, then
    ''' per task a gate query and a parameter query, then per matching VIR row a delete in its own
    ''' transaction. The StringBuilders are reused and must be emptied after each CommandText
    ''' assignment, or the next query would be appended to the previous one.
    ''' </summary>
    Private Sub m_deleteVir()
        Dim l_odb As ADODB.Connection = New ADODB.Connection 'Database
        Dim l_oDBCmd As ADODB.Command = New ADODB.Command 'Command
        Dim l_oDBRs As Recordset = Nothing
        Dim l_arStruct As Array
        Dim l_lngNb_Item As Integer
        Dim l_sSql As New StringBuilder("", 512)
        Dim l_sSqlWhere As New StringBuilder("", 512)
        Dim l_sSqlBkList As String
        Dim l_arRes_1_1_VIR As Array
        Dim l_arRes_1_1_VIR_Item As Integer
        Dim l_idRemise As String
        Dim l_idTrsVir As String
        Dim l_idBatch As String
        Dim l_trnbkstlst As String
        ' Receives the transaction nesting level returned by BeginTrans, and stays 0 until the
        ' first transaction starts, so the error path can tell FreeDbContext whether one was
        ' begun.
        Dim l_CurNum As Integer = 0
        Try
            'Initialisation de la commande
            InitCommand(l_oDBCmd, True)
            'Initialisation de la connexion
            l_odb.CursorLocation = CursorLocationEnum.adUseClient
            ' CursorLocation is set before Open so the connection and its recordsets use
            ' client-side cursors.
            l_odb.Open(Dsn_Fi)
            'Spécifique à la base de données
            InitConnection(l_odb)
            'Connexion de la commande
            l_oDBCmd.ActiveConnection = l_odb
            'Requete
            l_sSql.Append("select AP_TASK.IDTASK,AP.DATATYPE,AP.VPNAME,AP.IDAP from AP,AP_TASK WHERE AP.APTYPE = 1 AND AP.STATUS = 1 AND AP.DATATYPE in (1,2,3,4,5,6) AND AP.IDAP = AP_TASK.IDAP")
            ' Returns one row per task, with columns in a fixed order read later by index: 0
            ' IDTASK, 1 DATATYPE, 2 VPNAME, 3 IDAP.
            l_oDBCmd.CommandText = l_sSql.ToString
            'Execution de la requete
            l_oDBRs = l_oDBCmd.Execute()
            ' Empties the builder so the per-task queries start from an empty string.
            l_sSql.Remove(0, l_sSql.Length)
            'Si RS non vide
            If Not l_oDBRs.EOF Then
                'Identification des données du TK
                'on met les données dans un tableau
                l_arStruct = l_oDBRs.GetRows
                'on déconnecte le RS
                l_oDBRs.Close()
                ' GetRows gives a 2-D array indexed (column, row), so GetLength(1) is the row
                ' count; the recordset is closed before the same command runs the inner queries.
                l_oDBRs = Nothing
                'on boucle pour traiter chaque ligne
                For l_lngNb_Item = 0 To l_arStruct.GetLength(1) - 1
                    'Oracle
                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                        ' Each dialect calls the same function differently: Oracle needs FROM
                        ' DUAL, and SQL Server needs the dbo schema prefix on a scalar function.
                        ' The task id (column 0) is inserted as a bare number.
                        l_sSql.Append("SELECT RunApLevelII(")
                        l_sSql.Append(CType(l_arStruct.GetValue(0, l_lngNb_Item), String))
                        l_sSql.Append(") AS RES FROM DUAL")
                        'PostgreSQL
                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                        l_sSql.Append("SELECT RunApLevelII(")
                        l_sSql.Append(CType(l_arStruct.GetValue(0, l_lngNb_Item), String))
                        l_sSql.Append(") AS RES")
                        'SqlServer
                    Else
                        l_sSql.Append("SELECT dbo.RunApLevelII(")
                        l_sSql.Append(CType(l_arStruct.GetValue(0, l_lngNb_Item), String))
                        l_sSql.Append(") AS RES")
                    End If
                    l_oDBCmd.CommandText = l_sSql.ToString
                    l_sSql.Remove(0, l_sSql.Length)
                    'Execution de la requete
                    l_oDBRs = l_oDBCmd.Execute()
                    ' Only a result of exactly 1 lets the task go on; any other value skips it and
                    ' just closes the recordset.
                    If CInt(l_oDBRs.Fields("RES").Value) = 1 Then
                        l_oDBRs.Close()
                        l_oDBRs = Nothing
                        'Donnees TK
                        l_sSql.Append("select ")
                        ' Each LEFT OUTER JOIN below turns one named AP_TASK_DATA entry into a
                        ' column, so a missing entry gives NULL instead of dropping the row.
                        ' trnstatus is forced to 8 when absent.
                        l_sSql.Append("D1.TVARCHAR AS IDBKLST, D2.TSHORT AS trnsrc, D3.TSHORT AS trncreanum,")
                        l_sSql.Append("D4.TSHORT AS trncreasel, D5.TSHORT AS trnstatusgennum, D6.TSHORT AS trnstatusgensel, CASE WHEN D7.TSHORT IS NULL THEN 8 ELSE D7.TSHORT END AS trnstatus")
                        l_sSql.Append(" from AP_TASK ")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D1 ON (D1.IDTASK = AP_TASK.IDTASK AND D1.DATANAME = 'IDBKLST')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D2 ON (D2.IDTASK = AP_TASK.IDTASK AND D2.DATANAME = 'trnsrc')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D3 ON (D3.IDTASK = AP_TASK.IDTASK AND D3.DATANAME = 'trncreanum')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D4 ON (D4.IDTASK = AP_TASK.IDTASK AND D4.DATANAME = 'trncreasel')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D5 ON (D5.IDTASK = AP_TASK.IDTASK AND D5.DATANAME = 'trnstatusgennum')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D6 ON (D6.IDTASK = AP_TASK.IDTASK AND D6.DATANAME = 'trnstatusgensel')")
                        l_sSql.Append("LEFT OUTER JOIN AP_TASK_DATA D7 ON (D7.IDTASK = AP_TASK.IDTASK AND D7.DATANAME = 'trnstatus')")
                        l_sSql.Append("WHERE AP_TASK.IDTASK = ")
                        ' The WHERE clause has no leading space, but it follows a closing
                        ' parenthesis, so the SQL still parses.
                        l_sSql.Append(CType(l_arStruct.GetValue(0, l_lngNb_Item), String))
                        'Requete
                        l_oDBCmd.CommandText = l_sSql.ToString
                        'Execution de la requete
                        l_oDBRs = l_oDBCmd.Execute()
                        l_sSql.Remove(0, l_sSql.Length)
                        If Not l_oDBRs.EOF Then
                            ' The base filter matches VIR_TYPE to the procedure's DATATYPE and
                            ' VPNAME to its VPNAME. Single quotes in VPNAME are doubled so the
                            ' literal stays intact, for example a'b becomes 'a''b'.
                            l_sSqlWhere.Append("SELECT VIR.IDREMISE,VIR.IDTRSVIR,VIR.IDBATCH FROM VIR WHERE VIR_TYPE = ")
                            l_sSqlWhere.Append(CType(l_arStruct.GetValue(1, l_lngNb_Item), String))
                            l_sSqlWhere.Append(" AND VIR.VPNAME = '")
                            l_sSqlWhere.Append(Replace(CType(l_arStruct.GetValue(2, l_lngNb_Item), String), "'", "''"))
                            l_sSqlWhere.Append("'")
                            ' A NULL field gives DBNull, whose ToString is empty, so every
                            ' IsNullOrEmpty test here skips a parameter the task does not set.
                            If Not (String.IsNullOrEmpty(l_oDBRs.Fields("IDBKLST").Value.ToString()) = True) Then
                                'Trame liste des banques emetrices sous forme 1,2,3
                                l_trnbkstlst = l_oDBRs.Fields("IDBKLST").Value.ToString()
                                'remplacement des virguges par des ', si liste d'un bq on ne remplace rien et ça marche aussi
                                l_trnbkstlst = l_trnbkstlst.Replace("'", "''").Replace(",", "','")
                                ' For IDBKLST "1,2,3" the replacement gives 1','2','3, so this
                                ' clause becomes AND VIR.BANKEMET in ('1','2','3'); a single bank
                                ' 7 gives in ('7').
                                l_sSqlWhere.Append(" AND VIR.BANKEMET in ('")
                                l_sSqlWhere.Append(l_trnbkstlst)
                                l_sSqlWhere.Append("')")
                            End If
                            If Not (String.IsNullOrEmpty(l_oDBRs.Fields("trnsrc").Value.ToString()) = True) Then
                                'Construction de la partie Where de la requete
                                l_sSqlWhere.Append(" AND VIR.SOURCE =")
                                ' CInt forces the source value to a number before it is spliced
                                ' into the SQL.
                                l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnsrc").Value).ToString())
                            End If
                            ' The age filter needs both a count (trncreanum) and a unit
                            ' (trncreasel): 0 is days, 1 months, 2 years. Any other unit adds no
                            ' age condition.
                            If Not (String.IsNullOrEmpty(l_oDBRs.Fields("trncreanum").Value.ToString()) = True) And Not (String.IsNullOrEmpty(l_oDBRs.Fields("trncreasel").Value.ToString()) = True) Then
                                If CInt(l_oDBRs.Fields("trncreasel").Value) = 0 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        ' Oracle date plus integer adds days, so with trncreanum
                                        ' 30 only transfers whose REC_DATE is at least 30 days old
                                        ' are kept.
                                        l_sSqlWhere.Append(" AND VIR.REC_DATE + ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(" <= SYSDATE")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(day, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= CURRENT_TIMESTAMP")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND DATEADD(day, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= GETDATE()")
                                    End If
                                ElseIf CInt(l_oDBRs.Fields("trncreasel").Value) = 1 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        ' add_months keeps the same day-of-month arithmetic as the
                                        ' month unit on the other dialects.
                                        l_sSqlWhere.Append(" AND add_months(VIR.REC_DATE, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(") <= SYSDATE")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(Month, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= CURRENT_TIMESTAMP")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND DATEADD(Month, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= GETDATE()")
                                    End If
                                ElseIf CInt(l_oDBRs.Fields("trncreasel").Value) = 2 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        l_sSqlWhere.Append(" AND add_months(VIR.REC_DATE, ")
                                        ' Oracle has no year addition here, so years are turned
                                        ' into months: trncreanum 2 gives add_months(VIR.REC_DATE,
                                        ' 24).
                                        l_sSqlWhere.Append((CType(l_oDBRs.Fields("trncreanum").Value, Integer) * 12).ToString())
                                        l_sSqlWhere.Append(") <= SYSDATE")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(Year, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= CURRENT_TIMESTAMP")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND DATEADD(Year, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trncreanum").Value).ToString())
                                        l_sSqlWhere.Append(", VIR.REC_DATE) <= GETDATE()")
                                    End If
                                End If
                            End If
                            ' The status filter needs count, unit and status together. trnstatus
                            ' is never NULL because of the CASE default of 8, so in practice it
                            ' depends on trnstatusgennum and trnstatusgensel.
                            If Not (String.IsNullOrEmpty(l_oDBRs.Fields("trnstatusgennum").Value.ToString()) = True) AndAlso Not (String.IsNullOrEmpty(l_oDBRs.Fields("trnstatusgensel").Value.ToString()) = True) AndAlso Not (String.IsNullOrEmpty(l_oDBRs.Fields("trnstatus").Value.ToString()) = True) Then
                                If CInt(l_oDBRs.Fields("trnstatusgensel").Value) = 0 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        ' Keeps a transfer only if it has a STATUS_VIR entry with
                                        ' the configured status whose date, plus the configured
                                        ' period, is already past. The unit mapping is the same as
                                        ' in the age filter.
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND STATUS_VIR.STATUS_DATE + ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(" <= SYSDATE )")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(day, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= CURRENT_TIMESTAMP )")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND DATEADD(day, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= GETDATE() )")
                                    End If
                                ElseIf CInt(l_oDBRs.Fields("trnstatusgensel").Value) = 1 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND add_months(STATUS_VIR.STATUS_DATE, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(") <= SYSDATE )")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(Month, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= CURRENT_TIMESTAMP )")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND DATEADD(Month, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= GETDATE() )")
                                    End If
                                ElseIf CInt(l_oDBRs.Fields("trnstatusgensel").Value) = 2 Then
                                    'Oracle
                                    If Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_Oracle_Database Then
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND add_months(STATUS_VIR.STATUS_DATE, ")
                                        ' Years become months for Oracle: trnstatusgennum 1 gives
                                        ' add_months(STATUS_VIR.STATUS_DATE, 12).
                                        l_sSqlWhere.Append((CType(l_oDBRs.Fields("trnstatusgennum").Value, Integer) * 12).ToString())
                                        l_sSqlWhere.Append(") <= SYSDATE )")
                                        'PostgreSQL
                                    ElseIf Dsn_FiType = Sage.fcs.client.common.contract.Odbc_SourceType.Sql_PostgreSQL_Database Then
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND TIMESTAMPADD(Year, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= CURRENT_TIMESTAMP )")
                                        'SqlServer
                                    Else
                                        l_sSqlWhere.Append(" AND VIR.IDTRSVIR IN (SELECT STATUS_VIR.IDTRSVIR FROM STATUS_VIR WHERE STATUS_VIR.STATUS = ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatus").Value).ToString())
                                        l_sSqlWhere.Append(" AND DATEADD(Year, ")
                                        l_sSqlWhere.Append(CInt(l_oDBRs.Fields("trnstatusgennum").Value).ToString())
                                        l_sSqlWhere.Append(", STATUS_VIR.STATUS_DATE) <= GETDATE() )")
                                    End If
                                End If
                            End If
                            'Pour ne pas supprimer ce qui est lancé à l'échéance :
                            l_sSqlWhere.Append(" AND VIR.IDTRSVIR NOT IN (SELECT IDTRSVIR FROM ECHEANCE WHERE VPNAME = '")
                            l_sSqlWhere.Append(Replace(CType(l_arStruct.GetValue(2, l_lngNb_Item), String), "'", "''"))
                            ' The IS NOT NULL filter matters: a NULL among the NOT IN values makes
                            ' the comparison unknown for every row, so no transfer would be
                            ' selected at all.
                            l_sSqlWhere.Append("' AND IDTRSVIR IS NOT NULL)")
                            'on ferme le RS
                            l_oDBRs.Close()
                            ' Closes the task-data recordset before the command is reused for the
                            ' category query.
                            l_oDBRs = Nothing
                            'Categories
                            l_sSql.Append("SELECT IDCAT FROM AP_CAT WHERE IDAP =")
                            l_sSql.Append(l_arStruct.GetValue(3, l_lngNb_Item).ToString())
                            l_oDBCmd.CommandText = l_sSql.ToString
                            l_sSql.Remove(0, l_sSql.Length)
                            l_oDBRs = l_oDBCmd.Execute()
                            l_sSqlBkList = ""
                            ' Joins category ids with commas: rows 4 and 9 give "4,9", and later
                            ' AND VIR.IDCAT in (4,9).
                            While Not (l_oDBRs.EOF)
                                If (String.IsNullOrEmpty(l_sSqlBkList) = True) Then
                                    l_sSqlBkList = l_oDBRs.Fields("IDCAT").Value.ToString()
                                Else
                                    l_sSqlBkList = l_sSqlBkList & "," & l_oDBRs.Fields("IDCAT").Value.ToString()
                                End If
                                l_oDBRs.MoveNext()
                            End While
                            ' With no categories no IDCAT condition is added, so transfers of any
                            ' category match the other filters.
                            If Not (String.IsNullOrEmpty(l_sSqlBkList) = True) Then
                                l_sSqlWhere.Append(" AND VIR.IDCAT in (")
                                l_sSqlWhere.Append(l_sSqlBkList)
                                l_sSqlWhere.Append(")")
                            End If
                            'Execution de la requete
                            l_oDBCmd.CommandText = l_sSqlWhere.ToString
                            ' The final query returns IDREMISE, IDTRSVIR and IDBATCH for each
                            ' transfer matching every filter built above.
                            l_oDBRs = l_oDBCmd.Execute()
                            ' Cleared only after running, so the next task builds its filter from
                            ' scratch.
                            l_sSqlWhere.Remove(0, l_sSqlWhere.Length)

                            'Si le RS n'est pas vide :
                            If Not l_oDBRs.EOF Then
                                'on met les données dans un tableau
                                l_arRes_1_1_VIR = l_oDBRs.GetRows
                                'on déconnecte le RS
                                l_oDBRs.Close()
                                l_oDBRs = Nothing

                                For l_arRes_1_1_VIR_Item = 0 To l_arRes_1_1_VIR.GetLength(1) - 1
                                    ' Each transfer is deleted in its own transaction; l_CurNum
                                    ' keeps the level so the catch block can pass it on.
                                    l_CurNum = l_odb.BeginTrans
                                    ' Arguments are positional. l_idRemise holds column 0
                                    ' (IDREMISE) and lands in p_strIdRemise, l_idTrsVir holds
                                    ' column 1 (IDTRSVIR) and lands in p_strIdTrsVir, and
                                    ' l_idBatch holds column 2 (IDBATCH) and lands in
                                    ' p_strIdBatch. Changing the SELECT column order or the
                                    ' call order breaks the mapping.
                                    l_idRemise = l_arRes_1_1_VIR.GetValue(0, l_arRes_1_1_VIR_Item).ToString()
                                    l_idTrsVir = l_arRes_1_1_VIR.GetValue(1, l_arRes_1_1_VIR_Item).ToString()
                                    l_idBatch = l_arRes_1_1_VIR.GetValue(2, l_arRes_1_1_VIR_Item).ToString()
                                    m_RunSqlDelVir(l_oDBCmd, l_idRemise, l_idBatch, l_idTrsVir)
                                    ' Committing per row means transfers handled before a later
                                    ' failure are already committed.
                                    l_odb.CommitTrans()
                                Next
                            Else
                                l_oDBRs.Close()
                                ' Closes the empty result when no transfer matches this task.
                                l_oDBRs = Nothing
                            End If
                        End If
                    Else
                        l_oDBRs.Close()
                        ' Closes the gate recordset for a task whose function result was not 1.
                        l_oDBRs = Nothing
                    End If
                Next
            End If
            ' Normal-path cleanup; on an exception the same objects are handed to FreeDbContext
            ' instead.
            l_oDBCmd = Nothing
            l_odb.Close()
            l_odb = Nothing
            l_sSql = Nothing
            l_sSqlWhere = Nothing
        Catch ex As Exception
            l_sSql = Nothing
            l_sSqlWhere = Nothing
            ' fermeture DBCnx
            FreeDbContext(l_oDBRs, l_oDBCmd, l_odb, l_CurNum)
            ' Only the first error reported while WriteStackTrace is False carries the stack
            ' trace, wrapped in <!-- -->. Setting the flag makes later reports carry the message
            ' alone.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[12007]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12007]" + ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The shape of the delete is chosen by which ids are empty (a NULL column arrives as "").
    ''' Batch beats remittance, and remittance beats single transfer. The ids are spliced into the
    ''' SQL as bare numbers, and the caller's connection and transaction apply.
    ''' </summary>
    Public Sub m_RunSqlDelVir(ByRef p_oCmd As ADODB.Command, ByVal p_strIdRemise As String, ByVal p_strIdBatch As String, ByVal p_strIdTrsVir As String)
        Dim l_strSql As New StringBuilder("", 512)
        Try
            ' With no batch and no transfer id nothing is deleted, whatever the remittance id.
            If (String.IsNullOrEmpty(p_strIdBatch) = True) Then
                'on supprime le virement seul
                If (String.IsNullOrEmpty(p_strIdTrsVir) = False) Then
                    If (String.IsNullOrEmpty(p_strIdRemise) = True) Then
                        ' Example: remise "", batch "", transfer "55" runs DELETE FROM VIR WHERE
                        ' IDTRSVIR = 55.
                        l_strSql.Append("DELETE FROM VIR WHERE IDTRSVIR = ")
                        l_strSql.Append(p_strIdTrsVir)
                        'on soumet la requete
                        p_oCmd.CommandText = l_strSql.ToString()
                        l_strSql.Remove(0, l_strSql.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    Else
                        ' With a remittance, the transfer id is ignored: remise "12" deletes every
                        ' VIR row of remittance 12, then the REMISE row 12.
                        l_strSql.Append("DELETE FROM VIR WHERE IDREMISE = ")
                        l_strSql.Append(p_strIdRemise)
                        'on soumet la requete
                        p_oCmd.CommandText = l_strSql.ToString()
                        l_strSql.Remove(0, l_strSql.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        ' Runs after the VIR delete, so the remittance row is removed only once
                        ' its transfers are gone.
                        l_strSql.Append("DELETE FROM REMISE WHERE IDREMISE = ")
                        l_strSql.Append(p_strIdRemise)
                        'on soumet la requete
                        p_oCmd.CommandText = l_strSql.ToString()
                        l_strSql.Remove(0, l_strSql.Length)
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                End If
            Else
                'on supprime un batch complet
                'suppression du batch
                l_strSql.Append("DELETE FROM PAYBATCH WHERE IDBATCH = ")
                ' In the batch case only the PAYBATCH row, and the remittance when present, are
                ' deleted here; no DELETE on VIR is issued.
                l_strSql.Append(p_strIdBatch)
                'on soumet la requete
                p_oCmd.CommandText = l_strSql.ToString()
                l_strSql.Remove(0, l_strSql.Length)
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                'supression de la remise
                If (String.IsNullOrEmpty(p_strIdRemise) = False) Then
                    ' Example: batch "3", remise "12" deletes PAYBATCH 3 and then REMISE 12.
                    l_strSql.Append("DELETE FROM REMISE WHERE IDREMISE = ")
                    l_strSql.Append(p_strIdRemise)
                    'on soumet la requete
                    p_oCmd.CommandText = l_strSql.ToString()
                    l_strSql.Remove(0, l_strSql.Length)
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                End If
            End If
        Catch ex As Exception
            ' Same reporting rule as m_deleteVir, with error code 12008.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[12008]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12008]" + ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Creates one operation batch and appends its id to p_strIdBatch. The INSERT does not return
    ''' the generated IDBATCH, so the row is found again by a random number and the creation
    ''' timestamp written with it. All statements run on p_oCmd's existing connection, with no
    ''' transaction of their own.
    ''' </summary>
    Private Sub m_CreateOpBatchId(ByRef p_oCmd As ADODB.Command, ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String, ByRef p_strIdBatch As StringBuilder, ByVal p_strApId As String)
        Dim l_dt As DateTime = Nothing
        Dim l_str_EntityName As String
        Dim l_lngIdBatch As Long
        Dim l_strRamdom As String = Nothing
        'Random
        Dim l_objRandom As New System.Random()
        Dim l_strSql As New StringBuilder("", 512)
        Try
            'date et heure du jour (Gestion locale)
            l_dt = System.DateTime.Now
            'Date et heure sous le standard SQL
            l_str_EntityName = l_dt.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            'Conversion par chaîne de caractere pour la concaténation et l'affectation du Custom Paramètre
            'Nombre random
            l_strRamdom = l_objRandom.Next(l_objRandom.GetHashCode() And Integer.MaxValue).ToString

            'CREATION DU BATCH______________________________________________________________________________________________

            'Requete 
            'Generation du BATCH :
            l_strSql.Append("INSERT INTO PAYBATCH (FILENAME,APP_ORI,APP_DESC,STATUS,RANDOM,REC_DATE,DATE_TIME_CREAT,VUNAME,IMPLEVEL,IMPSOURCE,IMPTYPE,IDFILE) VALUES (")
            ' FILENAME gets the fixed marker '$GENIDBATCH$', APP_ORI 'XBE', STATUS 0. REC_DATE
            ' uses the ODBC scalar {fn now()}, so the database clock is used there.
            l_strSql.Append("'$GENIDBATCH$','XBE','',0,")
            ' Random.Next(maxValue) returns 0 up to maxValue minus 1. The hash code is masked with
            ' Integer.MaxValue to keep the bound non-negative; if the masked value is 0 the result
            ' is 0.
            l_strSql.Append(l_strRamdom)
            l_strSql.Append(",{fn now()},")
            ' l_str_EntityName holds the local time as an ODBC timestamp escape {ts 'yyyy-MM-dd
            ' HH:mm:ss'}. The backslashes keep t, s and the quotes literal instead of treating
            ' them as format codes. The same text is reused below so the lookup matches exactly.
            l_strSql.Append(l_str_EntityName.ToString())
            l_strSql.Append(",'")
            l_strSql.Append(Replace(p_strCpVuname, "'", "''"))
            l_strSql.Append("',0,1,'op',null)")
            'on soumet la requete
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' The random value and the creation timestamp together act as the key that finds the
            ' row just inserted.
            l_strSql.Append("select IDBATCH from PAYBATCH where RANDOM = ")
            l_strSql.Append(l_strRamdom)
            l_strSql.Append(" AND DATE_TIME_CREAT = ")
            l_strSql.Append(l_str_EntityName.ToString())

            'on soumet la requete
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            ' Reads the first column of the first returned row and converts it to Long; this is
            ' the new IDBATCH.
            l_lngIdBatch = CType(p_oCmd.Execute().Fields.Item(0).Value, Long)
            ' The Integer length is taken as a Boolean, so any non-zero length adds a separator:
            ' an existing "17" plus new id 18 becomes "17,18".
            If p_strIdBatch.Length Then
                p_strIdBatch.Append(",")
            End If
            p_strIdBatch.Append(l_lngIdBatch)

            'requete pour le STATUS_PAYBATCH:
            l_strSql.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
            ' Records the batch's initial status 0 at the same timestamp, with '$SYSTEM$' as both
            ' user names.
            l_strSql.Append(l_lngIdBatch.ToString())
            l_strSql.Append(",0,")
            l_strSql.Append(l_str_EntityName.ToString())
            l_strSql.Append(",'$SYSTEM$','$SYSTEM$')")

            'on soumet la requete
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' Links the procedure p_strApId to the new batch with STATUS, ISNOTIFSENT and ISLOCKBY
            ' all 0; p_strApId is inserted as a bare number.
            l_strSql.Append("INSERT INTO AP_EXEC (IDAP,IDBATCH,STATUS,ISNOTIFSENT,ISLOCKBY) VALUES (")
            l_strSql.Append(p_strApId)
            l_strSql.Append(",")
            l_strSql.Append(l_lngIdBatch)
            l_strSql.Append(",0,0,0)")
            'on soumet la requete
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_objRandom = Nothing
            l_dt = Nothing
            l_strRamdom = Nothing
            l_strSql = Nothing
        Catch ex As Exception
            l_objRandom = Nothing
            l_dt = Nothing
            l_strRamdom = Nothing
            l_strSql = Nothing
            ' Same reporting rule as the other methods, with error code 12013.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[12013]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[12013]" + ex.Message)
            End If
        End Try
    End Sub
End Class

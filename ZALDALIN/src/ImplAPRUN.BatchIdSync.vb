' Maintains payment batches, closes expired mandates and rebuilds the sync triggers, all through
' ADO commands on the Dsn_Fi connection. Each public method opens its own client-cursor
' connection, does its work in a transaction and commits. The sync method keeps only its first
' step in that transaction. On any exception, each public method hands its recordset, command,
' connection and transaction level to FreeDbContext, then raises a COM error whose bracketed code
' names the method. SQL text is built in a StringBuilder that is emptied right after each
' assignment to CommandText, so each statement starts from a blank buffer. The private batch
' creator runs on a command the caller supplies, so it works inside whatever connection and
' transaction that command carries.
Imports DTSCommonPay.DTSTools


Partial Public Class ImplAPRUN
    Inherits BASE


    ''' <summary>
    ''' Creates one PAYBATCH row, reads back its IDBATCH, records status 0 for it in STATUS_PAYBATCH
    ''' and stamps that id on the VIR_TMP rows of category p_strIdCat that have none yet. All four
    ''' statements run on p_oCmd, so they commit or roll back with the caller's transaction.
    ''' </summary>
    Private Sub m_CreateBatchId(ByRef p_oCmd As ADODB.Command, ByVal p_strEntityName As String, ByVal p_strVuname As String, ByVal p_strVirType As String, ByVal p_strIdCat As String)

        Dim dtNow As Date = Nothing
        Dim strDtNow As String
        Dim strRandom As String = Nothing
        Dim strIdBatch As String = Nothing
        Dim oRandom As New Random
        Dim oSQL As New System.Text.StringBuilder("", 512)

        Try
            dtNow = Date.Now
            ' The escaped format yields an ODBC timestamp literal of the shape {ts 'yyyy-MM-dd
            ' HH:mm:ss'}. InvariantInfo keeps digits and separators independent of the machine
            ' culture. The same string is written into DATE_TIME_CREAT and reused in the lookup
            ' below, so the two match exactly to the second.
            strDtNow = dtNow.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            ' Masking with Integer.MaxValue clears the sign bit, so Next never receives a negative
            ' bound, which it rejects. Next returns a value from 0 up to the bound minus one; a
            ' bound of 0 gives 0.
            Dim intRandom As Integer = oRandom.Next(oRandom.GetHashCode() And Integer.MaxValue)
            strRandom = intRandom.ToString
            oSQL.Append("INSERT INTO PAYBATCH (FILENAME,APP_ORI,APP_DESC,STATUS,RANDOM,REC_DATE,DATE_TIME_CREAT,VUNAME,IMPLEVEL,IMPSOURCE,IMPTYPE,IDFILE) VALUES ('$GENIDBATCHFORSYNC$','XBE','INTEGRATED SYSTEM',0,")
            oSQL.Append(strRandom)
            ' REC_DATE takes the server clock through the ODBC now() function, while
            ' DATE_TIME_CREAT takes the client timestamp built above.
            oSQL.Append(",{fn now()},")
            oSQL.Append(strDtNow.ToString)
            oSQL.Append(",'")
            ' Single quotes are doubled so the user name stays inside its SQL string literal; VIR
            ' type gets the same treatment below.
            oSQL.Append(Replace(p_strVuname, "'", "''"))
            oSQL.Append("',0,1,'")
            oSQL.Append(Replace(p_strVirType, "'", "''"))
            oSQL.Append("',null)")
            p_oCmd.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'récupération de l'ID d'insertion
            oSQL.Append("select IDBATCH from PAYBATCH where RANDOM = ")
            ' RANDOM together with DATE_TIME_CREAT serves as the key to find the row just
            ' inserted, since the insert returns no id.
            oSQL.Append(strRandom)
            oSQL.Append(" AND DATE_TIME_CREAT = ")
            oSQL.Append(strDtNow.ToString)
            p_oCmd.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            ' Reads the first column of the first row. If the lookup returns no row, reading
            ' Fields at EOF raises an ADO error, and the Catch turns it into [12013].
            strIdBatch = p_oCmd.Execute.Fields.Item(0).Value.ToString
            'MAJ de la table STATUS_PAYBATCH ... 0 = création du paiement
            oSQL.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
            ' The id read back is appended unquoted, as it came from the numeric IDBATCH column.
            oSQL.Append(strIdBatch)
            oSQL.Append(",0,")
            oSQL.Append(strDtNow.ToString)
            oSQL.Append(",'$SYSTEM$','$SYSTEM$')")
            p_oCmd.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'MAJ de VIR_TMP
            oSQL.Append("UPDATE VIR_TMP SET IDBATCH = ")
            oSQL.Append(strIdBatch)
            oSQL.Append(" WHERE IDBATCH IS NULL AND IDCAT = ")
            ' p_strIdCat is appended without quotes, so it must be a numeric literal for the
            ' statement to parse.
            oSQL.Append(p_strIdCat)
            p_oCmd.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            ' The IDBATCH IS NULL filter limits the update to rows not yet attached to a batch, so
            ' a second call for the same category leaves earlier rows alone.
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            oRandom = Nothing
            dtNow = Nothing
            strRandom = Nothing
            oSQL = Nothing

        Catch ex As Exception

            oRandom = Nothing
            dtNow = Nothing
            strRandom = Nothing
            oSQL = Nothing
            strIdBatch = Nothing
            ' WriteStackTrace is shared state. Only the first error raised after it is cleared
            ' carries the stack trace, inside an HTML comment; later errors carry only the
            ' message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12013]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12013]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only acts when p_strCpEntityName is an ENTITE with IS_CP = 1. For each qualifying AP that
    ''' has no live operation history, it calls m_CreateOpBatchId. Whatever those calls leave in
    ''' oSQLIn is returned in p_strIdBatch after commit. For a non-CP or unknown entity it commits
    ''' nothing and returns an empty string.
    ''' </summary>
    Public Sub ImplGenIdBatch(ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String, ByRef p_strIdBatch As String)

        Dim oConnection As New ADODB.Connection
        Dim oCommand As New ADODB.Command
        Dim lngTrans As Integer = 0
        Dim oSQL As New System.Text.StringBuilder("", 512)
        Dim oSQLIn As New System.Text.StringBuilder("", 512)
        Dim rsTemp As ADODB.Recordset = Nothing

        Try

            InitCommand(oCommand, True)
            oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)
            InitConnection(oConnection)
            ' The transaction level is kept so the Catch can pass it to FreeDbContext.
            lngTrans = oConnection.BeginTrans

            oCommand.ActiveConnection = oConnection
            oSQL.Append("SELECT IS_CP FROM ENTITE WHERE VPNAME = '")
            oSQL.Append(Replace(p_strCpEntityName, "'", "''"))
            oSQL.Append("'")
            oCommand.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            rsTemp = oCommand.Execute
            ' An unknown entity gives EOF and skips the whole block. A NULL IS_CP makes CInt
            ' throw, which ends up as [12012].
            If Not rsTemp.EOF AndAlso CInt(rsTemp.Fields.Item("IS_CP").Value) = 1 Then
                rsTemp.Close()
                rsTemp = Nothing
                ' Définition de la requête SQL qui va servir a créer les opérations de paiement CP
                oSQL.Append("SELECT AP_CAT.IDAP FROM ORDERPAYDATA,AP_CAT WHERE ORDERPAYDATA.IDCAT = AP_CAT.IDCAT AND AP_CAT.IDAP IN (SELECT IDAP FROM AP WHERE AP.APLEVEL = 0 AND AP.STATUS = 1 AND AP.APTYPE = 0 AND AP.VPNAME = '")
                oSQL.Append(Replace(p_strCpEntityName, "'", "''"))
                oSQL.Append("' AND AP.CP=0) AND ORDERPAYDATA.STATUS = 14 AND ORDERPAYDATA.VPNAME in (SELECT VPNAME FROM ENTITE WHERE NAME_CP = '")
                oSQL.Append(Replace(p_strCpEntityName, "'", "''"))
                ' Selects the APs of this entity with APLEVEL 0, STATUS 1, APTYPE 0 and CP 0 that
                ' are linked through AP_CAT to ORDERPAYDATA rows with status 14 of entities whose
                ' NAME_CP is this entity and which are not CP themselves. GROUP BY returns each
                ' IDAP once, however many orders point to it.
                oSQL.Append("' AND IS_CP = 0) GROUP BY AP_CAT.IDAP ")
                oCommand.CommandText = oSQL.ToString
                oSQL.Remove(0, oSQL.Length)
                rsTemp = oCommand.Execute
                If Not rsTemp.EOF Then
                    ' GetRows returns a two-dimensional array indexed as (field, row), so
                    ' dimension 1 is the row count and GetValue(0, i) is the IDAP of row i.
                    Dim arrIDAP As Array = rsTemp.GetRows()
                    rsTemp.Close()
                    rsTemp = Nothing
                    For i As Integer = 0 To arrIDAP.GetLength(1) - 1
                        'on regarde si aucune opérations n'est déjà créée pour cette AP
                        oSQL.Append("SELECT count(*) AS CNT FROM AP_EXEC_HST,AP_EXEC WHERE AP_EXEC.IDAP = AP_EXEC_HST.IDAP AND AP_EXEC_HST.TASKTYPE=10 AND AP_EXEC.STATUS <> 7 AND AP_EXEC_HST.STATUS <> 2 AND AP_EXEC_HST.IDAP = ")
                        oSQL.Append(arrIDAP.GetValue(0, i).ToString)
                        oCommand.CommandText = oSQL.ToString
                        oSQL.Remove(0, oSQL.Length)
                        rsTemp = oCommand.Execute
                        ' The AP is skipped when it already has a task-type 10 history row with
                        ' status other than 2 whose AP_EXEC status is not 7. This keeps repeated
                        ' calls from creating operations twice.
                        If CLng(rsTemp.Fields.Item("CNT").Value) = 0 Then
                            rsTemp.Close()
                            rsTemp = Nothing
                            m_CreateOpBatchId(oCommand, p_strCpEntityName, p_strCpVuname, oSQLIn, arrIDAP.GetValue(0, i).ToString)
                        Else
                            rsTemp.Close()
                            rsTemp = Nothing
                        End If
                    Next
                End If
            End If

            ' rsTemp is still open here when the entity check failed or the AP query was empty, so
            ' it is closed before commit.
            If rsTemp IsNot Nothing Then rsTemp.Close()
            rsTemp = Nothing
            oSQL = Nothing
            oConnection.CommitTrans()
            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing
            ' The output is set only after a successful commit; on failure p_strIdBatch keeps the
            ' value the caller passed in.
            p_strIdBatch = oSQLIn.ToString
            oSQLIn = Nothing

        Catch ex As Exception
            oSQL = Nothing
            oSQLIn = Nothing
            FreeDbContext(rsTemp, oCommand, oConnection, lngTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12012]" & ex.Message)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Works in two steps. When p_iDaysBefore is zero or more, it collects mandates that reach
    ''' their closing date within that many days into p_oNotif, keyed by entity. It then closes
    ''' every mandate whose closing date has already passed. A negative p_iDaysBefore only skips the
    ''' notification step.
    ''' </summary>
    Public Sub ImplRunCloseMandat(ByVal p_iNumMonth As Int32, ByVal p_iDaysBefore As Int32, ByRef p_oNotif As REQUESTDATA)

        Dim oConnection As New ADODB.Connection
        Dim oCommand As New ADODB.Command
        Dim lngTrans As Integer = 0
        Dim oSQL As New System.Text.StringBuilder("", 512)
        Dim rsTemp As ADODB.Recordset = Nothing

        Dim arrIDMandat As Array
        Dim i As Int32
        Dim strVpName As String = Nothing

        Try

            InitCommand(oCommand, True)
            oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)
            InitConnection(oConnection)
            lngTrans = oConnection.BeginTrans

            oCommand.ActiveConnection = oConnection

            ' Définition de la requête SQL qui va servir a récupérer les mandats clos
            ' Correction problème de remontée des mandats périmés
            If p_iDaysBefore >= 0 Then

                oSQL.Append("SELECT MANDAT.REFERENCE,MANDAT.VPNAME FROM MANDAT, VIR WHERE VIR_TYPE = 6 AND VIR.STATUS >= 8 AND VIR.STATUS <> 13 AND VIR.STATUS <> 1008 AND MANDAT.STATUS <> 5 AND MANDAT.IDMANDAT = VIR.IDMANDAT GROUP BY MANDAT.REFERENCE,MANDAT.VPNAME")
                ' Dsn_FiType picks the date dialect. Value 2 uses add_months and SYSDATE, value 3
                ' uses TIMESTAMPADD and CURRENT_TIMESTAMP, and any other value uses DATEADD and
                ' GETDATE. Adding the integer p_iDaysBefore to the current date shifts it by that
                ' many days, so with 3 months and 10 days a last operation 3 months minus 5 days
                ' ago is reported.
                If Dsn_FiType = 2 Then
                    oSQL.Append(" HAVING MAX(add_months(VIR.OP_DATE, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(")) <= SYSDATE + ")
                    oSQL.Append(p_iDaysBefore)
                ElseIf Dsn_FiType = 3 Then
                    oSQL.Append(" HAVING MAX(TIMESTAMPADD(Month, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(", VIR.OP_DATE)) <= CURRENT_TIMESTAMP + ")
                    oSQL.Append(p_iDaysBefore)
                Else
                    oSQL.Append(" HAVING MAX(DATEADD(Month, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(", VIR.OP_DATE)) <= GETDATE() + ")
                    oSQL.Append(p_iDaysBefore)
                End If
                ' The two branches cover disjoint sets: mandates with qualifying VIR rows, and
                ' mandates with none (the NOT IN subquery). UNION also removes duplicate reference
                ' and entity pairs.
                oSQL.Append(" UNION ")
                oSQL.Append("SELECT MANDAT.REFERENCE,MANDAT.VPNAME FROM MANDAT WHERE MANDAT.STATUS <> 5 AND MANDAT.IDMANDAT NOT IN ")
                oSQL.Append("(SELECT DISTINCT IDMANDAT FROM VIR WHERE IDMANDAT IS NOT NULL AND VIR_TYPE = 6 AND STATUS >= 8 AND STATUS <> 13 AND STATUS <> 1008)")
                If Dsn_FiType = 2 Then
                    oSQL.Append(" AND add_months(CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(") <= SYSDATE + ")
                    oSQL.Append(p_iDaysBefore)
                ElseIf Dsn_FiType = 3 Then
                    oSQL.Append(" AND TIMESTAMPADD(Month, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(", CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END) <= CURRENT_TIMESTAMP + ")
                    oSQL.Append(p_iDaysBefore)
                Else
                    oSQL.Append(" AND DATEADD(Month, ")
                    oSQL.Append(p_iNumMonth)
                    oSQL.Append(", CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END) <= GETDATE() + ")
                    oSQL.Append(p_iDaysBefore)
                End If
                oCommand.CommandText = oSQL.ToString
                oSQL.Remove(0, oSQL.Length)
                rsTemp = oCommand.Execute

                While Not rsTemp.EOF
                    ' VPNAME is trimmed so padded values from fixed-width columns collect under
                    ' the same key.
                    strVpName = rsTemp.Fields.Item("VPNAME").Value.ToString.Trim
                    If p_oNotif.ContainsKey(strVpName) Then
                        ' References accumulate as one string per entity, each followed by a
                        ' newline; two references R1 and R2 give "R1" NewLine "R2" NewLine.
                        p_oNotif.Item(strVpName) = p_oNotif.Item(strVpName).ToString & rsTemp.Fields.Item("REFERENCE").Value.ToString & System.Environment.NewLine
                    Else
                        p_oNotif.Add(strVpName, rsTemp.Fields.Item("REFERENCE").Value.ToString & System.Environment.NewLine)
                    End If
                    rsTemp.MoveNext()
                End While
                rsTemp.Close()
                rsTemp = Nothing
            End If

            ' Uses the same criteria as the notification query without the day offset, so only
            ' mandates already past their closing date are selected for closing.
            oSQL.Append("SELECT MANDAT.IDMANDAT, MANDAT.IDMANDATORI FROM MANDAT, VIR WHERE VIR_TYPE = 6 AND VIR.STATUS >= 8 AND VIR.STATUS <> 13 AND VIR.STATUS <> 1008 AND MANDAT.STATUS <> 5 AND MANDAT.IDMANDAT = VIR.IDMANDAT GROUP BY MANDAT.IDMANDAT, MANDAT.IDMANDATORI")
            If Dsn_FiType = 2 Then
                oSQL.Append(" HAVING MAX(add_months(VIR.OP_DATE, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(")) <= SYSDATE ")
            ElseIf Dsn_FiType = 3 Then
                oSQL.Append(" HAVING MAX(TIMESTAMPADD(Month, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(", VIR.OP_DATE)) <= CURRENT_TIMESTAMP ")
            Else
                oSQL.Append(" HAVING MAX(DATEADD(Month, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(", VIR.OP_DATE)) <= GETDATE() ")
            End If
            oSQL.Append(" UNION ")
            oSQL.Append("SELECT MANDAT.IDMANDAT, MANDAT.IDMANDATORI FROM MANDAT WHERE MANDAT.STATUS <> 5 AND MANDAT.IDMANDAT NOT IN ")
            oSQL.Append("(SELECT DISTINCT IDMANDAT FROM VIR WHERE IDMANDAT IS NOT NULL AND VIR_TYPE = 6 AND STATUS >= 8 AND STATUS <> 13 AND STATUS <> 1008)")
            If Dsn_FiType = 2 Then
                oSQL.Append(" AND add_months(CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(") <= SYSDATE ")
            ElseIf Dsn_FiType = 3 Then
                oSQL.Append(" AND TIMESTAMPADD(Month, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(", CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END) <= CURRENT_TIMESTAMP ")
            Else
                oSQL.Append(" AND DATEADD(Month, ")
                oSQL.Append(p_iNumMonth)
                oSQL.Append(", CASE WHEN MANDAT.DATE_MIGR IS NULL AND MANDAT.DATE_SIGN IS NULL THEN MANDAT.DATE_TIME_CREA WHEN MANDAT.DATE_MIGR IS NOT NULL AND MANDAT.DATE_SIGN IS NOT NULL THEN CASE WHEN MANDAT.DATE_MIGR >= MANDAT.DATE_SIGN THEN MANDAT.DATE_MIGR ELSE MANDAT.DATE_SIGN END WHEN MANDAT.DATE_MIGR IS NULL THEN MANDAT.DATE_SIGN ELSE MANDAT.DATE_MIGR END) <= GETDATE() ")
            End If
            oCommand.CommandText = oSQL.ToString
            oSQL.Remove(0, oSQL.Length)
            rsTemp = oCommand.Execute

            If Not rsTemp.EOF Then
                arrIDMandat = rsTemp.GetRows()
                rsTemp.Close()
                rsTemp = Nothing

                ' Boucle de correction des id last action
                For i = 0 To arrIDMandat.GetLength(1) - 1

                    oSQL.Append("UPDATE ")
                    ' When IDMANDATORI is null, the MANDAT row itself is closed by its IDMANDAT;
                    ' otherwise the MDTMASTER row is updated, keyed by IDMANDATORI.
                    oSQL.Append(If(arrIDMandat.GetValue(1, i) Is DBNull.Value, " MANDAT ", " MDTMASTER "))
                    ' Status 5 is the value both selects exclude, so a mandate closed through the
                    ' MANDAT branch is not selected on a later run.
                    oSQL.Append(" SET ID_LAST_ACTION = 7, STATUS = 5")
                    'Set de la zone motif last modif
                    oSQL.Append(", MOTIF_LAST_MODIF = N'$5$'")
                    oSQL.Append(", VUNAME_LAST_ACTION = '$SYSTEM$'")
                    oSQL.Append(", FULLVUNAME_LAST_ACTION = N'$SYSTEM$'")
                    oSQL.Append(" WHERE IDMANDAT = ")
                    oSQL.Append(If(arrIDMandat.GetValue(1, i) Is DBNull.Value, arrIDMandat.GetValue(0, i).ToString, arrIDMandat.GetValue(1, i).ToString))
                    oCommand.CommandText = oSQL.ToString
                    oSQL.Remove(0, oSQL.Length)
                    oCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                Next i

            End If

            ' The notifications and all the updates commit together; if any update fails,
            ' FreeDbContext receives the open transaction level.
            oConnection.CommitTrans()
            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing

            ' The Finally block still runs after Exit Sub, in both this path and the Catch path.
            Exit Sub

        Catch ex As Exception
            FreeDbContext(rsTemp, oCommand, oConnection, lngTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12015]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12015]" & ex.Message)
            End If
            Exit Sub
        Finally
            oSQL = Nothing
            strVpName = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the unified tables in step with the system tables of the product: the UP_ key columns (as for
    ''' the migration), then the triggers UP_&lt;alias&gt;_INSERT, _UPDATE and _DELETE of every system
    ''' table of the product (those RunCleanSync drops), written from the mapping of the catalogue into a
    ''' script of p_strFilePath and run batch by batch ("GO" lines). The script is kept in Debug mode.
    ''' </summary>
    Public Sub ImplRunSyncData(ByVal p_strProductName As String,
                               ByVal p_strSysSchema As String,
                               ByVal p_strUniSchema As String,
                               ByVal p_strHolding As String,
                               ByVal p_strFilePath As String)

        Dim oConnection As New ADODB.Connection
        Dim oCommand As New ADODB.Command
        Dim lngTrans As Integer = 0
        Dim oSQL As New System.Text.StringBuilder("", 512)
        Dim rsTemp As ADODB.Recordset = Nothing
        Dim oWriter As DTSSYNCDATA.ProcWriter
        Dim rtWriter As System.IO.StreamWriter = Nothing
        Dim strRunFileName As String = ""
        Dim strLine As String
        Dim arrTables As Array

        Try
            InitCommand(oCommand, True)
            oConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConnection.Open(Dsn_Fi)
            InitConnection(oConnection)
            oCommand.ActiveConnection = oConnection

            lngTrans = oConnection.BeginTrans
            ' The model update gets its own transaction, committed before the trigger script is
            ' written. lngTrans is reset to 0 so a later failure does not hand FreeDbContext an
            ' already committed level.
            m_UpdateUnipayModel(oCommand, p_strSysSchema, p_strUniSchema)
            oConnection.CommitTrans()
            lngTrans = 0

            ' Dsn_FiType 2 selects Oracle, every other value SQL Server (as RunMigrData)
            If Dsn_FiType = 2 Then
                oWriter = New DTSSYNCDATA.Oracle
            Else
                oWriter = New DTSSYNCDATA.SqlServer
            End If
            strRunFileName = Get_TempFileName(p_strFilePath, "syncdata", "sql")
            rtWriter = New System.IO.StreamWriter(strRunFileName, False)
            If Dsn_FiType <> 2 Then
                ' USE takes the database part of p_strSysSchema before the first dot, so
                ' "SYSDB.dbo" gives USE SYSDB. A schema without a dot makes Substring receive -1
                ' and throw, which surfaces as [12016].
                rtWriter.WriteLine("USE " + p_strSysSchema.Substring(0, p_strSysSchema.IndexOf(".")))
                rtWriter.WriteLine("GO")
            End If

            oCommand.CommandText = "SELECT IDSTAB,NAME,ALIAS FROM UP_TCO_SYS_TAB WHERE IDNAT IN (SELECT IDNAT FROM UP_TCO_NAT WHERE IDPARAM IN (SELECT IDPARAM FROM UP_TCO_PARAM WHERE NAME = ?)) ORDER BY IDSTAB"
            ' Parameters bind to the ? markers by position. The parameter is deleted right after
            ' Execute so the command is empty again for the next statement.
            oCommand.Parameters.Append(oCommand.CreateParameter("NAME", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strProductName))
            rsTemp = oCommand.Execute
            oCommand.Parameters.Delete("NAME")
            If Not rsTemp.EOF Then
                arrTables = rsTemp.GetRows
                rsTemp.Close()
                rsTemp = Nothing
                For i As Integer = 0 To arrTables.GetLength(1) - 1
                    ' The mapped elements of the system table, then the other elements of the same unified tables
                    oCommand.CommandText = "SELECT UP_TCO_UNI_TAB.NAME,UP_TCO_SYS_ELM.NAME,UP_TCO_UNI_ELM.NAME AS ELM,UP_TCO_UNI_ELM.USETOPK,UP_TCO_UNI_ELM.CANINSERT,UP_TCO_UNI_ELM.FORMULE FROM UP_TCO_SYS_ELM,UP_TCO_MAP,UP_TCO_UNI_ELM,UP_TCO_UNI_TAB " &
                        "WHERE UP_TCO_SYS_ELM.IDSTAB = ? AND UP_TCO_MAP.IDSELM = UP_TCO_SYS_ELM.IDSELM AND UP_TCO_UNI_ELM.IDUELM = UP_TCO_MAP.IDUELM AND UP_TCO_UNI_TAB.IDUTAB = UP_TCO_UNI_ELM.IDUTAB " &
                        "UNION SELECT UP_TCO_UNI_TAB.NAME,NULL,UP_TCO_UNI_ELM.NAME,UP_TCO_UNI_ELM.USETOPK,UP_TCO_UNI_ELM.CANINSERT,UP_TCO_UNI_ELM.FORMULE FROM UP_TCO_UNI_ELM,UP_TCO_UNI_TAB WHERE UP_TCO_UNI_TAB.IDUTAB = UP_TCO_UNI_ELM.IDUTAB " &
                        "AND UP_TCO_UNI_TAB.IDUTAB IN (SELECT E.IDUTAB FROM UP_TCO_SYS_ELM S,UP_TCO_MAP M,UP_TCO_UNI_ELM E WHERE S.IDSTAB = ? AND M.IDSELM = S.IDSELM AND E.IDUELM = M.IDUELM) " &
                        "AND UP_TCO_UNI_ELM.IDUELM NOT IN (SELECT M.IDUELM FROM UP_TCO_SYS_ELM S,UP_TCO_MAP M WHERE S.IDSTAB = ? AND M.IDSELM = S.IDSELM) ORDER BY 1,3"
                    ' The query has three markers that all take the same table id, so the id is
                    ' bound three times. The names only need to be distinct for the deletes below.
                    For Each strLine In New String() {"IDSTAB1", "IDSTAB2", "IDSTAB3"}
                        oCommand.Parameters.Append(oCommand.CreateParameter(strLine, ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, arrTables.GetValue(0, i)))
                    Next
                    rsTemp = oCommand.Execute
                    For Each strLine In New String() {"IDSTAB1", "IDSTAB2", "IDSTAB3"}
                        oCommand.Parameters.Delete(strLine)
                    Next
                    If Not rsTemp.EOF Then
                        ' Columns 1 and 2 of arrTables are the system table's NAME and ALIAS. A
                        ' table with no mapped element writes no triggers, but its recordset is
                        ' still closed.
                        oWriter.SyncTriggers(arrTables.GetValue(1, i).ToString, arrTables.GetValue(2, i).ToString, rsTemp.GetRows, rtWriter, p_strSysSchema, p_strUniSchema, p_strHolding)
                    End If
                    rsTemp.Close()
                    rsTemp = Nothing
                Next
            End If
            ' The writer must be closed before the file is read back, so that all buffered text is
            ' on disk.
            rtWriter.Close()
            rtWriter = Nothing

            ' One batch per "GO" line, as RunMigrData runs its script
            For Each strLine In System.IO.File.ReadAllLines(strRunFileName)
                ' Lines accumulate until a line reading GO in any case, with trailing blanks
                ' ignored. The accumulated text then runs as one batch and the buffer is cleared,
                ' so a batch runs only when a GO line follows it.
                If String.Compare(strLine.TrimEnd(), "GO", True) = 0 Then
                    oCommand.CommandText = oSQL.ToString
                    oSQL.Remove(0, oSQL.Length)
                    ' These batches run outside any transaction, so triggers created before a
                    ' failing batch stay in place.
                    oCommand.Execute(, , ADODB.CommandTypeEnum.adCmdText)
                Else
                    oSQL.Append(strLine.TrimEnd())
                    oSQL.Append(Environment.NewLine)
                End If
            Next
            If Debug = False Then System.IO.File.Delete(strRunFileName)

            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing

        Catch ex As Exception
            ' rtWriter is Nothing once it has been closed, so only a writer still open when the
            ' error struck is disposed, which frees the script file.
            If rtWriter IsNot Nothing Then rtWriter.Dispose()
            FreeDbContext(rsTemp, oCommand, oConnection, lngTrans)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12016]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12016]" & ex.Message)
            End If
        Finally
            oSQL = Nothing
        End Try

    End Sub

End Class

' Scans pending AP executions and, for each one whose preconditions pass in the database, queues
' an asynchronous JOBASYNC request that runs its task; it also dispatches purge levels.
' ImplRunApSeries opens its own connection and reads every candidate row into an array under one
' short transaction. It then handles each row in its own transaction, asking the database routine
' RunApLevelI, and for status 0 or 8 also RunApLevelII, whether the row may proceed.
' m_RunActionCplmnt can veto a row by running CONSTITUTE.RunPreActionCplmnt, and m_StartTask
' writes the queue entry unless a matching active one already exists. Both helpers reuse the
' caller's single ADODB.Command, so its CommandText, CommandType and Parameters must be back in
' plain text-query state between steps.
Imports DTSCOMMONPAY

Partial Public Class ImplAPRUN
    Inherits BASE

#Region " Public functions "

    ''' <summary>
    ''' Starts as True and becomes False only after the row loop finishes and the connection closes.
    ''' Per-row failures do not stop the loop; each is prepended to p_strWarning as
    ''' "[Batch:&lt;IDBATCH&gt;] &lt;message&gt;" joined with "$;$", so the newest failure comes
    ''' first. A failure outside the row loop frees the ADO objects through FreeDbContext and raises
    ''' code 12003.
    ''' </summary>
    Public Function ImplRunApSeries(ByVal p_strDomaineUrl As String, ByRef p_strWarning As String) As Boolean

        ' One builder is reused for every statement, and each step clears it with Remove after
        ' reading ToString; a missed clear would prepend stale SQL to the next statement.
        Dim l_strSQL As New Text.StringBuilder("", 512)


        Dim l_lconFi As New ADODB.Connection
        Dim l_lrsRecordSet As ADODB.Recordset = Nothing
        Dim l_lcmdCommand As New ADODB.Command

        ' Variables locales contenant les informations sur le AP en cours
        Dim l_aRows As Array
        ' i walks the rows, l_iFin is the last row index, and l_iRes holds the RunApLevelI answer,
        ' where only 0 lets the row go on.
        Dim i, l_iRes, l_iFin As Integer

        ' Keeps the level returned by the latest BeginTrans so the outer handler can pass it to
        ' FreeDbContext together with the connection.
        Dim l_lTransLevel As Integer = 0

        ImplRunApSeries = True

        Try

            '-- 1 - Initialisation des objets ADO --P--------------------------------- '
            ' Instanciation d'un objet Commande                                          '
            ' + Instanciation d'une collection de paramètres                             '
            ' + Connexion ODBC                                                           '
            '----------------------------------------------------------------------------'
            InitCommand(l_lcmdCommand, True)

            '-- Temps de traitement plus long pour run de masse --------------------- '
            If l_lcmdCommand.CommandTimeout <= 300 Then
                ' Raises the timeout to at least 300 seconds for mass runs; a larger configured
                ' value is kept, while a smaller or equal one becomes 300.
                l_lcmdCommand.CommandTimeout = 300
            End If

            l_lconFi.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only when Dsn_FiType is 1 do the transactions opened below run at read-uncommitted
            ' isolation; other types keep the provider default.
            If Dsn_FiType = 1 Then
                l_lconFi.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_lconFi.Open(Dsn_Fi)
            InitConnection(l_lconFi)
            ' This first transaction covers only the selection query and is committed once its
            ' rows have been copied out.
            l_lTransLevel = l_lconFi.BeginTrans()

            l_lcmdCommand.ActiveConnection = l_lconFi

            '-- Sélection des AP à exécuter ------------------------------------------- '
            If Entity_Name Is Nothing Then
                ' Later steps read the columns by index: 0 IDAP, 1 IDBATCH, 2 AP_EXEC.STATUS, 3
                ' DATATYPE, 4 VPNAME, 5 and 10 TASKTYPE, 6 VUNAME, 7 and 11 IDTASK, 8 LABEL, 9
                ' ISLOCKBY. Reordering this list shifts every GetValue below. Only rows with
                ' AP_EXEC.STATUS 0, 3, 6 or 8 and a history row at status 0 are candidates.
                l_strSQL.Append(" SELECT AP_EXEC.IDAP,AP_EXEC.IDBATCH,AP_EXEC.STATUS,AP.DATATYPE,AP.VPNAME,")
                l_strSQL.Append("AP_EXEC_HST.TASKTYPE,PAYBATCH.VUNAME,AP_EXEC_HST.IDTASK,AP.LABEL,AP_EXEC.ISLOCKBY,AP_EXEC_HST.TASKTYPE,AP_EXEC_HST.IDTASK FROM AP_EXEC,AP,AP_EXEC_HST,PAYBATCH")
                l_strSQL.Append(" WHERE PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0")
                l_strSQL.Append(" AND AP_EXEC.IDAP = AP.IDAP")
                l_strSQL.Append(" AND AP_EXEC.IDAP = AP_EXEC_HST.IDAP")
                l_strSQL.Append(" AND AP_EXEC.IDBATCH = AP_EXEC_HST.IDBATCH")
                l_strSQL.Append(" AND AP_EXEC.STATUS in (0,3,6,8)")
                l_strSQL.Append(" AND AP_EXEC_HST.STATUS = 0")
            Else
                ' Same query restricted to one entity; Entity_Name has its single quotes doubled
                ' so that a quote inside the name stays inside the literal.
                l_strSQL.Append(" SELECT AP_EXEC.IDAP,AP_EXEC.IDBATCH,AP_EXEC.STATUS,AP.DATATYPE,AP.VPNAME,")
                l_strSQL.Append("AP_EXEC_HST.TASKTYPE,PAYBATCH.VUNAME,AP_EXEC_HST.IDTASK,AP.LABEL,AP_EXEC.ISLOCKBY,AP_EXEC_HST.TASKTYPE,AP_EXEC_HST.IDTASK FROM AP_EXEC,AP,AP_EXEC_HST,PAYBATCH")
                l_strSQL.Append(" WHERE PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0")
                l_strSQL.Append(" AND AP_EXEC.IDAP = AP.IDAP")
                l_strSQL.Append(" AND AP_EXEC.IDAP = AP_EXEC_HST.IDAP")
                l_strSQL.Append(" AND AP_EXEC.IDBATCH = AP_EXEC_HST.IDBATCH")
                l_strSQL.Append(" AND AP_EXEC.STATUS in (0,3,6,8)")
                l_strSQL.Append(" AND AP_EXEC_HST.STATUS = 0")
                l_strSQL.Append(" AND AP.VPNAME = '")
                l_strSQL.Append(Replace(Entity_Name, "'", "''"))
                l_strSQL.Append("'")
            End If

            l_lcmdCommand.CommandText = l_strSQL.ToString()

            l_lrsRecordSet = l_lcmdCommand.Execute()

            l_strSQL.Remove(0, l_strSQL.Length)

            ' With no candidate rows, the else branch only commits the selection transaction.
            If l_lrsRecordSet.EOF = False Then ' Traiter l'enregistrement

                ' GetRows copies the whole result into a two-dimensional array indexed (column,
                ' row), so the recordset can be closed before the per-row work reuses the command.
                l_aRows = l_lrsRecordSet.GetRows()

                l_lrsRecordSet.Close()
                l_lrsRecordSet = Nothing

                l_lconFi.CommitTrans()

                ' Dimension 1 counts the rows: with three candidates GetLength(1) is 3, l_iFin is
                ' 2, and the loop visits rows 0, 1 and 2.
                l_iFin = l_aRows.GetLength(1) - 1
                For i = 0 To l_iFin

                    ' Each row gets its own transaction, committed after the inner Try whether or
                    ' not the row failed, so a failing row does not undo rows that were already
                    ' committed.
                    l_lTransLevel = l_lconFi.BeginTrans()

                    Try
                        '-- Test de la possibilité d'exécuter ce AP (qui est le prochain ?) ------- '
                        ' -> status en comparaison avec ceux dees AP précédents.                     '
                        ' & Si l'exécution  de l'AP est possible alors on insère une exécution     '
                        '----------------------------------------------------------------------------'
                        If Dsn_FiType = 2 Then
                            ' For Dsn_FiType 2, RunApLevelI is called as a scalar function through
                            ' SELECT ... FROM DUAL. Its arguments are DATATYPE, VPNAME with quotes
                            ' doubled, a blank VUNAME, IDBATCH, ISLOCKBY, TASKTYPE and IDTASK, and
                            ' the single RES column carries the answer.
                            l_strSQL.Append("SELECT RunApLevelI(" & CType(l_aRows.GetValue(3, i), Integer).ToString())
                            l_strSQL.Append(",'" & Replace(CType(l_aRows.GetValue(4, i), String), "'", "''"))
                            l_strSQL.Append("',''," & CType(l_aRows.GetValue(1, i), Long).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(9, i), Integer).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(10, i), Integer).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(11, i), Integer).ToString())
                            l_strSQL.Append(") AS RES FROM DUAL")
                            l_lcmdCommand.CommandText = l_strSQL.ToString()
                            l_lrsRecordSet = l_lcmdCommand.Execute()
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_iRes = CType(l_lrsRecordSet.Fields("RES").Value, Integer)
                            l_lrsRecordSet.Close()
                            l_lrsRecordSet = Nothing
                        ElseIf Dsn_FiType = 3 Then
                            ' For Dsn_FiType 3, the routine is a procedure with an output
                            ' argument: the session variable @VarRes is reset to 0, filled by
                            ' CALL, then read back by a second SELECT on the same connection.
                            l_strSQL.Append("SET @VarRes = 0;")
                            l_strSQL.Append("Call RunApLevelI(" & CType(l_aRows.GetValue(3, i), Integer).ToString())
                            l_strSQL.Append(",'" & Replace(CType(l_aRows.GetValue(4, i), String), "'", "''"))
                            l_strSQL.Append("',''," & CType(l_aRows.GetValue(1, i), Long).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(9, i), Integer).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(10, i), Integer).ToString())
                            l_strSQL.Append("," & CType(l_aRows.GetValue(11, i), Integer).ToString())
                            l_strSQL.Append(",@VarRes);")
                            l_lcmdCommand.CommandText = l_strSQL.ToString()
                            l_lcmdCommand.Execute()
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_strSQL.Append("SELECT @VarRes AS RES;")
                            l_lcmdCommand.CommandText = l_strSQL.ToString()
                            l_lrsRecordSet = l_lcmdCommand.Execute()
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_iRes = CType(l_lrsRecordSet.Fields("RES").Value, Integer)
                            l_lrsRecordSet.Close()
                            l_lrsRecordSet = Nothing
                        Else
                            ' Remplissage de la collection de paramètres du Command
                            l_lcmdCommand.CommandText = "RunApLevelI"
                            ' For any other type, the same seven inputs plus the output @p_iRes
                            ' are bound as parameters, appended in the order the procedure
                            ' declares them.
                            l_lcmdCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iTypeTrans", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CType(l_aRows.GetValue(3, i), Integer).ToString()))     'APTYPE
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_strVpName", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 8, CType(l_aRows.GetValue(4, i), String).ToString()))  'VPNAME
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_strVuName", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 8, ""))  'VUNAME
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iBatch", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CType(l_aRows.GetValue(1, i), Integer).ToString()))  'IDBATCH
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iIsLockBy", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CType(l_aRows.GetValue(9, i), Integer).ToString()))  'ISLOCKBY
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iTaskType", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CType(l_aRows.GetValue(10, i), Integer).ToString()))  'TASKTYPE
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iIdTask", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 0, CType(l_aRows.GetValue(11, i), Integer).ToString())) 'IDTASK
                            l_lcmdCommand.Parameters.Append(l_lcmdCommand.CreateParameter("@p_iRes", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamOutput, 0))
                            ' Exécution de la requete qui effectue les tests sur les ap précédents (status)
                            l_lcmdCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            ' The output value is copied right after Execute, before the
                            ' parameters are removed.
                            l_iRes = CType(l_lcmdCommand.Parameters.Item("@p_iRes").Value, Integer)
                            ' Resetting CommandType and deleting every parameter returns the
                            ' shared command to plain text mode; without this, the next text query
                            ' would be sent as a stored-procedure call carrying stale parameters.
                            l_lcmdCommand.CommandType = ADODB.CommandTypeEnum.adCmdUnknown
                            'Suppression des paramètres
                            Dim paramIndex As Integer
                            ' Deletion runs from the last index down, so the remaining indexes
                            ' stay valid as the collection shrinks.
                            For paramIndex = l_lcmdCommand.Parameters.Count - 1 To 0 Step -1
                                l_lcmdCommand.Parameters.Delete(paramIndex)
                            Next
                        End If


                        '-- Si exécution possible alors ------------------------------------------- '
                        ' 1- Insertion d'une exécution                                               '
                        ' 2- Lancement de l'exécution de la tâche courante                           '
                        '----------------------------------------------------------------------------'
                        If l_iRes = 0 Then
                            ' A RunApLevelI result of 0 lets the row continue. AP_EXEC.STATUS 0 or
                            ' 8 first asks RunApLevelII, status 3 or 6 goes straight to the
                            ' pre-action check, and any other status queues nothing.
                            If (CType(l_aRows.GetValue(2, i), Integer) = 0 Or CType(l_aRows.GetValue(2, i), Integer) = 8) Then 'Èxécution d'une phase I

                                If Dsn_FiType = 2 Then
                                    ' RunApLevelII takes the IDTASK column inserted as an unquoted
                                    ' value; the three forms differ only in the FROM DUAL suffix
                                    ' for type 2 and the dbo. schema prefix for the default type.
                                    l_strSQL.Append("SELECT RunApLevelII(" & CType(l_aRows.GetValue(7, i), String) & ") AS RES FROM DUAL")
                                ElseIf Dsn_FiType = 3 Then
                                    l_strSQL.Append("SELECT RunApLevelII(" & CType(l_aRows.GetValue(7, i), String) & ") AS RES")
                                Else
                                    l_strSQL.Append("SELECT dbo.RunApLevelII(" & CType(l_aRows.GetValue(7, i), String) & ") AS RES")
                                End If
                                l_lcmdCommand.CommandText = l_strSQL.ToString()
                                l_strSQL.Remove(0, l_strSQL.Length)
                                l_lrsRecordSet = l_lcmdCommand.Execute()

                                ' The task is queued only when a row comes back, RES is not null
                                ' and RES equals 1; any other answer leaves the row untouched, but
                                ' the recordset is still closed.
                                If Not l_lrsRecordSet.EOF Then
                                    If Not l_lrsRecordSet.Fields("RES").Value Is DBNull.Value Then
                                        If CType(l_lrsRecordSet.Fields("RES").Value, Integer) = 1 Then
                                            ' m_RunActionCplmnt receives TASKTYPE, IDBATCH,
                                            ' IDTASK, VPNAME and IDAP as strings; a False result
                                            ' skips m_StartTask.
                                            If m_RunActionCplmnt(l_lcmdCommand, CType(l_aRows.GetValue(10, i), String), CType(l_aRows.GetValue(1, i), String), CType(l_aRows.GetValue(11, i), String), CType(l_aRows.GetValue(4, i), String), CType(l_aRows.GetValue(0, i), String)) = True Then
                                                ' m_StartTask receives, in this order, IDBATCH,
                                                ' VUNAME, the shared command, VPNAME, TASKTYPE,
                                                ' IDTASK, LABEL and the caller's domain URL.
                                                m_StartTask(CType(l_aRows.GetValue(1, i), Integer), _
                                                            CType(l_aRows.GetValue(6, i), String), _
                                                            l_lcmdCommand, _
                                                            CType(l_aRows.GetValue(4, i), String), _
                                                            CType(l_aRows.GetValue(5, i), String), _
                                                            CType(l_aRows.GetValue(7, i), String), _
                                                            CType(l_aRows.GetValue(8, i), String), _
                                                            p_strDomaineUrl)
                                            End If
                                        End If
                                    End If
                                End If
                                l_lrsRecordSet.Close()
                                l_lrsRecordSet = Nothing

                            ElseIf (CType(l_aRows.GetValue(2, i), Integer) = 3 Or CType(l_aRows.GetValue(2, i), Integer) = 6) Then  'Exécution phase II
                                ' For status 3 or 6, the RunApLevelII check is skipped and only
                                ' the pre-action check gates the task.
                                If m_RunActionCplmnt(l_lcmdCommand, CType(l_aRows.GetValue(10, i), String), CType(l_aRows.GetValue(1, i), String), CType(l_aRows.GetValue(11, i), String), CType(l_aRows.GetValue(4, i), String), CType(l_aRows.GetValue(0, i), String)) = True Then
                                    m_StartTask(CType(l_aRows.GetValue(1, i), Integer), _
                                                CType(l_aRows.GetValue(6, i), String), _
                                                l_lcmdCommand, _
                                                CType(l_aRows.GetValue(4, i), String), _
                                                CType(l_aRows.GetValue(5, i), String), _
                                                CType(l_aRows.GetValue(7, i), String), _
                                                CType(l_aRows.GetValue(8, i), String), _
                                                p_strDomaineUrl)
                                End If
                            End If

                        End If

                    Catch l_excError As Exception

                        ' Example: a failure on batch 12 with message "x", when p_strWarning
                        ' already holds "A", yields "[Batch:12] x$;$A".
                        p_strWarning = "[Batch:" & l_aRows.GetValue(1, i).ToString() & "] " & l_excError.Message & _
                                      "$;$" & p_strWarning

                        ' A stored-procedure call interrupted before its own cleanup leaves
                        ' parameters and the stored-procedure type on the shared command, so they
                        ' are removed here; any error during this cleanup is ignored.
                        Try
                            'ORACLE en mode embraqué ne prend pas en compte Commande.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
                            If Dsn_FiType <> 2 Then
                                If l_lcmdCommand.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc Then
                                    'Suppression des paramètres
                                    Dim paramIndex As Integer
                                    For paramIndex = l_lcmdCommand.Parameters.Count - 1 To 0 Step -1
                                        l_lcmdCommand.Parameters.Delete(paramIndex)
                                    Next
                                    l_lcmdCommand.CommandType = ADODB.CommandTypeEnum.adCmdUnknown
                                End If
                            End If
                        Catch l_excError2 As Exception
                            Exit Try
                        End Try


                        ' Clears any partly built statement so the next row starts from an empty
                        ' builder.
                        l_strSQL.Remove(0, l_strSQL.Length)
                    End Try
                    ' Valid tous les 'INSERT'
                    l_lconFi.CommitTrans()
                Next i
            Else
                l_lconFi.CommitTrans()
            End If

            l_lcmdCommand = Nothing
            l_lconFi.Close()
            l_lconFi = Nothing

            l_strSQL = Nothing
            ' Success is reported as False, and only once the connection is closed.
            ImplRunApSeries = False

        Catch Exc As Exception
            l_strSQL = Nothing
            ' Releases the recordset, command and connection together with the saved transaction
            ' level before raising code 12003.
            FreeDbContext(l_lrsRecordSet, _
                          l_lcmdCommand, _
                          l_lconFi, _
                          l_lTransLevel)
            ' WriteStackTrace is shared state: the first raised error appends the stack trace
            ' between HTML comment markers and sets the flag, and later errors carry only the
            ' message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12003]" & Exc.Message & "<!--" & Exc.StackTrace & "-->")
            Else
                RaiseComException("[12003]" & Exc.Message)
            End If
        End Try

    End Function
#End Region

#Region " Private functions "

    ''' <summary>
    ''' Returns True unless the row's task needs the pre-action. Only TASKTYPE "6" whose
    ''' AP_TASK_DATA option 'actioncplmntii' is exactly 0 runs CONSTITUTE.RunPreActionCplmnt, and a
    ''' True result from that call makes this function return False, so the caller queues nothing.
    ''' There is no handler here, so a database error reaches the caller's per-row catch.
    ''' </summary>
    Private Function m_RunActionCplmnt(ByRef p_oCmd As ADODB.Command, ByVal p_strTaskType As String, ByVal p_strIdBatch As String, ByVal p_strIdTask As String, ByVal p_strVpName As String, ByVal p_strIdAp As String) As Boolean

        Dim l_strSQL As New Text.StringBuilder("", 512)

        Dim l_rsTemp As ADODB.Recordset = Nothing
        Dim l_strBatchType As String = ""
        ' Starts at -1, so a missing AP_TASK_DATA row is treated like any non-zero option and
        ' skips the pre-action.
        Dim l_iActionCplmnt As Integer = -1

        m_RunActionCplmnt = True

        ' Any task type other than "6" returns True at once without touching the database.
        If String.Compare(p_strTaskType, "6") = 0 Then

            'Récupération des informations relatives à l'option de l'action complémentation
            l_strSQL.Append("SELECT TSHORT FROM AP_TASK_DATA WHERE DATANAME = 'actioncplmntii' AND IDTASK = ")
            ' IDTASK is inserted unquoted, so it must be numeric text, as it is when taken from
            ' the selection row.
            l_strSQL.Append(p_strIdTask)

            p_oCmd.CommandText = l_strSQL.ToString()
            l_rsTemp = p_oCmd.Execute()
            l_strSQL.Remove(0, l_strSQL.Length)
            If l_rsTemp.EOF = False Then l_iActionCplmnt = CType(l_rsTemp.Fields("TSHORT").Value, Integer)
            l_rsTemp.Close()
            l_rsTemp = Nothing

            If l_iActionCplmnt = 0 Then ' Pas d'action complémentation

                'Récupération du type de traitement
                l_strSQL.Append("SELECT IMPTYPE FROM PAYBATCH WHERE IDBATCH = ")
                l_strSQL.Append(p_strIdBatch)

                p_oCmd.CommandText = l_strSQL.ToString()
                l_rsTemp = p_oCmd.Execute()
                l_strSQL.Remove(0, l_strSQL.Length)

                If l_rsTemp.EOF = False Then

                    l_strBatchType = l_rsTemp.Fields("IMPTYPE").Value.ToString()

                    ' IMPTYPE codes are mapped to the digit strings "1" to "6"; an unlisted code
                    ' is passed on unchanged, and a missing PAYBATCH row leaves the initial value.
                    Select Case l_strBatchType
                        Case "vts"
                            l_strBatchType = "1"

                        Case "vdom"
                            l_strBatchType = "2"

                        Case "vint"
                            l_strBatchType = "3"

                        Case "vcom"
                            l_strBatchType = "4"

                        Case "chq"
                            l_strBatchType = "5"

                        Case "prelev"
                            l_strBatchType = "6"

                    End Select
                End If
                l_rsTemp.Close()
                l_rsTemp = Nothing

                Dim l_oConstitute As New CONSTITUTE

                Dim l_oRequestData As New REQUESTDATA

                ' The request carries CORRECT_DATE_OF_REM set to "0" as its only entry.
                l_oRequestData.Add("CORRECT_DATE_OF_REM", "0")

                ' CONSTITUTE receives the same data sources and source type as this object,
                ' service name PAYEFR, the $SYSTEM$ user as both user name and full name, and the
                ' AP's VPNAME as its entity.
                l_oConstitute.DsnFi = Dsn_Fi
                l_oConstitute.Dsn = Dsn_App
                l_oConstitute.DsnFiType = Dsn_FiType

                l_oConstitute.ServiceName = "PAYEFR"

                l_oConstitute.EntityName = p_strVpName
                l_oConstitute.UserName = "$SYSTEM$"
                l_oConstitute.FullUserName = "$SYSTEM$"

                If l_oConstitute.RunPreActionCplmnt(p_strIdBatch, l_strBatchType, l_oRequestData) = True Then m_RunActionCplmnt = False

                l_oRequestData = Nothing

            End If
        End If

        l_strSQL = Nothing

    End Function

    ''' <summary>
    ''' Queues one JOBASYNC request for a task. It builds a request path from the batch, task type,
    ''' task id and the scheme, port and host of p_strDomaineUrl, then inserts it only when no entry
    ''' with the same request text is at status 0, 1 or 2. Errors raise code 12004.
    ''' </summary>
    Private Sub m_StartTask(ByVal p_iIdBatch As Integer, _
                            ByVal p_strVuName As String, _
                            ByRef p_oCmd As ADODB.Command, _
                            ByVal p_strVpName As String, _
                            ByVal p_strTaskType As String, _
                            ByVal p_strIdTask As String, _
                            ByVal p_strLabelTask As String, _
                            ByVal p_strDomaineUrl As String)


        Dim l_strSQL As New Text.StringBuilder("", 512)
        Dim l_oTools As New TOOLS
        Dim l_strSQLCount As New Text.StringBuilder("", 512)

        Dim l_rsAux As ADODB.Recordset = Nothing
        Dim l_urlServer As Uri

        ' Defaults to inserting; only the duplicate check below can turn it off.
        Dim l_blnInsertJOBASYNC As Boolean = True

        Try
            ' New Uri throws on a malformed or relative p_strDomaineUrl, and the handler below
            ' then raises 12004.
            l_urlServer = New Uri(p_strDomaineUrl)
            ' Example: batch 12, task type 6, task 40 and a domain with scheme https, port 8443
            ' and host srv give
            ' ":/APTFRFRS?IDBATCH=12&TASKTYPE=6&IDTASK=40&TRANSPORT_PROTOCOL=https&SERVER_PORT=8443&SERVER_NAME=srv".
            ' Uri.Port supplies the scheme's default, such as 443 for https, when the domain names
            ' none.
            l_strSQL.Append(":/APTFRFRS?IDBATCH=")
            l_strSQL.Append(p_iIdBatch.ToString())
            l_strSQL.Append("&TASKTYPE=")
            l_strSQL.Append(p_strTaskType)
            l_strSQL.Append("&IDTASK=")
            l_strSQL.Append(p_strIdTask)
            l_strSQL.Append("&TRANSPORT_PROTOCOL=")
            l_strSQL.Append(l_urlServer.Scheme)
            l_strSQL.Append("&SERVER_PORT=")
            l_strSQL.Append(l_urlServer.Port.ToString())
            l_strSQL.Append("&SERVER_NAME=")
            l_strSQL.Append(l_urlServer.Host)

            'Test d'existence de la Tache Asynchrone
            l_strSQLCount.Append("SELECT count(*) AS CNT FROM JOBASYNC WHERE HTTPREQUEST like '")
            ' The request text itself is the LIKE pattern, so the count finds earlier entries for
            ' the same batch, task and server.
            l_strSQLCount.Append(l_strSQL.ToString())
            l_strSQLCount.Append("' AND (STATUS = 0 OR STATUS = 1 OR STATUS = 2)")

            p_oCmd.CommandText = l_strSQLCount.ToString()

            l_rsAux = p_oCmd.Execute()
            l_strSQLCount.Remove(0, l_strSQLCount.Length)

            ' Any matching entry at status 0, 1 or 2 suppresses the insert, so repeated runs do
            ' not add a second copy while such an entry exists.
            If CType(l_rsAux.Fields("CNT").Value, Integer) > 0 Then
                l_blnInsertJOBASYNC = False
            End If
            l_rsAux.Close()
            l_rsAux = Nothing

            If l_blnInsertJOBASYNC = True Then
                'création de la Tache Asynchrone
                l_strSQLCount.Append("INSERT INTO JOBASYNC (VPNAME,VUNAME,VXNAME,FNNAME,NUMLANG,HTTPREQUEST,IDBATCH,STATUS,PROTOCOL,PRIORITY,VISIBLE) VALUES ('")
                ' Values follow the column order: VPNAME and VUNAME with quotes doubled, VXNAME
                ' PAYEFR, FNNAME APTFR, NUMLANG from TOOLS.GetUsrLang, the request text, IDBATCH,
                ' then STATUS 0, PROTOCOL 1, PRIORITY 1 and VISIBLE 0. New rows start at status 0,
                ' which the duplicate check counts.
                l_strSQLCount.Append(Replace(p_strVpName, "'", "''"))
                l_strSQLCount.Append("','")
                l_strSQLCount.Append(Replace(p_strVuName, "'", "''"))
                l_strSQLCount.Append("','PAYEFR','APTFR',")
                ' The language value is converted to UShort before formatting, so a value outside
                ' 0 to 65535 throws and ends in the 12004 handler.
                l_strSQLCount.Append(CType(l_oTools.GetUsrLang(p_strVuName, p_oCmd), UShort).ToString())
                l_strSQLCount.Append(",'")
                l_strSQLCount.Append(l_strSQL.ToString())
                l_strSQLCount.Append("',")
                l_strSQLCount.Append(p_iIdBatch.ToString())
                l_strSQLCount.Append(", 0,1,1,0)")

                p_oCmd.CommandText = l_strSQLCount.ToString()
                ' The insert runs inside the caller's per-row transaction and becomes durable only
                ' at that transaction's CommitTrans.
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

        Catch Exc As Exception
            ' Only the recordset is released here; the command and connection belong to the
            ' caller, so they are passed as Nothing.
            FreeDbContext(l_rsAux, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12004]" & Exc.Message & "<!--" & Exc.StackTrace & "-->")
            Else
                RaiseComException("[12004]" & Exc.Message)
            End If
        Finally
            l_oTools = Nothing
            l_strSQL = Nothing
            l_strSQLCount = Nothing
            l_urlServer = Nothing
        End Try

    End Sub

#End Region

#Region "Public function for ap purges"

    ''' <summary>
    ''' Runs one purge level chosen by a case-sensitive match on "BENEF", "VIR" or "MANDAT". Any
    ''' other value runs nothing and still returns False, which signals success here just as in
    ''' ImplRunApSeries. Errors raise code 12005 under the same WriteStackTrace rule.
    ''' </summary>
    Public Function ImplRunApPurges(ByVal p_strLevel As String) As Boolean

        ImplRunApPurges = True

        Try
            If (String.Compare(p_strLevel, "BENEF") = 0) Then
                m_deleteBenef()
            ElseIf (String.Compare(p_strLevel, "VIR") = 0) Then
                m_deleteVir()
            ElseIf (String.Compare(p_strLevel, "MANDAT") = 0) Then
                m_deleteMandat()
            End If

            ImplRunApPurges = False
        Catch Exc As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[12005]" & Exc.Message & "<!--" & Exc.StackTrace & "-->")
            Else
                RaiseComException("[12005]" & Exc.Message)
            End If
        End Try
    End Function

#End Region

End Class

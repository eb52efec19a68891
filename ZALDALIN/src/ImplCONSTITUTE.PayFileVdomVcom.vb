' Builds domestic transfer payment files from transfers pending in the database and records the
' outcome of each file. m_GenVdomPayFile reads groups of pending transfers, loads the required
' format variables from each group's profile, and passes a random group value to m_SetStatus; the
' same value later selects the group's rows through the RANDOM column. It then has
' m_IntermediateFileGeneration and m_FinalFileGeneration produce the file, and m_UpdatePayment
' update the transfers. Post-generation exit data is queued and run only after all groups are
' processed, with results written to DTSPAYGENFILE. When no group is found, an error row is
' inserted in DTSPAYGENFILE instead. m_GenVcomPayFile has an empty body.
Imports CFFMTMODLib
Imports System.IO
Imports ADODB

Partial Public Class ImplCONSTITUTE
    Inherits BASE

    ''' <summary>
    ''' Produces one payment file per group, or one per remittance inside a group, depending on the
    ''' profile variable Vdmakemultiremittancefile. IFmtRun is handed unchanged to the file
    ''' generation calls. Any exception reaching the outer Catch is logged and raised again as a COM
    ''' exception tagged [11032].
    ''' </summary>
    Private Sub m_GenVdomPayFile(ByRef p_objConn As ADODB.Connection, ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String, ByRef IFmtRun As CFFmtRun, ByVal p_strPayMode As String)

        Dim strSql As String = ""
        ' A single command serves every query, update and insert below, so each parameterised
        ' statement must delete its parameters before the next one appends its own.
        Dim m_ObjSavedCmd As New ADODB.Command
        Dim m_ObjRs As ADODB.Recordset
        ' One generator is shared by the whole run, so each group and each remittance draws its
        ' own value from the same sequence.
        Dim m_RndGen As Random = New Random
        Dim m_strRnd As String = ""
        Dim strProfilId As String
        Dim strProfilName As String
        Dim strVpName As String
        Dim strBankEmet As String
        Dim strParties As String
        Dim strIdBatch As String
        Dim strCorrFileId As String
        Dim strIntermediateFileName As String
        Dim strExitPostGenPath As String
        Dim strWorkFormat As String
        Dim strWorkFormatProject As String
        Dim strWorkFormatRegime As String
        Dim strWorkFormatCode As String
        Dim nDebitType As Integer
        Dim strFilePrefix As String
        Dim strFinalFileName As String = ""
        Dim strLinkFileName As String = ""
        Dim strFinalFileBase64Zip As String = Nothing
        ' Exit data is collected here so that exits run only after the main recordset has been
        ' fully read and closed.
        Dim m_objExitsExistPostGen As List(Of ExistPostGenData) = New List(Of ExistPostGenData)()
        Dim itemExistPostGenData As ExistPostGenData = Nothing

        Try

            ' The timeout is raised to at least 300 seconds and never lowered, so a larger value
            ' set by InitCommand is kept.
            InitCommand(m_ObjSavedCmd, True)

            'creating command used to update transfers attached to file.
            If m_ObjSavedCmd.CommandTimeout <= 300 Then
                m_ObjSavedCmd.CommandTimeout = 300
            End If
            m_ObjSavedCmd.ActiveConnection = p_objConn

            'Set remittance debit account to empty string.
            strParties = ""

            'not define initially.
            strCorrFileId = ""

            ' Transfer type 2 is requested. Rows are read below through IDPROFIL, PROFORMNAME,
            ' BANKEMET and VPNAME, one party column chosen by pay mode, and IDBATCH when not in
            ' cross-batch mode.
            strSql = m_GetSqlFirstRegroupment(2, p_strPayMode, p_blnCossBatch, p_strIdJob)
            m_ObjSavedCmd.CommandText = strSql
            m_ObjRs = m_ObjSavedCmd.Execute()
            ' An empty result takes the Else branch at the end, which writes an error row and does
            ' not raise.
            If Not m_ObjRs.EOF Then
                While Not m_ObjRs.EOF
                    'random generation to group transfer by the same identifier before 
                    'the generation of the intermediate file.
                    m_strRnd = m_RndGen.Next(m_RndGen.GetHashCode() And Integer.MaxValue).ToString()
                    'retrieve bank account from vendor to debit, vendor remittance ref, vendor remittance profil ref.
                    strProfilId = m_ObjRs.Fields("IDPROFIL").Value.ToString()
                    ' Profile name, issuing bank and entity name are trimmed because they are
                    ' later compared, concatenated into SQL, or used to look up profile variables.
                    strProfilName = m_ObjRs.Fields("PROFORMNAME").Value.ToString().Trim()
                    strBankEmet = m_ObjRs.Fields("BANKEMET").Value.ToString().Trim()
                    strVpName = m_ObjRs.Fields("VPNAME").Value.ToString().Trim()
                    ' The comparison is ordinal and case-sensitive. Any pay mode other than these
                    ' three never assigns strParties, so it stays the empty string set before the
                    ' loop.
                    If (String.Compare(p_strPayMode, "PAYOR") = 0) Then
                        strParties = m_ObjRs.Fields("PAYEUR").Value.ToString().Trim()
                    ElseIf (String.Compare(p_strPayMode, "PAYEE") = 0) Then
                        strParties = m_ObjRs.Fields("PAYE").Value.ToString().Trim()
                    ElseIf (String.Compare(p_strPayMode, "APPLICANT") = 0) Then
                        strParties = m_ObjRs.Fields("DONORDRE").Value.ToString().Trim()
                    End If
                    ' In cross-batch mode the batch id is left empty, so grouping is not
                    ' restricted to one batch.
                    If Not p_blnCossBatch Then
                        strIdBatch = m_ObjRs.Fields("IDBATCH").Value.ToString().Trim()
                    Else
                        strIdBatch = ""
                    End If

                    If Debug Then
                        Console.WriteLine("Starting to generate domestic transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVpName, strBankEmet, strProfilName, p_strIdJob)
                    End If

                    ' File prefix example: job "J1" with profile 7 gives "vdom_J1_7". Without a
                    ' job id, bank "BNK" and entity "ENT" give "vdom_BNK_ENT".
                    If Not String.IsNullOrWhiteSpace(p_strIdJob) Then
                        strFilePrefix = "vdom_" + p_strIdJob + "_" + strProfilId
                    Else
                        strFilePrefix = "vdom_" + strBankEmet + "_" + strVpName
                    End If

                    ' A blank required variable raises through the outer Catch. This aborts the
                    ' remaining groups and skips every exit queued so far, since exits run only
                    ' after the loop.
                    strWorkFormat = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdformatwork", "")
                    If String.IsNullOrWhiteSpace(strWorkFormat) Then
                        RaiseComException("Variable 'Vdformatwork' of profile '" + strProfilName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    strWorkFormatProject = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdformatproject", "")
                    If String.IsNullOrWhiteSpace(strWorkFormatProject) Then
                        RaiseComException("Variable 'Vdformatproject' of profile '" + strProfilName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    strWorkFormatCode = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdformatcode", "")
                    If String.IsNullOrWhiteSpace(strWorkFormatCode) Then
                        RaiseComException("Variable 'Vdformatcode' of profile '" + strProfilName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    strWorkFormatRegime = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdformatregime", "")
                    If String.IsNullOrWhiteSpace(strWorkFormatRegime) Then
                        RaiseComException("Variable 'Vdformatregime' of profile '" + strProfilName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    ' Vddebittype falls back to 0 when the profile does not set it.
                    nDebitType = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vddebittype", 0)
                    ' Only the exact, case-sensitive value "YES" builds one file for the whole
                    ' group. Any other non-blank value builds one file per remittance in the Else
                    ' branch.
                    Dim sVdmakemultiremittancefile As String = GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdmakemultiremittancefile", "")
                    If String.IsNullOrWhiteSpace(sVdmakemultiremittancefile) Then
                        RaiseComException("Variable 'Vdmakemultiremittancefile' of profile '" + strProfilName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    'process status.
                    m_SetStatus(2, p_objConn, strVpName, strProfilId, strBankEmet, strProfilName, m_strRnd, strIdBatch, p_strIdJob, strParties, p_strPayMode)
                    ' m_SetStatus has already run with m_strRnd, and that value is what the
                    ' generation calls below receive.
                    If sVdmakemultiremittancefile = "YES" Then
                        ' A blank intermediate file name skips final generation, the payment
                        ' update and exit queueing. The cleanup below still runs.
                        strIntermediateFileName = m_IntermediateFileGeneration(strBankEmet, strVpName, strParties, strProfilId, strWorkFormatCode, strWorkFormatRegime, "", "", "", "DB_TO_PAYFILE_VDOM", nDebitType, m_strRnd, strFilePrefix, IFmtRun, p_strPayMode)
                        If Not String.IsNullOrWhiteSpace(strIntermediateFileName) Then
                            ' The same strFinalFileName and strLinkFileName variables are then
                            ' given to m_UpdatePayment and to the cleanup that deletes them.
                            m_FinalFileGeneration(strBankEmet, strWorkFormatProject, strWorkFormat, strProfilName, strIntermediateFileName, strFinalFileName, strLinkFileName, GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdcset", ""), IFmtRun)
                            ' strFinalFileBase64Zip and strCorrFileId are passed on into the
                            ' queued exit data. CorrFileID is later parsed as a Long for the
                            ' DTSPAYGENFILE updates.
                            m_UpdatePayment(p_objConn, m_strRnd, strVpName, strBankEmet, strProfilName, strLinkFileName, strFinalFileName, p_strIdJob, strFinalFileBase64Zip, strCorrFileId)
                            ' Run exit post generation.
                            m_objExitsExistPostGen.Add(New ExistPostGenData(strBankEmet, strParties, strProfilName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileId))
                        End If
                        ' Outside debug mode the working files are deleted once the group is done.
                        ' In debug mode they are left on disk.
                        If Not Debug Then
                            If Not String.IsNullOrWhiteSpace(strIntermediateFileName) Then
                                If File.Exists(strIntermediateFileName) Then
                                    File.Delete(strIntermediateFileName)
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(strFinalFileName) Then
                                If File.Exists(strFinalFileName) Then
                                    File.Delete(strFinalFileName)
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(strLinkFileName) Then
                                If File.Exists(strLinkFileName) Then
                                    File.Delete(strLinkFileName)
                                End If
                            End If
                        End If
                    Else
                        ' Per-remittance mode: every distinct remittance of the current group gets
                        ' its own random value and its own file.
                        Dim m_ObjRsById As ADODB.Recordset
                        Dim strRndById As String = ""
                        Dim strIdRemiseById As String = ""
                        ' The rows of this group are found by status 1008 and the group's random
                        ' value. Text values double their single quotes, while strProfilId and
                        ' m_strRnd are inserted unquoted as numbers.
                        strSql = "SELECT DISTINCT IDREMISE FROM DTSPAYVIR WHERE VIR_TYPE=2 AND STATUS=1008 AND IDPROFIL=" + strProfilId + " AND BANKEMET='" + strBankEmet.Replace("'", "''") + "' AND VPNAME='" + strVpName.Replace("'", "''") + "' AND RANDOM = " + m_strRnd
                        m_ObjSavedCmd.CommandText = strSql
                        ' Reusing the command replaces its CommandText, but m_ObjRs stays open and
                        ' is still advanced at the end of the outer loop.
                        m_ObjRsById = m_ObjSavedCmd.Execute()
                        Try
                        While Not m_ObjRsById.EOF
                            ' A fresh value per remittance lets m_SetStatusById regroup only that
                            ' remittance's rows, so m_IntermediateFileGeneration, which also
                            ' receives the IDREMISE, produces a separate file.
                            strRndById = m_RndGen.Next(m_RndGen.GetHashCode() And Integer.MaxValue).ToString()
                            strIdRemiseById = m_ObjRsById.Fields("IDREMISE").Value.ToString()
                            m_SetStatusById(p_objConn, strVpName, strIdRemiseById, strBankEmet, strRndById, strProfilName)
                            strIntermediateFileName = m_IntermediateFileGeneration(strBankEmet, strVpName, strParties, strProfilId, strWorkFormatCode, strWorkFormatRegime, "", "", strIdRemiseById, "DB_TO_PAYFILE_VDOM", nDebitType, strRndById, strFilePrefix, IFmtRun, p_strPayMode)
                            If Not String.IsNullOrWhiteSpace(strIntermediateFileName) Then
                                m_FinalFileGeneration(strBankEmet, strWorkFormatProject, strWorkFormat, strProfilName, strIntermediateFileName, strFinalFileName, strLinkFileName, GetValueProfilEx(Service_Name, Dsn_App, strProfilName, "Vdcset", ""), IFmtRun)
                                m_UpdatePayment(p_objConn, strRndById, strVpName, strBankEmet, strProfilName, strLinkFileName, strFinalFileName, p_strIdJob, strFinalFileBase64Zip, strCorrFileId)
                                ' Run exit post generation.
                                m_objExitsExistPostGen.Add(New ExistPostGenData(strBankEmet, strParties, strProfilName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileId))
                            End If
                            ' The same debug-dependent cleanup as the single-file branch.
                            If Not Debug Then
                                If Not String.IsNullOrWhiteSpace(strIntermediateFileName) Then
                                    If File.Exists(strIntermediateFileName) Then
                                        File.Delete(strIntermediateFileName)
                                    End If
                                End If
                                If Not String.IsNullOrWhiteSpace(strFinalFileName) Then
                                    If File.Exists(strFinalFileName) Then
                                        File.Delete(strFinalFileName)
                                    End If
                                End If
                                If Not String.IsNullOrWhiteSpace(strLinkFileName) Then
                                    If File.Exists(strLinkFileName) Then
                                        File.Delete(strLinkFileName)
                                    End If
                                End If
                            End If
                            m_ObjRsById.MoveNext()
                        End While
                        Finally
                        ' Closing in Finally releases the inner recordset even when generation for
                        ' one remittance throws, before the exception reaches the outer Catch.
                        m_ObjRsById.Close()
                        m_ObjRsById = Nothing
                        End Try
                    End If

                    If Debug Then
                        Console.WriteLine("Ended the generation of domestic transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVpName, strBankEmet, strProfilName, p_strIdJob)
                    End If

                    ' The outer recordset is advanced only after all files for the current group,
                    ' in either mode, are finished.
                    m_ObjRs.MoveNext()
                End While
                m_ObjRs.Close()
                m_ObjRs = Nothing

                ' Exits run one per generated file. Each is wrapped in its own Try, so one failing
                ' exit does not stop the others.
                For Each itemExistPostGenData In m_objExitsExistPostGen

                    Try

                        ' The marker "NO_EXITPOSTGEN_EXIST" means no exit applied. Any other
                        ' returned value is stored as the file's external reference.
                        strExitPostGenPath = m_RunExitsPostGeneration(itemExistPostGenData.BankEmet, itemExistPostGenData.Parties, itemExistPostGenData.ProfilName, itemExistPostGenData.IdJob, itemExistPostGenData.PayMode, itemExistPostGenData.FinalFileBase64Zip, itemExistPostGenData.CorrFileID)

                        If String.Compare(strExitPostGenPath, "NO_EXITPOSTGEN_EXIST") <> 0 Then

                            Try
                                ' The positional placeholders bind in the order the parameters are
                                ' appended: FILEREFEXT, IDJOB, IDFIC.
                                m_ObjSavedCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50008, FILEREFEXT = ? WHERE IDJOB = ? AND IDFIC = ?"
                                m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, strExitPostGenPath))
                                m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, itemExistPostGenData.IdJob))
                                ' Long.Parse throws on a blank or non-numeric CorrFileID. That
                                ' error is caught by the Catch just below, which only logs a
                                ' warning.
                                m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(itemExistPostGenData.CorrFileID)))
                                ' IDFIC is sent as an integer numeric with precision 16 and scale
                                ' 0.
                                m_ObjSavedCmd.Parameters(2).NumericScale = 0
                                m_ObjSavedCmd.Parameters(2).Precision = 16
                                m_ObjSavedCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                                ' The parameters are removed by name so the reused command starts
                                ' empty for the next exit.
                                m_ObjSavedCmd.Parameters.Delete("FILEREFEXT")
                                m_ObjSavedCmd.Parameters.Delete("IDJOB")
                                m_ObjSavedCmd.Parameters.Delete("IDFIC")
                            Catch Exc As Exception
                                WriteEventLog("DTSPAY", ("Error1 running exit post generation for idjob [" + itemExistPostGenData.IdJob + "] : [" + Exc.Message + "<!--" + Exc.StackTrace + "-->]"), EventLogEntryType.Warning)
                                ' After a failure some parameters may remain. Deleting by index
                                ' until none are left prevents duplicate names on the next Append.
                                While m_ObjSavedCmd.Parameters.Count > 0
                                    m_ObjSavedCmd.Parameters.Delete(0)
                                End While
                            End Try

                        End If

                    Catch Exc As Exception

                        Try
                            ' A throwing exit marks its file with status 50009, with the message
                            ' and stack trace stored in FILEERROR.
                            m_ObjSavedCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50009, FILEERROR = ? WHERE IDJOB = ? AND IDFIC = ?"
                            m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, Exc.Message + "<!--" + Exc.StackTrace + "-->"))
                            m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, itemExistPostGenData.IdJob))
                            m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(itemExistPostGenData.CorrFileID)))
                            m_ObjSavedCmd.Parameters(2).NumericScale = 0
                            m_ObjSavedCmd.Parameters(2).Precision = 16
                            m_ObjSavedCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                            m_ObjSavedCmd.Parameters.Delete("FILEERROR")
                            m_ObjSavedCmd.Parameters.Delete("IDJOB")
                            m_ObjSavedCmd.Parameters.Delete("IDFIC")
                        Catch Exc2 As Exception
                            ' If recording the error itself fails, it is only logged, and the loop
                            ' continues with the next exit.
                            WriteEventLog("DTSPAY", ("Error2 running exit post generation for idjob [" + itemExistPostGenData.IdJob + "] : [" + Exc2.Message + "<!--" + Exc2.StackTrace + "-->]"), EventLogEntryType.Warning)
                            While m_ObjSavedCmd.Parameters.Count > 0
                                m_ObjSavedCmd.Parameters.Delete(0)
                            End While
                        End Try

                    End Try

                    ' FinalFileBase64Zip is treated as a file path and deleted once its exit has
                    ' been handled, unless in debug mode.
                    If Not Debug Then
                        If Not String.IsNullOrWhiteSpace(itemExistPostGenData.FinalFileBase64Zip) Then
                            If File.Exists(itemExistPostGenData.FinalFileBase64Zip) Then
                                File.Delete(itemExistPostGenData.FinalFileBase64Zip)
                            End If
                        End If
                    End If

                Next

            Else
                If Debug Then
                    Console.WriteLine("No domestic transfer pending process found in the database.")
                End If

                ' The empty recordset is closed before the command is reused for the error row.
                m_ObjRs.Close()
                m_ObjRs = Nothing

                'Insert Error In DTSPAYGENFILE
                Try
                    Dim m_IdFicMin As String = "0"
                    ' The placeholder id goes below every existing non-positive IDFIC. A minimum
                    ' of -3 gives -4, and a NULL minimum (no such rows) leaves "0", so successive
                    ' placeholders run 0, -1, -2 and so on.
                    m_ObjSavedCmd.CommandText = "SELECT MIN(IDFIC) AS IDFICMIN FROM DTSPAYGENFILE WHERE IDFIC <= 0"
                    m_ObjRs = m_ObjSavedCmd.Execute()
                    If Not m_ObjRs.EOF Then
                        If m_ObjRs.Fields("IDFICMIN").Value IsNot System.DBNull.Value Then
                            m_IdFicMin = (CLng(m_ObjRs.Fields("IDFICMIN").Value) - 1).ToString()
                        End If
                    End If
                    m_ObjRs.Close()
                    m_ObjRs = Nothing
                    ' m_IdFicMin comes from CLng arithmetic or the literal "0", so it is
                    ' concatenated as a number.
                    m_ObjSavedCmd.CommandText = "INSERT INTO DTSPAYGENFILE (RECDATE,FILEDATA,FILESTATUS,FILEERROR,IDJOB,IDFIC) VALUES ({fn now()},?,50009,?,?," + m_IdFicMin + ")"
                    ' FILEDATA has no content here, so the text "NO DATA" is stored in the long
                    ' binary column.
                    m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("FILEDATA", DataTypeEnum.adLongVarBinary, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "NO DATA"))
                    m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "No domestic transfer pending process found in the database."))
                    m_ObjSavedCmd.Parameters.Append(m_ObjSavedCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    m_ObjSavedCmd.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                    m_ObjSavedCmd.Parameters.Delete("FILEDATA")
                    m_ObjSavedCmd.Parameters.Delete("FILEERROR")
                    m_ObjSavedCmd.Parameters.Delete("IDJOB")
                Catch Exc As Exception
                    ' A failure to write the error row is only logged, and the method then returns
                    ' normally.
                    WriteEventLog("DTSPAY", "Error3 running generation for idjob [" + p_strIdJob + "] : [No domestic transfer pending process found in the database.][" + Exc.Message + "]", EventLogEntryType.Warning)
                End Try
            End If

        Catch ExcGen As Exception
            ' The generic handler logs the error, frees the command and recordset through
            ' FreeDbContext, and raises again, so callers see every failure outside the exit loop.
            WriteEventLog("DTSPAY", "[11032] Running generation vdom for idjob [" + p_strIdJob + "] : [" + ExcGen.Message + "]", EventLogEntryType.Warning)
            'freeing resources.
            FreeDbContext(m_ObjRs, m_ObjSavedCmd, Nothing, 0)
            If Debug Then
                Console.WriteLine("[11032]" + ExcGen.Message + "<!--" + ExcGen.StackTrace + "-->")
            End If
            ' WriteStackTrace is instance state. Only the first raised error includes the stack
            ' trace, and later ones carry just the message until something resets the flag.
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                RaiseComException("[11032]" + ExcGen.Message + "<!--" + ExcGen.StackTrace + "-->")
            Else
                RaiseComException("[11032]" + ExcGen.Message)
            End If
        Finally
            ' The Finally only drops local references. Database resources are freed explicitly by
            ' FreeDbContext in the error path, or by the Close calls on the normal path.
            If m_ObjSavedCmd IsNot Nothing Then
                m_ObjSavedCmd = Nothing
            End If
            strFinalFileBase64Zip = Nothing
            m_objExitsExistPostGen = Nothing
            strExitPostGenPath = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' The body is empty, so a call returns without reading or changing anything.
    ''' </summary>
    Private Sub m_GenVcomPayFile(ByRef p_objConn As ADODB.Connection, ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String)

    End Sub

End Class

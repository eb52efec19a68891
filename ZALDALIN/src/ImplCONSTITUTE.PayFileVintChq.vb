' Builds international-transfer payment files from pending database rows, one pass per group
' returned by m_GetSqlFirstRegroupment. For each group it reads the profile's format settings,
' tags the group's rows with a random value through m_SetStatus, and passes that tag to
' m_IntermediateFileGeneration, m_FinalFileGeneration and m_UpdatePayment so that each step works
' on the same rows. If Vimakemultiremittancefile is "YES", the whole group becomes one file;
' otherwise each IDREMISE is re-tagged and written to its own file. Post-generation exits run only
' after the group loop ends and the main recordset is closed, and their outcome is written to
' DTSPAYGENFILE. When nothing is pending, a placeholder error row is inserted instead.
Imports ADODB
Imports System.IO
Imports CFFMTMODLib

Partial Public Class ImplCONSTITUTE
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Gen a VINT (International transferts) pay file
    ''' </summary>
    ''' <param name="p_objConn">Db Connexion</param>
    ''' <param name="p_strTypeVir">Type of PayFile to generate (DAILY ; PAR ; SER)</param>
    ''' <param name="p_blnCossBatch">Batch flag</param>
    ''' <param name="p_strIdJob">Id of the Batch process</param>
    ''' <param name="IFmtRun">Format applied on output value</param>
    Private Sub m_GenVintPayFile(ByRef p_objConn As Connection, ByVal p_strTypeVir As String, _
    ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String, ByRef IFmtRun As CFFmtRun, ByVal p_strPayMode As String)

        Dim strSQL As String = ""
        Dim objCommand As Command = New Command
        Dim objRecordset As Recordset = Nothing
        ' One Random instance serves all tags in this call, so successive Next calls give
        ' different values instead of repeating a freshly seeded sequence.
        Dim objRandom As Random = New Random

        Dim strRandom As String = ""
        Dim strProfilId As String
        Dim strProformeName As String
        Dim strVpName As String
        Dim strIssuingBank As String
        Dim strIDBatch As String
        Dim strParties As String
        Dim strFilePrefix As String
        Dim strCorrFileID As String
        Dim strResult As String
        Dim strViformatwork As String
        Dim strFinalFileName As String = ""
        Dim strLinkFileName As String = ""
        ' Handed to m_UpdatePayment and then stored in each ExistPostGenData entry. The
        ' post-generation loop uses it as a file path to delete.
        Dim strFinalFileBase64Zip As String = Nothing

        Dim strViformatproject As String
        Dim strViformatcode As String
        Dim strViformatregime As String
        Dim strVisameexecutiondate As String
        Dim strVisamecurrency As String
        Dim iVidebittype As Integer
        ' Gathers one entry per final file produced, so exits can run after every group is done
        ' rather than while the main recordset is still open.
        Dim myFinalFilePostGeneration As List(Of ExistPostGenData) = New List(Of ExistPostGenData)
        Dim objFinalFilePostGeneration As ExistPostGenData = Nothing

        Try
            'Init Command
            Me.InitCommand(objCommand, True)

            ' Sets a timeout floor of 300 seconds while keeping larger values: 30 becomes 300, and
            ' 600 stays 600.
            If objCommand.CommandTimeout <= 300 Then objCommand.CommandTimeout = 300

            objCommand.ActiveConnection = p_objConn
            strParties = ""
            strCorrFileID = ""

            ' The value 3 given here is also passed to m_SetStatus and matches VIR_TYPE=3 in the
            ' per-remittance query below. Each row returned is one group, identified by profile,
            ' issuing bank, entity and party.
            strSQL = Me.m_GetSqlFirstRegroupment(3, p_strPayMode, p_blnCossBatch, p_strIdJob)
            objCommand.CommandText = strSQL
            objRecordset = objCommand.Execute()

            If Not objRecordset.EOF Then

                Do While Not objRecordset.EOF

                    ' Masking the hash code with Integer.MaxValue clears the sign bit, so Next
                    ' gets a non-negative upper bound and returns a value from 0 to one below it;
                    ' a masked value of 0 yields "0". The tag links this group's rows across the
                    ' status, generation and update calls.
                    strRandom = objRandom.Next(objRandom.GetHashCode() And Integer.MaxValue).ToString

                    strProfilId = objRecordset.Fields("IDPROFIL").Value.ToString
                    strProformeName = objRecordset.Fields("PROFORMNAME").Value.ToString.Trim
                    strIssuingBank = objRecordset.Fields("BANKEMET").Value.ToString.Trim
                    strVpName = objRecordset.Fields("VPNAME").Value.ToString.Trim

                    ' The pay mode picks which party column to read. For any other mode,
                    ' strParties keeps the value it already had, which is "" on the first group.
                    If String.Compare(p_strPayMode, "PAYOR") = 0 Then
                        strParties = objRecordset.Fields("PAYEUR").Value.ToString.Trim
                    ElseIf String.Compare(p_strPayMode, "PAYEE") = 0 Then
                        strParties = objRecordset.Fields("PAYE").Value.ToString.Trim
                    ElseIf String.Compare(p_strPayMode, "APPLICANT") = 0 Then
                        strParties = objRecordset.Fields("DONORDRE").Value.ToString.Trim
                    End If

                    ' In batch mode IDBATCH is not read, and an empty batch id is passed on to
                    ' m_SetStatus.
                    If Not p_blnCossBatch Then
                        strIDBatch = objRecordset.Fields("IDBATCH").Value.ToString.Trim
                    Else
                        strIDBatch = ""
                    End If

                    If Debug Then
                        Console.WriteLine("Starting to generate international transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVpName, strIssuingBank, strProformeName, p_strIdJob)
                    End If

                    ' With a job id the prefix uses job and profile, e.g. job "J1" and profile
                    ' "12" give "vint_J1_12". Without one it uses issuing bank and entity name.
                    If Not String.IsNullOrWhiteSpace(p_strIdJob) Then
                        strFilePrefix = "vint_" + p_strIdJob + "_" + strProfilId
                    Else
                        strFilePrefix = "vint_" + strIssuingBank + "_" + strVpName
                    End If

                    ' Viformatwork, Viformatproject, Viformatcode, Viformatregime and later
                    ' Vimakemultiremittancefile are required. An empty or whitespace value is
                    ' reported through RaiseComException, and all of these checks come before
                    ' m_SetStatus touches the group's rows.
                    strViformatwork = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Viformatwork", "")
                    If String.IsNullOrWhiteSpace(strViformatwork) Then
                        RaiseComException("Variable 'Viformatwork' of profile '" + strProformeName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    strViformatproject = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Viformatproject", "")
                    If String.IsNullOrWhiteSpace(strViformatproject) Then
                        RaiseComException("Variable 'Viformatproject' of profile '" + strProformeName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    strViformatcode = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Viformatcode", "")
                    If String.IsNullOrWhiteSpace(strViformatcode) Then
                        RaiseComException("Variable 'Viformatcode' of profile '" + strProformeName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    strViformatregime = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Viformatregime", "")
                    If String.IsNullOrWhiteSpace(strViformatregime) Then
                        RaiseComException("Variable 'Viformatregime' of profile '" + strProformeName + "' is invalid; Cannot generate the payments pending.")
                    End If


                    ' These two optional settings default to "NO". Videbittype defaults to 0 and
                    ' goes through CInt, so a non-numeric value raises a cast exception that the
                    ' outer Catch handles.
                    strVisameexecutiondate = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Visameexecutiondate", "NO")
                    strVisamecurrency = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Visamecurrency", "NO")
                    iVidebittype = CInt(Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Videbittype", 0))

                    'Vimakemultiremittancefile
                    Dim strVimakemultiremittancefile As String
                    ' Only the exact, case-sensitive text "YES" selects a single file for the
                    ' group. Any other non-empty value, "yes" included, takes the per-remittance
                    ' branch.
                    strVimakemultiremittancefile = Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Vimakemultiremittancefile", "")
                    If String.IsNullOrWhiteSpace(strVimakemultiremittancefile) Then
                        RaiseComException("Variable 'Vimakemultiremittancefile' of profile '" + strProformeName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    'Set the file as in progress
                    Me.m_SetStatus(3, p_objConn, strVpName, strProfilId, strIssuingBank, strProformeName, strRandom, strIDBatch, p_strIdJob, strParties, p_strPayMode)

                    If strVimakemultiremittancefile = "YES" Then

                        Dim strIntermediateFile As String
                        ' An empty IDREMISE argument asks for the whole tagged group, not one
                        ' remittance.
                        strIntermediateFile = Me.m_IntermediateFileGeneration(strIssuingBank, strVpName, strParties, _
                        strProfilId, strViformatcode, strViformatregime, strVisameexecutiondate, strVisamecurrency, "", "DB_TO_PAYFILE_VINT", _
                        iVidebittype, strRandom, strFilePrefix, IFmtRun, p_strPayMode)

                        ' An empty path means no intermediate file was produced, so the final
                        ' file, payment update and exit entry are all skipped for this group.
                        If Not String.IsNullOrWhiteSpace(strIntermediateFile) Then
                            ' Vicset is read from the profile at each call rather than cached with
                            ' the other settings.
                            Me.m_FinalFileGeneration(strIssuingBank, strViformatproject, strViformatwork, strProformeName, strIntermediateFile, strFinalFileName, _
                                                 strLinkFileName, Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Vicset", ""), IFmtRun)
                            Me.m_UpdatePayment(p_objConn, strRandom, strVpName, strIssuingBank, strProformeName, strLinkFileName, strFinalFileName, p_strIdJob, _
                                               strFinalFileBase64Zip, strCorrFileID)

                            ' CorrFileID is stored as a string and later parsed with Long.Parse
                            ' when the exit result is written back.
                            myFinalFilePostGeneration.Add(New ExistPostGenData(strIssuingBank, strParties, strProformeName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileID))
                        End If

                        'Delete temporary files
                        If Not Debug Then
                            ' Files are kept in Debug mode so they can be inspected; otherwise
                            ' each path that exists is deleted.
                            If Not String.IsNullOrWhiteSpace(strIntermediateFile) AndAlso File.Exists(strIntermediateFile) Then File.Delete(strIntermediateFile)
                            If Not String.IsNullOrWhiteSpace(strFinalFileName) AndAlso File.Exists(strFinalFileName) Then File.Delete(strFinalFileName)
                            If Not String.IsNullOrWhiteSpace(strLinkFileName) AndAlso File.Exists(strLinkFileName) Then File.Delete(strLinkFileName)
                        End If

                    Else

                        Dim strTmpRandom As String = ""
                        Dim strIdRemise As String = ""

                        ' Profile id and tag are concatenated into the SQL text, while bank and
                        ' entity are bound. ADO binds ? markers by position, so BANKEMET must be
                        ' appended before VPNAME to match their order in the WHERE clause.
                        strSQL = "SELECT DISTINCT IDREMISE FROM DTSPAYVIR WHERE VIR_TYPE=3 AND STATUS=1008 AND IDPROFIL=" + strProfilId + " AND BANKEMET=? AND VPNAME=? AND RANDOM = " + strRandom
                        objCommand.CommandText = strSQL
                        objCommand.Parameters.Append(objCommand.CreateParameter("BANKEMET", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 256, strIssuingBank))
                        objCommand.Parameters.Append(objCommand.CreateParameter("VPNAME", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 256, strVpName))
                        Dim objTmpRecordset As Recordset = objCommand.Execute()
                        ' The command object is reused for every later statement, so these
                        ' parameters are removed right after use to keep the next statement's
                        ' parameter list empty.
                        objCommand.Parameters.Delete("BANKEMET")
                        objCommand.Parameters.Delete("VPNAME")

                        Try
                        While Not objTmpRecordset.EOF

                            ' Each remittance gets a fresh tag, and m_SetStatusById re-marks only
                            ' that remittance's rows with it. Generation and update then see only
                            ' this remittance.
                            strTmpRandom = objRandom.Next(objRandom.GetHashCode() And Integer.MaxValue).ToString
                            strIdRemise = objTmpRecordset.Fields("IDREMISE").Value.ToString

                            'Set the file as in progress
                            Me.m_SetStatusById(p_objConn, strVpName, strIdRemise, strIssuingBank, strTmpRandom, strProformeName)

                            Dim strIntermediateFile As String
                            strIntermediateFile = Me.m_IntermediateFileGeneration(strIssuingBank, strVpName, strParties, _
                            strProfilId, strViformatcode, strViformatregime, strVisameexecutiondate, strVisamecurrency, strIdRemise, "DB_TO_PAYFILE_VINT", _
                            iVidebittype, strTmpRandom, strFilePrefix, IFmtRun, p_strPayMode)

                            ' Same sequence as the single-file branch, but driven by strTmpRandom
                            ' and the current IDREMISE.
                            If Not String.IsNullOrWhiteSpace(strIntermediateFile) Then
                                Me.m_FinalFileGeneration(strIssuingBank, strViformatproject, strViformatwork, strProformeName, strIntermediateFile, strFinalFileName, _
                                                     strLinkFileName, Me.GetValueProfilEx(Service_Name, Dsn_App, strProformeName, "Vicset", ""), IFmtRun)

                                Me.m_UpdatePayment(p_objConn, strTmpRandom, strVpName, strIssuingBank, strProformeName, strLinkFileName, strFinalFileName, p_strIdJob, _
                                                   strFinalFileBase64Zip, strCorrFileID)

                                myFinalFilePostGeneration.Add(New ExistPostGenData(strIssuingBank, strParties, strProformeName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileID))
                            End If


                            'Delete temporary files
                            If Not Debug Then
                                If Not String.IsNullOrWhiteSpace(strIntermediateFile) AndAlso File.Exists(strIntermediateFile) Then File.Delete(strIntermediateFile)
                                If Not String.IsNullOrWhiteSpace(strFinalFileName) AndAlso File.Exists(strFinalFileName) Then File.Delete(strFinalFileName)
                                If Not String.IsNullOrWhiteSpace(strLinkFileName) AndAlso File.Exists(strLinkFileName) Then File.Delete(strLinkFileName)
                            End If

                            ' Advances to the next remittance only after its files are generated,
                            ' updated and cleaned up.
                            objTmpRecordset.MoveNext()
                        End While

                        Finally
                            ' Runs even when generation throws, so the remittance recordset is
                            ' closed before the exception reaches the outer Catch.
                            objTmpRecordset.Close()
                            objTmpRecordset = Nothing
                        End Try

                    End If

                    If Debug Then
                        Console.WriteLine("Ended the generation of international transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVpName, strIssuingBank, strProformeName, p_strIdJob)
                    End If

                    objRecordset.MoveNext()
                Loop

                ' Closing the main recordset here, before the exits run, leaves the command and
                ' connection free for the DTSPAYGENFILE updates.
                objRecordset.Close()
                objRecordset = Nothing

                ' Each queued file is handled in its own Try, so a failing exit marks only that
                ' file and the loop moves on.
                For Each objFinalFilePostGeneration In myFinalFilePostGeneration
                    Try
                        strResult = Me.m_RunExitsPostGeneration(objFinalFilePostGeneration.BankEmet, objFinalFilePostGeneration.Parties, objFinalFilePostGeneration.ProfilName, objFinalFilePostGeneration.IdJob, objFinalFilePostGeneration.PayMode, objFinalFilePostGeneration.FinalFileBase64Zip, objFinalFilePostGeneration.CorrFileID)
                        ' "NO_EXITPOSTGEN_EXIST" means there is nothing to record. Any other
                        ' result is saved as FILEREFEXT with status 50008.
                        If String.Compare(strResult, "NO_EXITPOSTGEN_EXIST") <> 0 Then
                            Try
                                objCommand.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50008, FILEREFEXT = ? WHERE IDJOB = ? AND IDFIC = ?"
                                objCommand.Parameters.Append(objCommand.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, strResult))
                                objCommand.Parameters.Append(objCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, objFinalFilePostGeneration.IdJob))
                                ' IDFIC is created with size 0, then given precision 16 and scale
                                ' 0. If CorrFileID is not a valid Long, Long.Parse throws, and the
                                ' handler below logs it as Error1.
                                objCommand.Parameters.Append(objCommand.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(objFinalFilePostGeneration.CorrFileID)))
                                objCommand.Parameters(2).NumericScale = 0
                                objCommand.Parameters(2).Precision = 16
                                objCommand.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                                objCommand.Parameters.Delete("FILEREFEXT")
                                objCommand.Parameters.Delete("IDJOB")
                                objCommand.Parameters.Delete("IDFIC")
                            Catch ex As Exception
                                Me.WriteEventLog("DTSPAY", "Error1 running exit post generation for idjob [" + objFinalFilePostGeneration.IdJob + "] : [" + ex.Message + "<!--" + ex.StackTrace + "-->]", 2)
                            Finally
                                ' Clears every parameter, even those left when a statement failed
                                ' midway, so the next file's Append calls start from an empty
                                ' list.
                                Do While objCommand.Parameters.Count > 0
                                    objCommand.Parameters.Delete(0)
                                Loop
                            End Try
                        End If
                    Catch ex As Exception
                        ' Reached when the exit itself throws. Message and stack trace are stored
                        ' as FILEERROR with status 50009, and a failure of that update is only
                        ' logged as Error2.
                        Try
                            objCommand.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50009, FILEERROR = ? WHERE IDJOB = ? AND IDFIC = ?"
                            objCommand.Parameters.Append(objCommand.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, ex.Message + "<!--" + ex.StackTrace + "-->"))
                            objCommand.Parameters.Append(objCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, objFinalFilePostGeneration.IdJob))
                            objCommand.Parameters.Append(objCommand.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(objFinalFilePostGeneration.CorrFileID)))
                            objCommand.Parameters(2).NumericScale = 0
                            objCommand.Parameters(2).Precision = 16
                            objCommand.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                            objCommand.Parameters.Delete("FILEERROR")
                            objCommand.Parameters.Delete("IDJOB")
                            objCommand.Parameters.Delete("IDFIC")
                        Catch ex2 As Exception
                            Me.WriteEventLog("DTSPAY", "Error2 running exit post generation for idjob [" + objFinalFilePostGeneration.IdJob + "] : [" + ex2.Message + "<!--" + ex2.StackTrace + "-->]", 2)
                        Finally
                            Do While objCommand.Parameters.Count > 0
                                objCommand.Parameters.Delete(0)
                            Loop
                        End Try
                    End Try
                    'Delete temporary files
                    If Not Debug Then
                        ' The stored FinalFileBase64Zip value is treated as a path and deleted
                        ' after its exit has run, unless in Debug mode.
                        If Not String.IsNullOrWhiteSpace(objFinalFilePostGeneration.FinalFileBase64Zip) AndAlso File.Exists(objFinalFilePostGeneration.FinalFileBase64Zip) Then File.Delete(objFinalFilePostGeneration.FinalFileBase64Zip)
                    End If
                Next
            Else

                If Debug Then Console.WriteLine("No international transfer pending process found in the database.")

                objRecordset.Close()
                objRecordset = Nothing
                Try
                    Dim strIDFic As String = "0"
                    ' Placeholder rows take non-positive IDFIC values, each one below the current
                    ' minimum. A minimum of -4 gives -5, and no such row, or a NULL minimum, gives
                    ' 0.
                    objCommand.CommandText = "SELECT MIN(IDFIC) AS IDFICMIN FROM DTSPAYGENFILE WHERE IDFIC <= 0"
                    objRecordset = objCommand.Execute()
                    If Not objRecordset.EOF AndAlso Not (objRecordset.Fields("IDFICMIN").Value Is DBNull.Value) Then
                        strIDFic = (CLng(objRecordset.Fields("IDFICMIN").Value) - 1).ToString
                    End If
                    objRecordset.Close()
                    objRecordset = Nothing
                    ' The computed IDFIC is concatenated into the SQL text; FILEDATA, FILEERROR
                    ' and IDJOB are bound in the order of their ? markers.
                    objCommand.CommandText = "INSERT INTO DTSPAYGENFILE (RECDATE,FILEDATA,FILESTATUS,FILEERROR,IDJOB,IDFIC) VALUES ({fn now()},?,50009,?,?," + strIDFic + ")"
                    objCommand.Parameters.Append(objCommand.CreateParameter("FILEDATA", DataTypeEnum.adLongVarBinary, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "NO DATA"))
                    objCommand.Parameters.Append(objCommand.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "No international transfer pending process found in the database."))
                    objCommand.Parameters.Append(objCommand.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    objCommand.Execute(Options:=ExecuteOptionEnum.adExecuteNoRecords)
                    objCommand.Parameters.Delete("FILEDATA")
                    objCommand.Parameters.Delete("FILEERROR")
                    objCommand.Parameters.Delete("IDJOB")
                Catch ex As Exception
                    ' A failure to record the placeholder is only logged. No exception is raised
                    ' for an empty run.
                    Me.WriteEventLog("DTSPAY", "Error3 running generation for idjob [" + p_strIdJob + "] : [" + "No international transfer pending process found in the database." + "][" + ex.Message + "]", 2)
                End Try
            End If

        Catch Ex As Exception

            ' Releases the recordset and command before the error is raised again as a COM
            ' exception tagged [11033].
            Me.FreeDbContext(objRecordset, objCommand, Nothing)

            If Debug Then
                System.Console.WriteLine("[11033]" + Ex.Message + "<!--" + Ex.StackTrace + "-->")
            End If

            ' The first error with WriteStackTrace unset includes the stack trace and sets the
            ' flag; while the flag stays set, later errors carry only the message.
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[11033]" + Ex.Message + "<!--" + Ex.StackTrace + "-->")
            Else
                Me.RaiseComException("[11033]" + Ex.Message)
            End If

        Finally

            ' Drops references to the command, the exit queue and the result strings whether the
            ' run succeeded or failed.
            If Not objCommand Is Nothing Then
                objCommand = Nothing
            End If
            strFinalFileBase64Zip = Nothing
            myFinalFilePostGeneration = Nothing
            strResult = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Gen a Cheque pay file
    ''' </summary>
    ''' <param name="p_objConn">Db Connexion</param>
    ''' <param name="p_strTypeVir">Type of PayFile to generate (DAILY ; PAR ; SER)</param>
    ''' <param name="p_blnCossBatch">Batch flag</param>
    ''' <param name="p_strIdJob">Id of the Batch process</param>
    Private Sub m_GenChqPayFile(ByRef p_objConn As Connection, ByVal p_strTypeVir As String, _
    ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String)

    End Sub

End Class

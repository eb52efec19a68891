' Builds payment files from pending funds-transfer rows, then runs a configured post-generation
' script for each file and records the outcome in DTSPAYGENFILE. m_GenVtsPayFile walks the groups
' returned by the first-regroupment query and checks each group's profile variables. It marks the
' rows, produces intermediate and final files, and queues one ExistPostGenData per produced file;
' the queued scripts run only after every group has been processed. m_RunExitsPostGeneration finds
' a script path and argument template in the EXITSPOSTGEN transcoding table, fills the
' placeholders and returns what m_RunPowershellScript yields, or the marker
' "NO_EXITPOSTGEN_EXIST". RelaunchExitsPostGeneration repeats that step for one file on a command
' owned by the caller. Both callers set FILESTATUS 50008 with the returned reference when the
' script runs, or 50009 with the error text when it fails, and delete the final file unless Debug
' is set.
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.IO
Imports EASYTRANSLib
Imports TRANSCODAGELib

Imports CFTOOLSLib
Imports Sage.fcs.client
Imports CFFMTMODLib
Imports System.Collections.Generic
Imports System.Linq
Imports FIPARSEXTLib
Imports System.Threading
Imports System.Data.OleDb
Imports Microsoft.Win32
Partial Public Class ImplCONSTITUTE
    Inherits BASE

    ''' <summary>
    ''' Reruns the post-generation exit for one already generated file. p_oCmd belongs to the
    ''' caller, so every parameter appended here is removed again before returning. The caller's
    ''' parameter list comes back unchanged whichever branch fails. Nothing is rethrown: every
    ''' failure ends as a 50009 row or an event-log entry.
    ''' </summary>
    Public Sub RelaunchExitsPostGeneration(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String, ByVal p_strIdJob As String, ByVal p_strPayMode As String, ByVal p_strFinalFileBase64Zip As String, ByVal p_strCorrFileId As String, ByRef p_oCmd As Command)


        Dim l_strExitPostGenPath As String = ""

        Try

            ' Any exception raised inside m_RunExitsPostGeneration lands in the outer Catch below,
            ' which records status 50009 instead of 50008.
            l_strExitPostGenPath = m_RunExitsPostGeneration(p_strBank, p_strParties, p_strProfile, p_strIdJob, p_strPayMode, p_strFinalFileBase64Zip, p_strCorrFileId)

            ' Only the exact marker string skips the update. An empty string, which the exit
            ' returns when the translation value is blank, is stored as FILEREFEXT with status
            ' 50008.
            If String.Compare(l_strExitPostGenPath, "NO_EXITPOSTGEN_EXIST") <> 0 Then
                ' Snapshot of the parameter count so the Finally loop removes only what this block
                ' appended, even if an Append or Execute fails partway.
                Dim l_intParamCount As Integer = p_oCmd.Parameters.Count
                Try

                    ' ADO binds the "?" placeholders by position, so the three Appends must stay
                    ' in the order FILEREFEXT, IDJOB, IDFIC.
                    p_oCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50008, FILEREFEXT = ? WHERE IDJOB = ? AND IDFIC = ?"
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, l_strExitPostGenPath))
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    ' Long.Parse throws on an empty or non-numeric file id, for example "42a".
                    ' That exception is caught by the Catch just below and only logged, so the row
                    ' keeps its previous status.
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(p_strCorrFileId)))
                    ' Index 2 is IDFIC only when the command arrives with no parameters, since it
                    ' is then the third one appended. Scale 0 and precision 16 declare it as a
                    ' whole number of up to 16 digits, because the size given at creation is 0.
                    p_oCmd.Parameters(2).NumericScale = 0
                    p_oCmd.Parameters(2).Precision = 16
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    ' On success the named deletes empty the list, so the Finally loop then finds
                    ' nothing to remove.
                    p_oCmd.Parameters.Delete("FILEREFEXT")
                    p_oCmd.Parameters.Delete("IDJOB")
                    p_oCmd.Parameters.Delete("IDFIC")
                Catch ex As Exception
                    ' A failure to record the success status is written to the event log with type
                    ' 2 and not rethrown.
                    WriteEventLog("DTSPAY", "Error1 running relaunch exit post generation for idjob [" & p_strIdJob & "] : [" & ex.Message & "<!--" & ex.StackTrace & "-->]", 2)
                Finally
                    ' Deletes from the end until the count is back at the snapshot. For example,
                    ' with a snapshot of 0 and a failure after two Appends, index 1 is deleted and
                    ' then index 0.
                    While p_oCmd.Parameters.Count > l_intParamCount
                        p_oCmd.Parameters.Delete(p_oCmd.Parameters.Count - 1)
                    End While
                End Try
            End If

        Catch ex As Exception
            ' The exit itself failed: the same command is reused to mark the file as failed, with
            ' its own parameter snapshot.
            Dim l_intParamCount As Integer = p_oCmd.Parameters.Count
            Try

                p_oCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50009, FILEERROR = ? WHERE IDJOB = ? AND IDFIC = ?"
                ' The error text is the message followed by the stack trace inside "<!--" and
                ' "-->". Declaring it as adLongVarChar with size Integer.MaxValue keeps the
                ' parameter definition from limiting its length.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, ex.Message & "<!--" & ex.StackTrace & "-->"))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(p_strCorrFileId)))
                p_oCmd.Parameters(2).NumericScale = 0
                p_oCmd.Parameters(2).Precision = 16
                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                p_oCmd.Parameters.Delete("FILEERROR")
                p_oCmd.Parameters.Delete("IDJOB")
                p_oCmd.Parameters.Delete("IDFIC")
            Catch ex2 As Exception
                ' If even the failure status cannot be written, the only trace left is this
                ' event-log entry.
                WriteEventLog("DTSPAY", "Error2 running relaunch exit post generation for idjob [" & p_strIdJob & "] : [" & ex2.Message & "<!--" & ex2.StackTrace & "-->]", 2)
            Finally
                While p_oCmd.Parameters.Count > l_intParamCount
                    p_oCmd.Parameters.Delete(p_oCmd.Parameters.Count - 1)
                End While
            End Try
        End Try

        ' The parameter is a file path, not file content: it is tested with File.Exists and
        ' deleted here, and the same path text replaced $filedata$ in the script arguments. It is
        ' removed whether the exit succeeded or not, and kept only in Debug for inspection.
        If Debug = False Then
            If Not String.IsNullOrWhiteSpace(p_strFinalFileBase64Zip) Then
                If System.IO.File.Exists(p_strFinalFileBase64Zip) Then
                    System.IO.File.Delete(p_strFinalFileBase64Zip)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the marker "NO_EXITPOSTGEN_EXIST" when the EXITSPOSTGEN table is missing or its
    ''' value does not split into exactly two parts. Returns "" when the translation value is blank,
    ''' and otherwise the result of m_RunPowershellScript. Errors are raised as COM exceptions with
    ''' code [2035].
    ''' </summary>
    Private Function m_RunExitsPostGeneration(ByVal p_strBank As String, ByVal p_strParties As String, ByVal p_strProfile As String, ByVal p_strIdJob As String, ByVal p_strPayMode As String, ByVal p_strFinalFileBase64Zip As String, ByVal p_strCorrFileId As String) As String

        Dim l_objTranscodage As CTranscodage = Nothing
        l_objTranscodage = New CTranscodage
        Dim l_strTrscdgEntryVal As String = ""
        Dim l_strTrscdgRetVal As String = ""
        Dim l_strResult As String = ""

        ' Starting from "" makes a blank translation value end as an empty result, not as the
        ' marker.
        m_RunExitsPostGeneration = ""

        Try
            ' The transcoding tables are read through the Dsn_Fi connection string.
            l_objTranscodage.Open(Dsn_Fi)

            'CHECK IF TRANSCODE EXITSPOSTGEN EXIST
            If l_objTranscodage.TableExists("EXITSPOSTGEN") > 0 Then
                '''''''''''''''Search in EXITSPOSTGEN''''''''''''''
                If String.Compare(p_strPayMode, "CENTRAL") = 0 Then
                    ' Builds the lookup key. In CENTRAL mode the parties part is the wildcard "*":
                    ' bank "BANKA" and profile "PROF1" give "BANKA|*|PROF1". In other modes
                    ' parties "CLIENT1" gives "BANKA|CLIENT1|PROF1".
                    l_strTrscdgEntryVal = p_strBank & "|*|" & p_strProfile
                Else
                    l_strTrscdgEntryVal = p_strBank & "|" & p_strParties & "|" & p_strProfile
                End If
                ' The translated value is expected as "scriptPath|argumentTemplate".
                l_strTrscdgRetVal = l_objTranscodage.translate("EXITSPOSTGEN", l_strTrscdgEntryVal)

                '''''''''''Translation result retrieved''''''''''
                If Not String.IsNullOrWhiteSpace(l_strTrscdgRetVal) Then
                    ' Split cuts at every pipe. "exit.ps1|-name $filename$" gives two parts, but a
                    ' template that itself contains "|" gives three or more and is handled as a
                    ' missing configuration.
                    Dim l_tabResvalues As String() = l_strTrscdgRetVal.Split("|"c)
                    If l_tabResvalues.Length = 2 Then
                        Dim l_strIFMTRunPath As String = ""
                        Dim l_strPSScriptPath As String = ""
                        ' A script path that already exists as given is used directly. Any other
                        ' path is taken as relative to the "Tasks" folder under the install path
                        ' read from the registry.
                        If System.IO.File.Exists(l_tabResvalues(0)) Then
                            l_strPSScriptPath = l_tabResvalues(0)
                        Else
                            ' If the key or its INSTALLPATH value is absent, the path stays empty
                            ' or ToString fails. Either way the Substring below throws, and the
                            ' lookup ends with the [2035] error.
                            Dim l_objKeyLM As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")
                            If Not (l_objKeyLM Is Nothing) Then
                                l_strIFMTRunPath = l_objKeyLM.GetValue("INSTALLPATH").ToString()
                                l_objKeyLM.Close()
                            End If
                            ' Ensures a trailing backslash. "C:\App" becomes "C:\App\", and the
                            ' script path becomes "C:\App\Tasks\exit.ps1".
                            If String.Compare(l_strIFMTRunPath.Substring(l_strIFMTRunPath.Length - 1, 1), "\") <> 0 Then
                                l_strIFMTRunPath = l_strIFMTRunPath & "\"
                            End If
                            l_strPSScriptPath = l_strIFMTRunPath & "Tasks\" & l_tabResvalues(0)
                        End If

                        'Replace placeholders for args
                        '$filename$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$filename$", If(String.IsNullOrWhiteSpace(p_strIdJob), ("[" & p_strBank & "][" & p_strProfile & "]file" & p_strCorrFileId & ".pay").Replace(" ", ""), ("[" & p_strBank & "][" & p_strProfile & "][" & p_strIdJob & "]" & p_strCorrFileId & ".pay").Replace(" ", "")))
                        '$reference$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$reference$", p_strIdJob & "(" & p_strCorrFileId & ")")
                        '$filedata$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$filedata$", p_strFinalFileBase64Zip)
                        '$bicbank$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$bicbank$", p_strBank)
                        '$profilpay$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$profilpay$", p_strProfile)
                        '$parties$
                        l_tabResvalues(1) = l_tabResvalues(1).Replace("$parties$", If(String.Compare(p_strPayMode, "CENTRAL") = 0, "*", p_strParties))
                        '' WP1575 - Ajout du contexte d'execution de traitement exit postGeneration
                        l_tabResvalues(1) = l_tabResvalues(1) & " -workgroup " & Chr(34) & Work_Group & Chr(34)

                        ' The placeholders above have already been filled. With bank "BANK A",
                        ' profile "P1", job "J7" and file id "42", $filename$ is
                        ' "[BANKA][P1][J7]42.pay" with spaces removed, or "[BANKA][P1]file42.pay"
                        ' when there is no job id. $reference$ is "J7(42)", and $parties$ is "*"
                        ' in CENTRAL mode. A quoted -workgroup argument is always appended last.
                        ' Whatever the script run returns becomes this method's result.
                        l_strResult = m_RunPowershellScript(l_strPSScriptPath, l_tabResvalues(1))
                    Else
                        If Debug Then
                            ' The console message is shown only in Debug mode. The marker is
                            ' returned in every mode, so callers skip the status update.
                            Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' wrong output value [{0}] for input value [{1}].", l_strTrscdgRetVal, l_strTrscdgEntryVal)
                        End If
                        l_strResult = "NO_EXITPOSTGEN_EXIST"
                    End If
                End If
            Else
                If Debug Then
                    Console.WriteLine("Transcodage Table 'EXITSPOSTGEN' does not exist.")
                End If
                ' A missing table is treated like a missing entry: callers get the marker and
                ' leave DTSPAYGENFILE untouched.
                l_strResult = "NO_EXITPOSTGEN_EXIST"
            End If

            m_RunExitsPostGeneration = l_strResult
            Return m_RunExitsPostGeneration
        Catch ex As Exception
            ' WriteStackTrace is shared instance state. Only the first handler to find it False
            ' adds the stack trace and sets it; later handlers that check the flag add only the
            ' message.
            If WriteStackTrace = False Then
                WriteStackTrace = True

                RaiseComException("[2035]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2035]" & ex.Message)
            End If
        Finally
            ' Drops the references to the transcoding object and the key; nothing else is released
            ' here.
            l_objTranscodage = Nothing
            l_strTrscdgEntryVal = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Generates payment files for every pending group the first-regroupment query returns, then
    ''' runs the post-generation exits for the files produced. When there are no pending groups it
    ''' inserts a failed DTSPAYGENFILE row for the job instead. Errors are raised with code [11025].
    ''' </summary>
    Private Sub m_GenVtsPayFile(ByRef p_objConn As Connection, ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String, ByRef IFmtRun As CFFmtRun, ByVal p_strPayMode As String)

        Dim l_strSQLQuery As String = ""
        ' This command is private to the method and is reused for every query and update below, so
        ' each use first replaces CommandText.
        Dim l_cmdVir As New Command
        Dim l_rstVir As Recordset = Nothing
        Dim l_rstVirPerReference As Recordset = Nothing
        Dim l_rnd As New Random()
        Dim l_strRandom As String = ""
        Dim l_strIdProfil As String
        Dim l_strProforme As String
        Dim l_strVPName As String
        Dim l_strBankEmet As String
        Dim l_strPayeur As String
        Dim l_strIdBatch As String
        Dim l_strFic As String
        Dim l_strCorrFileId As String
        Dim l_strFicFinal As String = ""
        Dim l_strExitPostGenPath As String
        Dim l_strFicExt As String = ""
        Dim l_strTargetFile As String = Nothing
        Dim l_strClearing As String
        Dim l_lstExitPostGenData As New List(Of ExistPostGenData)
        Dim l_objExitPostGenData As ExistPostGenData = Nothing

        Try

            InitCommand(l_cmdVir, True)

            ' Raises the timeout to at least 300 seconds. 30 becomes 300, while a configured 600
            ' is kept.
            If (l_cmdVir.CommandTimeout <= 300) Then
                l_cmdVir.CommandTimeout = 300
            End If

            l_cmdVir.ActiveConnection = p_objConn

            ' The payer stays "" for any pay mode other than PAYOR, PAYEE or APPLICANT, for
            ' example CENTRAL, because only those three assign it inside the loop.
            l_strPayeur = ""
            l_strCorrFileId = ""

            'THE ACTION OF FIRST REGROUPMENT IS CONSIDERED AS ""NOT GROUPED""
            '""""""""""""""""""'''COSS'''""""""""""""""""""""""
            'if filegen coss then regroupment shouldn't be done : case of irish bank 
            '*********************************************************************************************
            l_strSQLQuery = Me.m_GetSqlFirstRegroupment(1, p_strPayMode, p_blnCossBatch, p_strIdJob)

            ' Each row of this query is one group, identified by entity, issuing bank and profile,
            ' and is processed once in the loop below.
            l_cmdVir.CommandText = l_strSQLQuery
            l_rstVir = l_cmdVir.Execute()

            ' An empty result takes the Else branch at the end, which records a failed file row
            ' instead of generating anything.
            If Not l_rstVir.EOF Then

                While Not l_rstVir.EOF

                    ' Picks a random tag for the group. The mask clears the sign bit so Next never
                    ' receives a negative bound, and the result lies between 0 and that bound.
                    ' m_SetStatus marks the group's rows with this tag, and later queries and
                    ' updates select them by it. Two groups may still draw the same value.
                    Dim l_rand As Integer = l_rnd.Next(l_rnd.GetHashCode() And Integer.MaxValue)

                    l_strRandom = l_rand.ToString()

                    ' IDPROFIL is not trimmed, because it is placed unquoted into SQL as a number
                    ' further down.
                    l_strIdProfil = l_rstVir.Fields("IDPROFIL").Value.ToString()
                    l_strProforme = l_rstVir.Fields("PROFORMNAME").Value.ToString().Trim()
                    l_strBankEmet = l_rstVir.Fields("BANKEMET").Value.ToString().Trim()
                    l_strVPName = l_rstVir.Fields("VPNAME").Value.ToString().Trim()

                    ' The payer column depends on the mode: PAYOR reads PAYEUR, PAYEE reads PAYE,
                    ' APPLICANT reads DONORDRE.
                    If String.Compare(p_strPayMode, "PAYOR") = 0 Then
                        l_strPayeur = l_rstVir.Fields("PAYEUR").Value.ToString().Trim()
                    ElseIf String.Compare(p_strPayMode, "PAYEE") = 0 Then
                        l_strPayeur = l_rstVir.Fields("PAYE").Value.ToString().Trim()
                    ElseIf String.Compare(p_strPayMode, "APPLICANT") = 0 Then
                        l_strPayeur = l_rstVir.Fields("DONORDRE").Value.ToString().Trim()
                    End If

                    '******************************************************************************************************************************************************************
                    '''Mng COSS -BEGIN- 
                    '******************************************************************************************************************************************************************
                    '''''''''''''''If NOT COSS beneficiary........
                    If Not p_blnCossBatch Then
                        ' For a COSS batch the batch id is left empty, so rows are not separated
                        ' by batch.
                        l_strIdBatch = l_rstVir.Fields("IDBATCH").Value.ToString().Trim()
                    Else
                        l_strIdBatch = ""
                    End If
                    '******************************************************************************************************************************************************************

                    If Debug Then Console.WriteLine("Starting to generate funds transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", l_strVPName, l_strBankEmet, l_strProforme, p_strIdJob)

                    ' Names the clearing context. With job "J7" and profile id "12" it is
                    ' "vts_J7_12"; without a job id it uses bank and entity, for example
                    ' "vts_BANKA_ENT1".
                    If Not String.IsNullOrWhiteSpace(p_strIdJob) Then
                        l_strClearing = "vts_" & p_strIdJob & "_" & l_strIdProfil
                    Else
                        l_strClearing = "vts_" & l_strBankEmet & "_" & l_strVPName
                    End If

                    '''''''''Check variables
                    '''''''''Vttype
                    Dim l_intVttype As Integer = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vttype", -1)
                    ' A missing Vttype returns the default -1. Raising here, or in any check
                    ' below, aborts the whole method through the outer Catch. The queued
                    ' post-generation exits for groups already finished then never run, because
                    ' that loop comes after all groups.
                    If l_intVttype = -1 Then
                        RaiseComException("Variable 'Vttype' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If

                    '''''''''Vtformatwork
                    Dim l_strVtformatwork As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtformatwork", "")
                    ' The three format settings and the regime are required; a blank value stops
                    ' generation.
                    If String.IsNullOrWhiteSpace(l_strVtformatwork) Then
                        RaiseComException("Variable 'Vtformatwork' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If
                    '''''''''Vtformatproject
                    Dim l_strVtformatproject As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtformatproject", "")
                    If String.IsNullOrWhiteSpace(l_strVtformatproject) Then
                        RaiseComException("Variable 'Vtformatproject' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If
                    '''''''''Vtformatcode
                    Dim l_strVtformatcode As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtformatcode", "")
                    If String.IsNullOrWhiteSpace(l_strVtformatcode) Then
                        RaiseComException("Variable 'Vtformatcode' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If
                    '''''''''Vtformatregime
                    Dim l_strVtformatregime As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtformatregime", "")
                    If String.IsNullOrWhiteSpace(l_strVtformatregime) Then
                        RaiseComException("Variable 'Vtformatregime' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If
                    '''''''''Vtsameexecutiondate
                    Dim l_strVtsameexecutiondate As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtsameexecutiondate", "NO")
                    '''''''''Vtsamecurrency
                    Dim l_strVtsamecurrency As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtsamecurrency", "NO")
                    '''''''''Vtdebittype
                    Dim l_intVtdebittype As Integer = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtdebittype", 0)
                    '''''''''Vtmakemultiremittancefile
                    Dim l_strVtmakemultiremittancefile As String = Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtmakemultiremittancefile", "")
                    ' Must be non-empty. Only the exact value "YES" produces one file for the
                    ' whole group; any other value produces one file per remittance (IDREMISE)
                    ' below.
                    If String.IsNullOrWhiteSpace(l_strVtmakemultiremittancefile) Then
                        RaiseComException("Variable 'Vtmakemultiremittancefile' of profile '" & l_strProforme & "' is invalid; Cannot generate the payments pending.")
                    End If

                    'PHILGRDTS-835, set status to 1
                    Me.m_SetStatus(1, p_objConn, l_strVPName, l_strIdProfil, l_strBankEmet, l_strProforme, l_strRandom, l_strIdBatch, p_strIdJob, l_strPayeur, p_strPayMode)

                    If l_strVtmakemultiremittancefile = "YES" Then

                        ' Vttype 0 selects the domestic mapping DB_TO_PAYFILE_DOM; any other valid
                        ' value selects DB_TO_PAYFILE_INT. The empty remittance argument means the
                        ' whole group.
                        If l_intVttype = 0 Then
                            l_strFic = Me.m_IntermediateFileGeneration(l_strBankEmet, l_strVPName, l_strPayeur, l_strIdProfil, l_strVtformatcode, l_strVtformatregime, l_strVtsameexecutiondate, l_strVtsamecurrency, "", "DB_TO_PAYFILE_DOM", l_intVtdebittype, l_strRandom, l_strClearing, IFmtRun, p_strPayMode)
                        Else
                            l_strFic = Me.m_IntermediateFileGeneration(l_strBankEmet, l_strVPName, l_strPayeur, l_strIdProfil, l_strVtformatcode, l_strVtformatregime, l_strVtsameexecutiondate, l_strVtsamecurrency, "", "DB_TO_PAYFILE_INT", l_intVtdebittype, l_strRandom, l_strClearing, IFmtRun, p_strPayMode)
                        End If
                        ' A blank intermediate file name means nothing was produced. No final file
                        ' and no post-generation entry are created for it.
                        If Not String.IsNullOrWhiteSpace(l_strFic) Then
                            'call final file generation 
                            Me.m_FinalFileGeneration(l_strBankEmet, l_strVtformatproject, l_strVtformatwork, l_strProforme, l_strFic, l_strFicFinal, l_strFicExt, Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtcset", ""), IFmtRun)
                            ' l_strTargetFile and l_strCorrFileId are passed here and then stored
                            ' in the queue entry, so the values they hold after this call are the
                            ' ones the exit receives.
                            Me.m_UpdatePayment(p_objConn, l_strRandom, l_strVPName, l_strBankEmet, l_strProforme, l_strFicExt, l_strFicFinal, p_strIdJob, l_strTargetFile, l_strCorrFileId)
                            ' The target file path is stored as the entry's FinalFileBase64Zip,
                            ' and that path is what the exit later receives and deletes.
                            l_lstExitPostGenData.Add(New ExistPostGenData(l_strBankEmet, l_strPayeur, l_strProforme, p_strIdJob, p_strPayMode, l_strTargetFile, l_strCorrFileId))
                        End If
                        ' Temporary files are removed only outside Debug: the intermediate file,
                        ' the final file and the extension file.
                        If Debug = False Then
                            If Not String.IsNullOrWhiteSpace(l_strFic) Then
                                If System.IO.File.Exists(l_strFic) Then
                                    System.IO.File.Delete(l_strFic)
                                End If
                            End If

                            If Not String.IsNullOrWhiteSpace(l_strFicFinal) Then
                                If System.IO.File.Exists(l_strFicFinal) Then
                                    System.IO.File.Delete(l_strFicFinal)
                                End If
                            End If
                            If Not String.IsNullOrWhiteSpace(l_strFicExt) Then
                                If System.IO.File.Exists(l_strFicExt) Then
                                    System.IO.File.Delete(l_strFicExt)
                                End If
                            End If
                        End If
                    Else

                        Dim l_strRandomPerReference As String = ""
                        Dim l_strIdRemise As String = ""

                        ' Lists the distinct remittances among this group's rows: VIR_TYPE 1,
                        ' STATUS 1008, and the group's tag. Text values have single quotes
                        ' doubled, and IDPROFIL and RANDOM are inserted unquoted as numbers.
                        l_strSQLQuery = "SELECT DISTINCT IDREMISE FROM DTSPAYVIR WHERE VIR_TYPE=1 AND STATUS=1008" & " AND IDPROFIL=" & l_strIdProfil & " AND BANKEMET='" & l_strBankEmet.Replace("'", "''") & "' AND VPNAME='" & l_strVPName.Replace("'", "''") & "' AND RANDOM = " & l_strRandom

                        l_cmdVir.CommandText = l_strSQLQuery
                        '''''''''''''''''''''VirementTransfer generation
                        l_rstVirPerReference = l_cmdVir.Execute()

                        While Not l_rstVirPerReference.EOF

                            ' Each remittance gets its own tag. m_SetStatusById re-marks that
                            ' remittance's rows with it, so generation and m_UpdatePayment touch
                            ' only those rows.
                            l_rand = l_rnd.Next(l_rnd.GetHashCode() And Integer.MaxValue)

                            l_strRandomPerReference = l_rand.ToString()
                            l_strIdRemise = l_rstVirPerReference.Fields("IDREMISE").Value.ToString()

                            'PHILGRDTS-835, update status procesing before execute payment
                            Me.m_SetStatusById(p_objConn, l_strVPName, l_strIdRemise, l_strBankEmet, l_strRandomPerReference, l_strProforme)

                            If l_intVttype = 0 Then
                                l_strFic = Me.m_IntermediateFileGeneration(l_strBankEmet, l_strVPName, l_strPayeur, l_strIdProfil, l_strVtformatcode, l_strVtformatregime, l_strVtsameexecutiondate, l_strVtsamecurrency, l_strIdRemise, "DB_TO_PAYFILE_DOM", l_intVtdebittype, l_strRandomPerReference, l_strClearing, IFmtRun, p_strPayMode)
                            Else
                                l_strFic = Me.m_IntermediateFileGeneration(l_strBankEmet, l_strVPName, l_strPayeur, l_strIdProfil, l_strVtformatcode, l_strVtformatregime, l_strVtsameexecutiondate, l_strVtsamecurrency, l_strIdRemise, "DB_TO_PAYFILE_INT", l_intVtdebittype, l_strRandomPerReference, l_strClearing, IFmtRun, p_strPayMode)
                            End If

                            ' As in the whole-group branch, a file is finalized and queued for its
                            ' exit only if the intermediate file exists.
                            If Not String.IsNullOrWhiteSpace(l_strFic) Then
                                'call final file generation 
                                Me.m_FinalFileGeneration(l_strBankEmet, l_strVtformatproject, l_strVtformatwork, l_strProforme, l_strFic, l_strFicFinal, l_strFicExt, Me.GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strProforme, "Vtcset", ""), IFmtRun)
                                Me.m_UpdatePayment(p_objConn, l_strRandomPerReference, l_strVPName, l_strBankEmet, l_strProforme, l_strFicExt, l_strFicFinal, p_strIdJob, l_strTargetFile, l_strCorrFileId)
                                l_lstExitPostGenData.Add(New ExistPostGenData(l_strBankEmet, l_strPayeur, l_strProforme, p_strIdJob, p_strPayMode, l_strTargetFile, l_strCorrFileId))
                            End If
                            If Debug = False Then
                                If Not String.IsNullOrWhiteSpace(l_strFic) Then
                                    If System.IO.File.Exists(l_strFic) Then
                                        System.IO.File.Delete(l_strFic)
                                    End If
                                End If

                                If Not String.IsNullOrWhiteSpace(l_strFicFinal) Then
                                    If System.IO.File.Exists(l_strFicFinal) Then
                                        System.IO.File.Delete(l_strFicFinal)
                                    End If
                                End If

                                If Not String.IsNullOrWhiteSpace(l_strFicExt) Then
                                    If System.IO.File.Exists(l_strFicExt) Then
                                        System.IO.File.Delete(l_strFicExt)
                                    End If
                                End If
                            End If
                            ' The per-remittance recordset is closed only after all its rows have
                            ' been handled; the outer Catch closes it if an error occurs first.
                            l_rstVirPerReference.MoveNext()
                        End While
                        l_rstVirPerReference.Close()
                        l_rstVirPerReference = Nothing
                    End If
                    If Debug Then
                        Console.WriteLine("Ended the generation of funds transfers for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", l_strVPName, l_strBankEmet, l_strProforme, p_strIdJob)
                    End If
                    l_rstVir.MoveNext()
                End While
                ' Generation for all groups is finished before any exit runs, so a script failure
                ' cannot interrupt generation.
                l_rstVir.Close()
                l_rstVir = Nothing
                ' Each queued file is handled on its own. A failure records 50009 for that file
                ' only, and the loop continues with the next one.
                For Each l_objExitPostGenData In l_lstExitPostGenData
                    Try
                        l_strExitPostGenPath = m_RunExitsPostGeneration(l_objExitPostGenData.BankEmet, l_objExitPostGenData.Parties, l_objExitPostGenData.ProfilName, l_objExitPostGenData.IdJob, l_objExitPostGenData.PayMode, l_objExitPostGenData.FinalFileBase64Zip, l_objExitPostGenData.CorrFileID)

                        If String.Compare(l_strExitPostGenPath, "NO_EXITPOSTGEN_EXIST") <> 0 Then
                            ' Same parameter snapshot and Finally cleanup as in
                            ' RelaunchExitsPostGeneration, so the shared command is clean for the
                            ' next entry.
                            Dim l_intParamCount As Integer = l_cmdVir.Parameters.Count
                            Try
                                ' Parameters bind by position, in the order FILEREFEXT, IDJOB,
                                ' IDFIC.
                                l_cmdVir.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50008, FILEREFEXT = ? WHERE IDJOB = ? AND IDFIC = ?"
                                l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, l_strExitPostGenPath))
                                l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, l_objExitPostGenData.IdJob))
                                l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(l_objExitPostGenData.CorrFileID)))
                                l_cmdVir.Parameters(2).NumericScale = 0
                                l_cmdVir.Parameters(2).Precision = 16
                                l_cmdVir.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                                l_cmdVir.Parameters.Delete("FILEREFEXT")
                                l_cmdVir.Parameters.Delete("IDJOB")
                                l_cmdVir.Parameters.Delete("IDFIC")
                            Catch ex As Exception
                                ' A failure to store the success status is only logged; the loop
                                ' goes on.
                                WriteEventLog("DTSPAY", "Error1 running exit post generation for idjob [" & l_objExitPostGenData.IdJob & "] : [" & ex.Message & "<!--" & ex.StackTrace & "-->]", 2)
                            Finally
                                While l_cmdVir.Parameters.Count > l_intParamCount
                                    l_cmdVir.Parameters.Delete(l_cmdVir.Parameters.Count - 1)
                                End While
                            End Try

                        End If
                    Catch ex As Exception
                        ' The exit raised an error: the file is marked 50009 with the message and
                        ' stack trace.
                        Dim l_intParamCount As Integer = l_cmdVir.Parameters.Count
                        Try
                            ' Same positional binding: FILEERROR, IDJOB, IDFIC.
                            l_cmdVir.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50009, FILEERROR = ? WHERE IDJOB = ? AND IDFIC = ?"
                            l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, ex.Message & "<!--" & ex.StackTrace & "-->"))
                            l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, l_objExitPostGenData.IdJob))
                            l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(l_objExitPostGenData.CorrFileID)))
                            l_cmdVir.Parameters(2).NumericScale = 0
                            l_cmdVir.Parameters(2).Precision = 16
                            l_cmdVir.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                            l_cmdVir.Parameters.Delete("FILEERROR")
                            l_cmdVir.Parameters.Delete("IDJOB")
                            l_cmdVir.Parameters.Delete("IDFIC")
                        Catch ex2 As Exception
                            WriteEventLog("DTSPAY", "Error2 running exit post generation for idjob [" & l_objExitPostGenData.IdJob & "] : [" & ex2.Message & "<!--" & ex2.StackTrace & "-->]", 2)
                        Finally
                            While l_cmdVir.Parameters.Count > l_intParamCount
                                l_cmdVir.Parameters.Delete(l_cmdVir.Parameters.Count - 1)
                            End While
                        End Try
                    End Try

                    ' The final file is deleted after its exit has run, whatever the outcome,
                    ' unless Debug is set.
                    If Debug = False Then
                        If Not String.IsNullOrWhiteSpace(l_objExitPostGenData.FinalFileBase64Zip) Then
                            If System.IO.File.Exists(l_objExitPostGenData.FinalFileBase64Zip) Then
                                System.IO.File.Delete(l_objExitPostGenData.FinalFileBase64Zip)
                            End If
                        End If
                    End If

                Next
            Else
                If Debug Then
                    Console.WriteLine("No funds transfer pending process found in the database.")
                End If
                ' The first recordset is closed before the command is reused for the queries
                ' below.
                l_rstVir.Close()
                l_rstVir = Nothing
                Try

                    Dim l_strFICMIN As String = "0"

                    ' Derives an id for the failure row. The smallest IDFIC that is zero or less,
                    ' minus one, is used: with 0 and -3 present, -3 gives -4. With no such rows
                    ' MIN returns NULL and the id stays "0". Each empty run thus gets a new
                    ' non-positive id.
                    l_cmdVir.CommandText = "SELECT MIN(IDFIC) AS IDFICMIN FROM DTSPAYGENFILE WHERE IDFIC <= 0"
                    l_rstVir = l_cmdVir.Execute

                    If Not l_rstVir.EOF Then
                        If l_rstVir.Fields("IDFICMIN").Value IsNot DBNull.Value Then
                            l_strFICMIN = (CLng(l_rstVir.Fields("IDFICMIN").Value) - 1).ToString()
                        End If
                    End If
                    l_rstVir.Close()
                    l_rstVir = Nothing

                    ' {fn now()} is the ODBC escape for the current timestamp. The computed IDFIC
                    ' is concatenated into the SQL, and the other values bind by position as
                    ' FILEDATA, FILEERROR, IDJOB.
                    l_cmdVir.CommandText = "INSERT INTO DTSPAYGENFILE (RECDATE,FILEDATA,FILESTATUS,FILEERROR,IDJOB,IDFIC) VALUES ({fn now()},?,50009,?,?," & l_strFICMIN & ")"
                    ' FILEDATA is declared as long binary but receives the fixed text "NO DATA".
                    l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("FILEDATA", DataTypeEnum.adLongVarBinary, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "NO DATA"))
                    l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "No funds transfer pending process found in the database."))
                    l_cmdVir.Parameters.Append(l_cmdVir.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    l_cmdVir.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    l_cmdVir.Parameters.Delete("FILEDATA")
                    l_cmdVir.Parameters.Delete("FILEERROR")
                    l_cmdVir.Parameters.Delete("IDJOB")
                Catch ex As Exception
                    ' A failure to write the failure row is only logged, with the label Error3.
                    WriteEventLog("DTSPAY", "Error3 running generation for idjob [" & p_strIdJob & "] : [No funds transfer pending process found in the database.][" & ex.Message & "]", 2)
                End Try
            End If

        Catch ex As Exception

            ' Closes the per-remittance recordset only if its State has the open bit set; the main
            ' recordset and the command are left to FreeDbContext.
            If l_rstVirPerReference IsNot Nothing Then
                If (l_rstVirPerReference.State And ObjectStateEnum.adStateOpen) <> 0 Then
                    l_rstVirPerReference.Close()
                End If
                l_rstVirPerReference = Nothing
            End If
            FreeDbContext(l_rstVir, l_cmdVir, Nothing, 0)

            ' In Debug the error is also printed with its stack trace before being raised.
            If Debug = True Then

                Console.WriteLine("[11025]" & ex.Message & "<!--" & ex.StackTrace & "-->")

            End If

            ' Same WriteStackTrace pattern as in m_RunExitsPostGeneration, here with code [11025].
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11025]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11025]" & ex.Message)
            End If

        Finally

            ' Drops the command reference and the local queue so none of them outlives the call.
            If Not l_cmdVir Is Nothing Then
                l_cmdVir = Nothing
            End If

            l_strTargetFile = Nothing
            l_lstExitPostGenData = Nothing
            l_strExitPostGenPath = Nothing

        End Try

    End Sub

End Class

' Builds direct-debit payment files for a job and routes a transfer-type string to the matching
' generator. ImplGeneratePayFile opens two connections from Dsn_Fi, checks the job's PAYMODE,
' opens a CFFmtRun session and calls one generator; four of the six get the formatter and pay
' mode. m_GenPrelevPayFile walks the grouping rows, reads the profile settings, tags rows with a
' random value, builds intermediate and final files per group or per remittance, updates the
' payments and queues one entry per produced file. After that loop it runs the post-generation
' exits for the queue in order and writes each outcome to DTSPAYGENFILE. If nothing is pending, it
' inserts a placeholder DTSPAYGENFILE row instead.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.IO
Imports CFFMTMODLib
Imports SevenZip
Imports DTSSYNCDATA.Services

Partial Public Class ImplCONSTITUTE
    Inherits BASE

    ''' <summary>
    ''' Permet de générer les fichiers de PRELEVEMENTS
    ''' @PARAM : p_objConn : Connection to the database
    ''' @PARAM : p_strTypeVir : VTS : 1 ; VDOM : 2 : VINT : 3 : VCOM : 4 ; CHQ : 5 : PRELEV : 6
    ''' @PARAM : p_blnCossBatch : Cossbatch ?
    ''' @PARAM : p_strIdJob : Id Job
    ''' </summary>
    ''' <param name="p_objConn"></param>
    ''' <param name="p_strTypeVir"></param>
    ''' <param name="p_blnCossBatch"></param>
    ''' <param name="p_strIdJob"></param>
    ''' <remarks></remarks>
    Private Sub m_GenPrelevPayFile(ByRef p_objConn As ADODB.Connection, ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String, ByRef IFmtRun As CFFmtRun, ByVal p_strPayMode As String)
        Dim strSQL As String = ""
        ' One command is reused for every statement in this method; each block that appends
        ' positional parameters deletes them afterwards so the next statement starts with an empty
        ' collection.
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        ' A single Random is shared by the group loop and the remittance loop, so the group tags
        ' and the remittance tags come from the same sequence.
        Dim objRandom As Random = New Random()
        Dim strRandom As String = ""

        Dim strIdProfil, strProfName, strVPName, strBanqueEmet, strPayeur, strIntermediateFileGenerated, strIdBatch, strPayFileGenerated, strCorrFileID, strExitPostGenPath, strPrformatCode, strPrformatRegime, strPrformatWork, strProjPrformat As String
        Dim strFinalFileGenerated As String = ""
        Dim strLinkFileGenerated As String = ""
        Dim strFinalFileBase64Zip As String = Nothing

        Dim lstPostGen As New List(Of ExistPostGenData)
        Dim objPostGen As ExistPostGenData = Nothing

        Try
            InitCommand(objCmd, True)
            ' Raises the timeout to at least 300 seconds and keeps any larger value set by
            ' InitCommand; a value of exactly 300 is simply set again.
            If (objCmd.CommandTimeout <= 300) Then
                objCmd.CommandTimeout = 300
            End If
            objCmd.ActiveConnection = p_objConn
            strPayeur = ""
            strCorrFileID = ""
            ' The first argument 6 is the same code the caller passes as the type for direct
            ' debits; the other arguments let the grouping query depend on pay mode, cross-batch
            ' flag and job.
            strSQL = m_GetSqlFirstRegroupment(6, p_strPayMode, p_blnCossBatch, p_strIdJob)
            objCmd.CommandText = strSQL
            objRs = objCmd.Execute()
            ' An empty first result skips the whole generation path and goes to the branch that
            ' writes a placeholder row.
            If Not objRs.EOF Then
                While Not objRs.EOF
                    ' Masking the hash code with Integer.MaxValue clears the sign bit, so the
                    ' upper bound given to Next is never negative; a hash of -5 becomes
                    ' 2147483643, and a bound of 0 makes Next return 0.
                    Dim rnd As Integer = objRandom.Next(objRandom.GetHashCode And Integer.MaxValue)
                    strRandom = rnd.ToString
                    strIdProfil = objRs.Fields("IDPROFIL").Value.ToString()
                    strProfName = objRs.Fields("PROFORMNAME").Value.ToString().Trim()
                    strBanqueEmet = objRs.Fields("BANKEMET").Value.ToString().Trim()
                    strVPName = objRs.Fields("VPNAME").Value.ToString().Trim()
                    ' The payer column depends on the mode; CENTRAL passes the check in
                    ' ImplGeneratePayFile but matches none of these branches, so strPayeur keeps
                    ' the empty value set before the loop.
                    If (String.Compare(p_strPayMode, "PAYOR") = 0) Then
                        strPayeur = objRs.Fields("PAYEUR").Value.ToString().Trim()
                    ElseIf (String.Compare(p_strPayMode, "PAYEE") = 0) Then
                        strPayeur = objRs.Fields("PAYE").Value.ToString().Trim()
                    ElseIf (String.Compare(p_strPayMode, "APPLICANT") = 0) Then
                        strPayeur = objRs.Fields("DONORDRE").Value.ToString().Trim()
                    End If

                    ' In cross-batch mode IDBATCH is not read, and an empty batch id is passed to
                    ' m_SetStatus.
                    If (Not p_blnCossBatch) Then
                        strIdBatch = objRs.Fields("IDBATCH").Value.ToString().Trim()
                    Else
                        strIdBatch = ""
                    End If

                    If Debug Then Console.WriteLine("Starting to generate direct debit for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVPName, strBanqueEmet, strProfName, p_strIdJob)

                    ' With a job id the base name uses the job and profile id, so job J42 with
                    ' profile 7 gives prel_J42_7; without one it uses the issuing bank and entity
                    ' names.
                    If (Not String.IsNullOrWhiteSpace(p_strIdJob)) Then
                        strPayFileGenerated = "prel_" + p_strIdJob + "_" + strIdProfil
                    Else
                        strPayFileGenerated = "prel_" + strBanqueEmet + "_" + strVPName
                    End If
                    ' Each of the five settings read here must be non-blank; a blank one is passed
                    ' to RaiseComException together with the setting and profile names.
                    strPrformatWork = MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prformatwork", "")
                    If (String.IsNullOrWhiteSpace(strPrformatWork)) Then
                        RaiseComException("Variable 'Prformatwork' of profile '" + strProfName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    strProjPrformat = MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prformatproject", "")
                    If (String.IsNullOrWhiteSpace(strProjPrformat)) Then
                        RaiseComException("Variable 'Prformatproject' of profile '" + strProfName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    strPrformatCode = MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prformatcode", "")
                    If (String.IsNullOrWhiteSpace(strPrformatCode)) Then
                        RaiseComException("Variable 'Prformatcode' of profile '" + strProfName + "' is invalid; Cannot generate the payments pending.")
                    End If
                    strPrformatRegime = MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prformatregime", "")
                    If (String.IsNullOrWhiteSpace(strPrformatRegime)) Then
                        RaiseComException("Variable 'Prformatregime' of profile '" + strProfName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    Dim strPrMakeMultiRemittanceFile As String = MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prmakemultiremittancefile", "")
                    If (String.IsNullOrWhiteSpace(strPrMakeMultiRemittanceFile)) Then
                        RaiseComException("Variable 'Prmakemultiremittancefile' of profile '" + strProfName + "' is invalid; Cannot generate the payments pending.")
                    End If

                    ' The random tag is given to m_SetStatus before any file is built; the same
                    ' tag is then passed to the generation and update calls, and the
                    ' per-remittance query filters on RANDOM with it, which links these calls to
                    ' the same rows.
                    m_SetStatus(6, p_objConn, strVPName, strIdProfil, strBanqueEmet, strProfName, strRandom, strIdBatch, p_strIdJob, strPayeur, p_strPayMode)
                    ' The comparison is exact and case-sensitive: only YES builds one file for the
                    ' whole group, and any other non-blank value, yes included, takes the
                    ' per-remittance branch.
                    If (strPrMakeMultiRemittanceFile = "YES") Then
                        ' The type code 0 and the direction label DB_TO_PAYFILE_PREL are fixed for
                        ' direct debits; the empty strings fill argument slots that are unused
                        ' here, and the remittance slot stays empty because the whole group goes
                        ' into one file.
                        strIntermediateFileGenerated = m_IntermediateFileGeneration(strBanqueEmet, strVPName, strPayeur, strIdProfil, strPrformatCode, strPrformatRegime, "", "", "", "DB_TO_PAYFILE_PREL", 0, strRandom, strPayFileGenerated, IFmtRun, p_strPayMode)
                        If (Not String.IsNullOrWhiteSpace(strIntermediateFileGenerated)) Then
                            ' The Prcset setting is read again from the profile on each call
                            ' instead of being cached with the other settings.
                            m_FinalFileGeneration(strBanqueEmet, strProjPrformat, strPrformatWork, strProfName, strIntermediateFileGenerated, strFinalFileGenerated, strLinkFileGenerated, MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prcset", ""), IFmtRun)
                            ' strFinalFileBase64Zip and strCorrFileID are passed here and then
                            ' copied into the queued entry, which is the only data the deferred
                            ' post-generation step gets about this file.
                            m_UpdatePayment(p_objConn, strRandom, strVPName, strBanqueEmet, strProfName, strLinkFileGenerated, strFinalFileGenerated, p_strIdJob, strFinalFileBase64Zip, strCorrFileID)

                            ' Ajout d'un objet ExistPostGenData aux données à traiter
                            lstPostGen.Add(New ExistPostGenData(strBanqueEmet, strPayeur, strProfName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileID))
                        End If
                        ' In Debug mode the intermediate, final and link files stay on disk;
                        ' otherwise each one is deleted only when a path was set and the file
                        ' exists.
                        If Not Debug Then
                            If (Not String.IsNullOrWhiteSpace(strIntermediateFileGenerated)) AndAlso (File.Exists(strIntermediateFileGenerated)) Then
                                File.Delete(strIntermediateFileGenerated)
                            End If
                            If (Not String.IsNullOrWhiteSpace(strFinalFileGenerated)) AndAlso (File.Exists(strFinalFileGenerated)) Then
                                File.Delete(strFinalFileGenerated)
                            End If
                            If (Not String.IsNullOrWhiteSpace(strLinkFileGenerated)) AndAlso (File.Exists(strLinkFileGenerated)) Then
                                File.Delete(strLinkFileGenerated)
                            End If
                        End If
                    Else
                        ' Per-remittance branch: each distinct IDREMISE tagged with the group's
                        ' random value gets its own file and its own new tag.
                        Dim objRsLC As ADODB.Recordset
                        Dim strLocalRandom As String = ""
                        Dim strIdRemise As String = ""
                        ' Profile id and random tag are joined into the SQL text as literals,
                        ' while bank and entity are bound to the two placeholders in the order of
                        ' the Append calls below.
                        strSQL = "SELECT DISTINCT IDREMISE FROM DTSPAYVIR WHERE VIR_TYPE=6 AND STATUS=1008 AND IDPROFIL=" + strIdProfil + " AND BANKEMET=? AND VPNAME=? AND RANDOM = " + strRandom
                        objCmd.CommandText = strSQL
                        objCmd.Parameters.Append(objCmd.CreateParameter("BANKEMET", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, strBanqueEmet))
                        objCmd.Parameters.Append(objCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, strVPName))
                        objRsLC = objCmd.Execute()
                        ' The two parameters are removed right after Execute because the same
                        ' command runs other statements later, and leftover positional parameters
                        ' would be bound to their placeholders.
                        objCmd.Parameters.Delete("BANKEMET")
                        objCmd.Parameters.Delete("VPNAME")
                        ' The Finally closes the remittance recordset even when a generation call
                        ' throws; the exception then reaches the outer handler.
                        Try
                        While Not objRsLC.EOF
                            rnd = objRandom.Next(objRandom.GetHashCode And Integer.MaxValue)
                            strLocalRandom = rnd.ToString
                            strIdRemise = objRsLC.Fields("IDREMISE").Value.ToString()
                            ' m_SetStatusById gets the new local tag for this remittance, and the
                            ' generation and update calls below get the same tag, so each
                            ' remittance is handled apart from the group tag.
                            m_SetStatusById(p_objConn, strVPName, strIdRemise, strBanqueEmet, strLocalRandom, strProfName)
                            strIntermediateFileGenerated = m_IntermediateFileGeneration(strBanqueEmet, strVPName, strPayeur, strIdProfil, strPrformatCode, strPrformatRegime, "", "", strIdRemise, "DB_TO_PAYFILE_PREL", 0, strLocalRandom, strPayFileGenerated, IFmtRun, p_strPayMode)
                            If (Not String.IsNullOrWhiteSpace(strIntermediateFileGenerated)) Then
                                m_FinalFileGeneration(strBanqueEmet, strProjPrformat, strPrformatWork, strProfName, strIntermediateFileGenerated, strFinalFileGenerated, strLinkFileGenerated, MyBase.GetValueProfilEx(Service_Name, Dsn_App, strProfName, "Prcset", ""), IFmtRun)
                                m_UpdatePayment(p_objConn, strLocalRandom, strVPName, strBanqueEmet, strProfName, strLinkFileGenerated, strFinalFileGenerated, p_strIdJob, strFinalFileBase64Zip, strCorrFileID)

                                ' Ajout d'un objet ExistPostGenData aux données à traiter
                                lstPostGen.Add(New ExistPostGenData(strBanqueEmet, strPayeur, strProfName, p_strIdJob, p_strPayMode, strFinalFileBase64Zip, strCorrFileID))
                            End If
                            If Not Debug Then
                                If (Not String.IsNullOrWhiteSpace(strIntermediateFileGenerated)) AndAlso (File.Exists(strIntermediateFileGenerated)) Then
                                    File.Delete(strIntermediateFileGenerated)
                                End If
                                If (Not String.IsNullOrWhiteSpace(strFinalFileGenerated)) AndAlso (File.Exists(strFinalFileGenerated)) Then
                                    File.Delete(strFinalFileGenerated)
                                End If
                                If (Not String.IsNullOrWhiteSpace(strLinkFileGenerated)) AndAlso (File.Exists(strLinkFileGenerated)) Then
                                    File.Delete(strLinkFileGenerated)
                                End If
                            End If
                            objRsLC.MoveNext()
                        End While
                        Finally
                        objRsLC.Close()
                        objRsLC = Nothing
                        End Try
                    End If
                    If Debug Then Console.WriteLine("Ended the generation of direct debit for Entity/Issuing Bank/Profile/Id Job ({0},{1},{2},{3})", strVPName, strBanqueEmet, strProfName, p_strIdJob)
                    ' The direct-debit files are written first for every group; the exits only run
                    ' after objRs is closed.
                    objRs.MoveNext()
                End While
                objRs.Close()
                objRs = Nothing

                ' Maintenant on pousse (séquentiellement) si ils existent les postgénération pour chaque enregistrement de la liste
                For Each objPostGen In lstPostGen
                    Try
                        strExitPostGenPath = m_RunExitsPostGeneration(objPostGen.BankEmet, objPostGen.Parties, objPostGen.ProfilName, objPostGen.IdJob, objPostGen.PayMode, objPostGen.FinalFileBase64Zip, objPostGen.CorrFileID)
                        ' The sentinel NO_EXITPOSTGEN_EXIST means no exit ran, and the file row is
                        ' left as it is; any other return value is stored as the external
                        ' reference with status 50008.
                        If String.Compare(strExitPostGenPath, "NO_EXITPOSTGEN_EXIST") <> 0 Then
                            Try
                                objCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50008, FILEREFEXT = ? WHERE IDJOB = ? AND IDFIC = ?"
                                objCmd.Parameters.Append(objCmd.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, strExitPostGenPath))
                                objCmd.Parameters.Append(objCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, objPostGen.IdJob))
                                ' Long.Parse throws if CorrFileID is not numeric. The inner catch
                                ' then clears the parameters and logs it.
                                objCmd.Parameters.Append(objCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(objPostGen.CorrFileID)))
                                ' Index 2 is IDFIC; an adNumeric parameter created with size 0
                                ' needs precision and scale set before Execute.
                                objCmd.Parameters(2).NumericScale = 0
                                objCmd.Parameters(2).Precision = 16
                                objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                objCmd.Parameters.Delete("FILEREFEXT")
                                objCmd.Parameters.Delete("IDJOB")
                                objCmd.Parameters.Delete("IDFIC")
                            Catch ex As Exception
                                ' Deleting by index until the collection is empty removes whatever
                                ' was appended before the failure, even when fewer than three
                                ' parameters were added.
                                While objCmd.Parameters.Count > 0
                                    objCmd.Parameters.Delete(0)
                                End While
                                MyBase.WriteEventLog("DTSPAY", "Error1 running exit post generation for idjob [" + objPostGen.IdJob + "] : [" + ex.Message + "<!--" + ex.StackTrace + "-->]", 2)
                            End Try
                        End If
                    Catch ex As Exception
                        Try
                            objCmd.CommandText = "UPDATE DTSPAYGENFILE SET FILESTATUS = 50009, FILEERROR = ? WHERE IDJOB = ? AND IDFIC = ?"
                            ' The error text is the message followed by the stack trace inside
                            ' <!-- -->, the same format used for errors raised by this class.
                            objCmd.Parameters.Append(objCmd.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, ex.Message + "<!--" + ex.StackTrace + "-->"))
                            objCmd.Parameters.Append(objCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, objPostGen.IdJob))
                            ' If CorrFileID is not numeric, Long.Parse throws here too, and the
                            ' failure is only logged as Error2 with no status written.
                            objCmd.Parameters.Append(objCmd.CreateParameter("IDFIC", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, Long.Parse(objPostGen.CorrFileID)))
                            objCmd.Parameters(2).NumericScale = 0
                            objCmd.Parameters(2).Precision = 16
                            objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            objCmd.Parameters.Delete("FILEERROR")
                            objCmd.Parameters.Delete("IDJOB")
                            objCmd.Parameters.Delete("IDFIC")
                        Catch ex2 As Exception
                            While objCmd.Parameters.Count > 0
                                objCmd.Parameters.Delete(0)
                            End While
                            MyBase.WriteEventLog("DTSPAY", "Error2 running exit post generation for idjob [" + objPostGen.IdJob + "] : [" + ex2.Message + "<!--" + ex2.StackTrace + "-->]", 2)
                        End Try
                    End Try
                    ' Outside Debug mode the archive file named in the entry is deleted after its
                    ' exit has run, whatever the exit's outcome.
                    If (Not Debug) AndAlso (Not String.IsNullOrWhiteSpace(objPostGen.FinalFileBase64Zip)) AndAlso (File.Exists(objPostGen.FinalFileBase64Zip)) Then
                        File.Delete(objPostGen.FinalFileBase64Zip)
                    End If
                Next
            Else
                ' Pas de prélèvement
                If Debug Then Console.WriteLine("No direct debit pending process found in the database.")
                objRs.Close()
                objRs = Nothing

                Try
                    Dim strIdFicMin As String = "0"

                    ' Placeholder rows use IDFIC values of zero or below, so real file ids are not
                    ' touched by this query.
                    objCmd.CommandText = "SELECT MIN(IDFIC) AS IDFICMIN FROM DTSPAYGENFILE WHERE IDFIC <= 0"
                    objRs = objCmd.Execute
                    If (Not objRs.EOF) AndAlso (objRs.Fields("IDFICMIN").Value IsNot DBNull.Value) Then
                        ' The new id is one below the lowest existing one: with a minimum of -3
                        ' the row gets -4; with no such row MIN returns null and the id stays 0.
                        strIdFicMin = (CLng(objRs.Fields("IDFICMIN").Value) - 1).ToString()
                    End If
                    objRs.Close()
                    objRs = Nothing
                    ' {fn now()} is the ODBC escape for the current timestamp; the row stores NO
                    ' DATA, status 50009 and the job id, so the job still has a DTSPAYGENFILE
                    ' entry when nothing was pending.
                    objCmd.CommandText = "INSERT INTO DTSPAYGENFILE (RECDATE,FILEDATA,FILESTATUS,FILEERROR,IDJOB,IDFIC) VALUES ({fn now()},?,50009,?,?," + strIdFicMin + ")"
                    objCmd.Parameters.Append(objCmd.CreateParameter("FILEDATA", DataTypeEnum.adLongVarBinary, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "NO DATA"))
                    objCmd.Parameters.Append(objCmd.CreateParameter("FILEERROR", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Integer.MaxValue, "No direct debit pending process found in the database."))
                    objCmd.Parameters.Append(objCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    objCmd.Parameters.Delete("FILEDATA")
                    objCmd.Parameters.Delete("FILEERROR")
                    objCmd.Parameters.Delete("IDJOB")
                Catch ex As Exception
                    ' A failed placeholder insert is only written to the event log and is not
                    ' raised to the caller.
                    MyBase.WriteEventLog("DTSPAY", "Error3 running generation for idjob [" + p_strIdJob + "] : [" + "No direct debit pending process found in the database." + "][" + ex.Message + "]", 2)
                End Try
            End If
        Catch err As Exception
            ' The connection slot is Nothing because p_objConn belongs to ImplGeneratePayFile,
            ' which closes it.
            FreeDbContext(objRs, objCmd, Nothing, 0)
            If (Debug) Then
                Console.WriteLine("[11034]" + err.Message + "<!--" + err.StackTrace + "-->")
            End If
            ' WriteStackTrace is shared state: only the first error raised while it is False
            ' carries the stack trace, and later errors carry only the message.
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[11034]" + err.Message + "<!--" + err.StackTrace + "-->")
            Else
                RaiseComException("[11034]" + err.Message)
            End If
        Finally
            If (objCmd IsNot Nothing) Then
                objCmd = Nothing
            End If
            ' The Finally clears the references on both the normal and the error path; the files
            ' themselves were already deleted in the loops.
            strFinalFileBase64Zip = Nothing
            lstPostGen = Nothing
            strExitPostGenPath = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Public entry point that sets up connections and the formatter session for one job, then
    ''' dispatches on the lower-case type strings vts, vdom, vint, vcom, chq and prelev.
    ''' </summary>
    Public Sub ImplGeneratePayFile(ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String)
        Dim objConn As New ADODB.Connection()
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim strPayMode As String = Nothing
        Dim objRun As New CFFMTMODLib.CFFmtRun
        Dim objConnAux As New ADODB.Connection()

        Dim lngCnxDataKey As Integer = 0
        Dim blnFmtConnected As Boolean = False
        Try
            InitCommand(objCmd, True)
            If (objCmd.CommandTimeout <= 300) Then
                objCmd.CommandTimeout = 300
            End If
            ' Both connections use client-side cursors and are opened from the same DSN, Dsn_Fi,
            ' with the extra parameters added.
            objConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objConn.Open(AddExtraParameters(Dsn_Fi), "", "", -1)
            InitConnection(objConn)
            objCmd.ActiveConnection = objConn
            objConnAux.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objConnAux.Open(AddExtraParameters(Dsn_Fi), "", "", -1)
            InitConnection(objConnAux)
            ' The formatter gets its own connection, objConnAux, while objConn runs this class's
            ' SQL and is the one passed to the generators.
            objRun.ActiveConnection = objConnAux
            objCmd.CommandText = "SELECT PAYMODE FROM DTSPAYJOB WHERE IDJOB = ? AND VPNAME = ?"
            objCmd.Parameters.Append(objCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
            objCmd.Parameters.Append(objCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 255, Entity_Name))
            ' The pay mode is looked up by job id and the current Entity_Name; no matching row, or
            ' a mode other than PAYOR, PAYEE, APPLICANT or CENTRAL, is passed to
            ' RaiseComException.
            objRs = objCmd.Execute()
            objCmd.Parameters.Delete("IDJOB")
            objCmd.Parameters.Delete("VPNAME")
            If (Not objRs.EOF) Then
                strPayMode = objRs.Fields("PAYMODE").Value.ToString()
                If (String.Compare(strPayMode, "PAYOR") <> 0) AndAlso (String.Compare(strPayMode, "PAYEE") <> 0) AndAlso (String.Compare(strPayMode, "APPLICANT") <> 0) AndAlso (String.Compare(strPayMode, "CENTRAL") <> 0) Then
                    RaiseComException("UNKNOWN PAYMENT FACTORY MODE [" + strPayMode + "]")
                End If
            Else
                RaiseComException("UNKNOWN PAYMENT FACTORY MODE")
            End If
            objRs.Close()
            objRs = Nothing
            ' The formatter session opens only after the pay mode passed its checks; the returned
            ' key is needed to disconnect, and blnFmtConnected records that a session is open.
            lngCnxDataKey = objRun.FMTConnect("DTS")
            blnFmtConnected = True
            ' String.Compare is case-sensitive here, so VTS or Prelev match no branch, and an
            ' unknown type string calls no generator at all.
            If (String.Compare(p_strTypeVir, "vts") = 0) Then
                ' VTS : 1
                m_GenVtsPayFile(objConn, "1", p_blnCossBatch, p_strIdJob, objRun, strPayMode)
            ElseIf (String.Compare(p_strTypeVir, "vdom") = 0) Then
                ' VDOM : 2
                m_GenVdomPayFile(objConn, "2", p_blnCossBatch, p_strIdJob, objRun, strPayMode)
            ElseIf (String.Compare(p_strTypeVir, "vint") = 0) Then
                ' VINT : 3
                m_GenVintPayFile(objConn, "3", p_blnCossBatch, p_strIdJob, objRun, strPayMode)
            ElseIf (String.Compare(p_strTypeVir, "vcom") = 0) Then
                ' VCOM : 4
                m_GenVcomPayFile(objConn, "4", p_blnCossBatch, p_strIdJob)
            ElseIf (String.Compare(p_strTypeVir, "chq") = 0) Then
                ' CHEQUE : 5
                m_GenChqPayFile(objConn, "5", p_blnCossBatch, p_strIdJob)
            ElseIf (String.Compare(p_strTypeVir, "prelev") = 0) Then
                ' PRELEVEMENT : 6
                m_GenPrelevPayFile(objConn, "6", p_blnCossBatch, p_strIdJob, objRun, strPayMode)
            End If
            ' On the normal path the formatter session ends first, then both connections are
            ' closed.
            objRun.FMTDisconnect(lngCnxDataKey)
            blnFmtConnected = False
            objCmd = Nothing
            objConn.Close()
            objConn = Nothing
            objConnAux.Close()
            objConnAux = Nothing
        Catch err As Exception
            ' The flag makes sure the error path disconnects only a session that was actually
            ' opened; an error during disconnect is ignored so the connections below are still
            ' freed.
            If (blnFmtConnected) Then
                Try
                    objRun.FMTDisconnect(lngCnxDataKey)
                Catch
                End Try
            End If
            FreeDbContext(objRs, objCmd, objConn, 0)
            ' The second call frees only the auxiliary connection, since the recordset and command
            ' were already handled by the call before it.
            FreeDbContext(Nothing, Nothing, objConnAux, 0)
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                ' Same stack-trace rule as in m_GenPrelevPayFile, with code 11024; an error raised
                ' inside a generator after the flag was set arrives here with its earlier text and
                ' gets only the message added.
                RaiseComException("[11024]" + err.Message + "<!--" + err.StackTrace + "-->")
            Else
                RaiseComException("[11024]" + err.Message)
            End If
        Finally
            strPayMode = Nothing
            objRun = Nothing
        End Try
    End Sub

End Class

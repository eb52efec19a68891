' Asks an external SisId service for the results of payment checks on one job, records each result
' in the job's tables, and reports whether any check is still pending. The constructor loads an
' XML provider profile from the install path in the registry, and ImplFollowCtrlPayBySisId later
' reads the follow-check HTTP method, endpoint and resource from it for TEST or PROD mode.
' ImplFollowCtrlPayBySisId issues the HTTP GET, maps each returned status and score to an element
' status, and applies all DTSAFDATA, history and bank-file updates inside one ADODB transaction.
' The two license helpers read the UM_LICENCE row for product SXSS and query one bit of it through
' the XRTPROTLib COM object.
Imports System.Xml.XPath
Imports System.Text
Imports DTSCOMMONPAY.SISID
Imports System.IO
Imports System.Net


Public Class ImplCTRLPAY
    Inherits BASE

    'RALMEDEX Navigateur XML
    Protected m_objNavXml As XPathNavigator = Nothing

    ''' <summary>
    ''' Resolves INSTALLPATH from HKLM\SOFTWARE\RALDEVIO\Common and parses the profile XML once, so
    ''' every later call shares the same navigator in m_objNavXml. A missing key or an empty value
    ''' ends construction with InvalidOperationException, so no instance ever exists without a
    ''' profile.
    ''' </summary>
    Public Sub New()

        'RALMEDEX Redaction XML
        If (m_objNavXml Is Nothing) Then
            Dim temppath As String = ""
            Dim rsiKey As Microsoft.Win32.RegistryKey
            ' OpenSubKey returns Nothing when the key is absent; temppath then stays empty and the
            ' check below throws.
            rsiKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")
            If Not (rsiKey Is Nothing) Then
                temppath = rsiKey.GetValue("INSTALLPATH").ToString()
                rsiKey.Close()
            End If

            ' This check must come before the trailing-character test, because Substring(Length -
            ' 1, 1) would fail on an empty path.
            If temppath = "" Then
                Throw New InvalidOperationException("INSTALLPATH not found in registry key HKLM\SOFTWARE\RALDEVIO\Common.")
            End If
            ' Ensures the path ends with a backslash, so "C:\App" becomes "C:\App\" before the
            ' file name is appended.
            If (String.Compare(temppath.Substring(temppath.Length - 1, 1), "\") <> 0) Then
                temppath = temppath & "\"
            End If
            ' XPathDocument loads the whole file into memory, and the navigator stays valid for
            ' the life of this instance.
            Dim xdoc As New XPathDocument(String.Concat(temppath, "\ralmedex_profilsantifraude.xml"))
            Me.m_objNavXml = xdoc.CreateNavigator()
        End If
    End Sub

#Region "Lecture LICENCE"
    ''' <summary>
    ''' Fills the two ByRef arguments from the first UM_LICENCE row for product SXSS. A DBNull
    ''' column becomes "", and if no row exists the arguments keep the values the caller passed. Any
    ''' error is swallowed and only printed in Debug mode, so callers have to treat empty results as
    ''' "no stored license".
    ''' </summary>
    Private Sub m_GetLicInfo(ByRef p_strCustName As String, ByRef p_strLicKey As String)
        Dim cnTemp As ADODB.Connection = New ADODB.Connection
        Dim cmdTemp As ADODB.Command = New ADODB.Command
        Dim strTemp As New System.Text.StringBuilder("", 1024)
        Dim rsTemp As ADODB.Recordset = Nothing

        Try
            cnTemp.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Uses the Dsn_Fi connection string inherited from BASE, and InitConnection is applied
            ' before any command runs on the connection.
            cnTemp.Open(Me.Dsn_Fi)
            Me.InitConnection(cnTemp)
            cmdTemp.ActiveConnection = cnTemp

            strTemp.Append("SELECT CLIENT, LICENCE FROM UM_LICENCE WHERE PRODUCT = 'SXSS'")
            cmdTemp.CommandText = strTemp.ToString()

            rsTemp = cmdTemp.Execute()

            ' Only the first row is read; any other rows for the same product are ignored.
            If Not rsTemp.EOF Then
                p_strCustName = If(rsTemp.Fields("CLIENT").Value IsNot DBNull.Value, CType(rsTemp.Fields("CLIENT").Value, String).Trim(), "")
                p_strLicKey = If(rsTemp.Fields("LICENCE").Value IsNot DBNull.Value, CType(rsTemp.Fields("LICENCE").Value, String).Trim(), "")
            End If

            rsTemp.Close()
            rsTemp = Nothing
            cmdTemp = Nothing
            cnTemp.Close()
            cnTemp = Nothing
        Catch ex As Exception
            If Me.Debug Then
                Console.WriteLine("m_GetLicInfo error : HResult = [" & ex.HResult & "] ,Message = [" & ex.Message & "], StackTrace = [" & ex.StackTrace & "]")
            End If
        Finally
            ' Runs on both the success and the failure path, so the recordset, command and
            ' connection are handed back even when Open or Execute throws.
            Me.FreeDbContext(rsTemp, cmdTemp, cnTemp)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of license bit p_iBitNum from group 14 as reported by the COM checker. The
    ''' result starts at -1, and any exception sets it to 0 and copies the message into
    ''' p_strMessErr.
    ''' </summary>
    Private Function m_IsLicOk(ByRef p_strMessErr As String, ByVal p_iBitNum As Integer) As Integer
        m_IsLicOk = -1

        Try
            Dim RALDEVIOCheck As XRTPROTLib.RaldevioProtCOM = New XRTPROTLib.RaldevioProtCOM()

            'Recherche dans la LICENCE SE
            Dim strLicCliName As String = ""
            Dim strLicKey As String = ""

            m_GetLicInfo(strLicCliName, strLicKey)
            ' A license stored in the database is used only when both the client name and the key
            ' are non-empty. Otherwise the checker loads the SXSS license through LoadLicense.
            If strLicCliName <> "" AndAlso strLicKey <> "" Then
                RALDEVIOCheck.LoadLicenseNoReg(strLicCliName, strLicKey)
            Else
                RALDEVIOCheck.LoadLicense("SXSS")
            End If
            'Fin

            m_IsLicOk = RALDEVIOCheck.GetBit(14, p_iBitNum)
        Catch ex As Exception
            If Me.Debug Then
                Console.WriteLine("m_IsLicOk error : HResult = [" & ex.HResult & "] ,Message = [" & ex.Message & "], StackTrace = [" & ex.StackTrace & "]")
            End If
            ' The caller receives the exception text here, because the function result alone (0)
            ' does not say why the check failed.
            p_strMessErr = ex.Message
            m_IsLicOk = 0
        End Try

    End Function

#End Region

#Region "ImplFollowCtrlPayBySisId"
    ''' <summary>
    ''' Follows up SisId checks for job p_strIdJob and returns True while at least one element is
    ''' still pending. It calls the service only when the job already has a pending row, using that
    ''' row's RESPONSEID. p_blnFindAno is only ever set to True, never reset, so the caller must
    ''' initialise it. When p_blnLastFollow is True and elements are still pending, their bank-file
    ''' rows are flagged with anomaly code 1004.
    ''' </summary>
    Public Function ImplFollowCtrlPayBySisId(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByVal p_strIdJob As String, ByRef p_blnFindAno As Boolean, ByVal p_blnLastFollow As Boolean) As Boolean
        Dim objNavXmlLoc As XPathNavigator = Nothing
        Dim oConnect As ADODB.Connection = New ADODB.Connection
        Dim oCommand As ADODB.Command = New ADODB.Command
        Dim strTemp As New System.Text.StringBuilder("", 1024)
        Dim oReader As ADODB.Recordset = Nothing
        Dim intTransId As Integer = 0
        Dim iiStat As Integer
        Dim strFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' Request and response dumps are named after the file id, for example "F1follow_req.json"
        ' under ProgramData\RALDEVIO\Sisid. They are written only in Debug mode, which is also the
        ' only mode that creates the folders.
        Dim strFileResp As String = strFolder & "\RALDEVIO\Sisid\" & p_strFileId & "follow_resp.json"
        Dim strFileReq As String = strFolder & "\RALDEVIO\Sisid\" & p_strFileId & "follow_req.json"
        Dim blnFindAtLeastOnePending As Boolean = False
        Dim strResponseId As String = ""


        Try
            'DEBUG MODE
            If Me.Debug Then
                If Not System.IO.Directory.Exists(strFolder & "\RALDEVIO") Then
                    System.IO.Directory.CreateDirectory(strFolder & "\RALDEVIO")
                End If
                If Not System.IO.Directory.Exists(strFolder & "\RALDEVIO\Sisid") Then
                    System.IO.Directory.CreateDirectory(strFolder & "\RALDEVIO\Sisid")
                End If
            End If

            oConnect.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConnect.Open(Me.Dsn_Fi)
            Me.InitConnection(oConnect)
            oCommand.ActiveConnection = oConnect

            'On vérifie si un appel sisid est deja en pendding
            strTemp.Append("SELECT ELMNTSTATUS,RESPONSEID,PROVIDER FROM DTSAFJOB, DTSAFDATA WHERE DTSAFJOB.IDJOB = DTSAFDATA.IDJOB AND DTSAFJOB.IDJOB = ? GROUP BY ELMNTSTATUS,RESPONSEID,PROVIDER")
            ' The query groups by status, response id and provider, so the loop below sees one row
            ' per distinct combination rather than one row per element.
            oCommand.CommandText = strTemp.ToString()
            ' The builder is emptied right after each use so the next statement does not get
            ' appended to the previous SQL.
            strTemp.Remove(0, strTemp.Length)
            oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))

            oReader = oCommand.Execute()

            'Suppression des parametres
            For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                ' Parameters are removed from the end downwards after each execution, so the same
                ' Command object can be reused with a fresh parameter list.
                oCommand.Parameters.Delete(iiStat)
            Next

            ' If several pending groups exist, strResponseId ends up holding the RESPONSEID of the
            ' last pending row read.
            While Not oReader.EOF
                Dim strStatus As String = oReader.Fields("ELMNTSTATUS").Value.ToString().Trim()
                If strStatus = "pending" AndAlso Not blnFindAtLeastOnePending Then
                    blnFindAtLeastOnePending = True
                    oReader.Fields("PROVIDER").ToString().Trim()
                End If
                If strStatus = "pending" Then
                    strResponseId = oReader.Fields("RESPONSEID").Value.ToString().Trim()
                End If

                oReader.MoveNext()
            End While
            oReader.Close()
            oReader = Nothing

            ' Without a pending row, no HTTP call or transaction takes place and the function
            ' returns False.
            If blnFindAtLeastOnePending Then
                ' The flag is reset here and rebuilt from the service response and, if needed,
                ' from a recount in the database.
                blnFindAtLeastOnePending = False
                'Mode TEST
                If p_strMode = "TEST" Then
                    ' Picks the followchecks settings of the provider whose id/code is SisId,
                    ' under payment/test or payment/prod. Any other mode value is reported as
                    ' error 106114.
                    objNavXmlLoc = Me.m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""SisId""]/../payment/test/followchecks")
                    If (objNavXmlLoc Is Nothing) Then
                        Me.RaiseComException("[106115] createchecks node not found (test)")
                    End If

                    'Mode PROD
                ElseIf p_strMode = "PROD" Then
                    objNavXmlLoc = Me.m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""SisId""]/../payment/prod/followchecks")
                    If (objNavXmlLoc Is Nothing) Then
                        Me.RaiseComException("[106117] createchecks node not found (prod)")
                    End If
                Else
                    Me.RaiseComException("[106114] Unknown mode [" & p_strMode & "]")
                End If

                ' method, endpoint and resource must all exist as child nodes, otherwise .Value is
                ' read on Nothing.
                Dim strMethod As String = objNavXmlLoc.SelectSingleNode("method").Value
                Dim strEndpoint As String = objNavXmlLoc.SelectSingleNode("endpoint").Value
                Dim strResource As String = objNavXmlLoc.SelectSingleNode("resource").Value

                'RECUPERATION RESULTAT
                ' Verify policy errors
                Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(Function(se As System.Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors)
                                                                                                                                          If Me.Debug Then
                                                                                                                                              Console.WriteLine("Policy Errors " & sslerror.ToString())
                                                                                                                                          End If
                                                                                                                                          ' A certificate is accepted only when the chain
                                                                                                                                          ' reports no policy error. Because the callback is
                                                                                                                                          ' set on the static ServicePointManager, it applies
                                                                                                                                          ' to every HTTPS request in the process.
                                                                                                                                          Return sslerror = System.Net.Security.SslPolicyErrors.None
                                                                                                                                      End Function)

                ' TLS 1.2 is forced for all ServicePointManager connections before the request is
                ' created.
                Net.ServicePointManager.Expect100Continue = True
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                If Debug Then
                    System.IO.File.WriteAllText(strFileReq, (strEndpoint & strResource & "?size=1000").Replace("{id}", strResponseId))
                End If

                Dim reqHttp As HttpWebRequest = CType(WebRequest.Create((strEndpoint & strResource & "?size=1000").Replace("{id}", strResponseId)), HttpWebRequest)
                ' The token must hold exactly two parts separated by "|". For example, "abc|xyz"
                ' sends Client-Id "abc" and Client-Secret "xyz", while "abc" or "a|b|c" gives
                ' error 105109.
                Dim strTokens() As String = p_strToken.Split("|"c)
                If strTokens.Length <> 2 Then
                    Me.RaiseComException("[105109] Wrong Token.")
                End If
                reqHttp.Headers.Add("X-IBM-Client-Id", strTokens(0))
                reqHttp.Headers.Add("X-IBM-Client-Secret", strTokens(1))
                reqHttp.ContentType = "application/json"
                reqHttp.Method = strMethod

                Dim response As HttpWebResponse = CType(reqHttp.GetResponse(), HttpWebResponse)
                Dim strCharSet As String = response.CharacterSet
                Dim objEncoding As Encoding = Nothing
                ' Chooses the decoder from the response charset. "utf-8" gives UTF8 (the "8" sits
                ' at index 4 > 0), while "UTF-16" or "iso-8859-1" gives ASCII. A missing charset
                ' falls back to UTF8.
                If Not String.IsNullOrEmpty(strCharSet) Then
                    objEncoding = If(strCharSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso strCharSet.IndexOf("8") > 0, Encoding.UTF8, Encoding.ASCII)
                Else
                    objEncoding = Encoding.UTF8
                End If
                Dim strResult As String = ""

                Using sr As New StreamReader(response.GetResponseStream(), objEncoding)
                    strResult = sr.ReadToEnd()
                End Using

                If Debug Then
                    System.IO.File.WriteAllText(strFileResp, strResult)
                End If

                Dim objFollowCheckResp As New DTSCOMMONPAY.SISID.FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP()
                ' The JSON is turned into FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP through the type key
                ' passed to ConvertJsonToObject, replacing the instance created on the line above.
                objFollowCheckResp = CType(MyBase.ConvertJsonToObject(strResult, "SISID_FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP"), DTSCOMMONPAY.SISID.FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP)

                'BEGIN TRANS
                intTransId = oConnect.BeginTrans()

                ' Every DTSAFDATA, DTSAFDATA_STATUS and DTSAFBANKFILECP change below happens
                ' inside the transaction opened just before this loop. The transaction id is
                ' passed to FreeDbContext in Finally.
                For Each item As DTSCOMMONPAY.SISID.FOLLOW_LIST_PAYMENT_CHECKS_CREA_REP_CONTENT In objFollowCheckResp.content
                    'On recupère le "reasonLabels"
                    Dim reasonLabels As String = ""
                    Dim objRecordsAffected As Object = Nothing
                    ' Mapping for each item: SUCCEEDED with score >= 90 gives favorable (95),
                    ' SUCCEEDED with score 20 to 89 gives unfavorable (50), and SUCCEEDED below 20
                    ' (10), CANCELLED or FAILED gives anomaly. Any other status stays pending.
                    Dim elmntstatus As String = "pending"
                    If (Not item.reasonLabels Is Nothing) Then
                        reasonLabels = item.reasonLabels.ToString().Replace(Environment.NewLine, "")
                    End If

                    'IF elmntstatus = 'favorable'
                    If (item.status = "SUCCEEDED" And item.score >= 90) Then
                        elmntstatus = "favorable"
                        'IF elmntstatus = 'unfavorable'
                    ElseIf (item.status = "SUCCEEDED" And item.score < 90 And item.score >= 20) Then
                        elmntstatus = "unfavorable"
                        'IF elmntstatus = 'anomaly'
                    ElseIf (item.status = "SUCCEEDED" And item.score < 20 OrElse item.status = "CANCELLED" OrElse item.status = "FAILED") Then
                        elmntstatus = "anomaly"
                    End If

                    'UPDATE DTSAFDATA
                    strTemp.Append("UPDATE DTSAFDATA SET ELMNTSTATUS = ?, ELMNTSTATUSMOTIF = ?, ELMNTSTATUSDATE = {fn now()} WHERE IDJOB = ? AND ELMNTID = ? AND ELMNTSTATUS = 'pending'")
                    ' The WHERE clause matches only rows still marked pending, so an element
                    ' settled by an earlier follow is left untouched and objRecordsAffected comes
                    ' back as 0 for it.
                    oCommand.CommandText = strTemp.ToString()
                    oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, elmntstatus))
                    oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTSTATUSMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, reasonLabels))
                    oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, item.input.reference))
                    ' objRecordsAffected receives the updated row count and controls both the
                    ' history insert and the bank-file flag below.
                    oCommand.Execute(objRecordsAffected, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    strTemp.Remove(0, strTemp.Length)

                    'Suppression des parametres
                    For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                        oCommand.Parameters.Delete(iiStat)
                    Next

                    'INSERT DTSAFDATA_STATUS
                    If CInt(objRecordsAffected.ToString()) > 0 Then
                        ' A history row is added only when the update changed something. An item
                        ' that is still pending also matches its own pending row, so it gets a
                        ' "pending" history entry as well.
                        strTemp.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                        oCommand.CommandText = strTemp.ToString()
                        oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                        oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, item.input.reference))
                        oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, elmntstatus))
                        oCommand.Parameters.Append(oCommand.CreateParameter("ELMNTMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, reasonLabels))
                        oCommand.Execute(Type.Missing, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        strTemp.Remove(0, strTemp.Length)
                        'Suppression des parametres
                        For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                            oCommand.Parameters.Delete(iiStat)
                        Next

                    End If

                    ' Only an unfavorable or anomaly result that was newly written flags the bank
                    ' file, so repeating a follow does not append 1002 a second time.
                    If elmntstatus <> "favorable" AndAlso elmntstatus <> "pending" AndAlso CInt(objRecordsAffected.ToString()) > 0 Then
                        'CP
                        Dim arrIdComp() As String = item.input.reference.Split(":"c)
                        ' AFANODESC gains code 1002: NULL becomes "1002" and "1004" becomes
                        ' "1004;1002".
                        strTemp.Append("UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'1002' ELSE CONCAT(AFANODESC,N';1002') END WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?")
                        oCommand.CommandText = strTemp.ToString()
                        oCommand.Parameters.Append(oCommand.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                        oCommand.Parameters.Append(oCommand.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, CLng(arrIdComp(0))))
                        ' Parameters(1) is POSITION. An adNumeric parameter needs its precision
                        ' and scale set, here a 16-digit integer.
                        oCommand.Parameters(1).NumericScale = 0
                        oCommand.Parameters(1).Precision = 16
                        oCommand.Parameters.Append(oCommand.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, arrIdComp(1)))
                        oCommand.Execute(Type.Missing, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strTemp.Remove(0, strTemp.Length)

                        'Suppression des parametres
                        For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                            oCommand.Parameters.Delete(iiStat)
                        Next

                        p_blnFindAno = True
                    End If

                    ' One item left pending in the response is enough to make the function return
                    ' True.
                    If elmntstatus = "pending" Then
                        blnFindAtLeastOnePending = True
                    End If
                Next

                ' When every returned item is settled, the database is recounted, because pending
                ' rows for elements absent from the response are not touched by the loop.
                If Not blnFindAtLeastOnePending Then
                    strTemp.Append("SELECT COUNT(*) AS CNT FROM DTSAFJOB, DTSAFDATA WHERE DTSAFDATA.ELMNTSTATUS = 'pending' AND DTSAFJOB.IDJOB = DTSAFDATA.IDJOB AND DTSAFJOB.IDJOB = ?")
                    oCommand.CommandText = strTemp.ToString()
                    oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    oReader = oCommand.Execute()
                    strTemp.Remove(0, strTemp.Length)

                    'Suppression des parametres
                    For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                        oCommand.Parameters.Delete(iiStat)
                    Next

                    If CInt(oReader.Fields("CNT").Value) > 0 Then
                        blnFindAtLeastOnePending = True
                    End If

                    oReader.Close()
                    oReader = Nothing

                End If

                'check if it's the last follow
                If p_blnLastFollow Then
                    'Follow Last
                    If blnFindAtLeastOnePending Then

                        ' On the last follow, each element still pending is treated as a level-3
                        ' anomaly. Its DTSAFDATA row itself keeps the pending status.
                        Dim objCreateCheckReq As New LIST_PAYMENT_CHECKS_CREA_REQ
                        objCreateCheckReq.audits = New List(Of PAYMENT_CHECKS_CREA_REQ)

                        'ANOMALIE LEVEL 3
                        strTemp.Append("SELECT ELMNTDATA FROM DTSAFJOB, DTSAFDATA WHERE DTSAFDATA.ELMNTSTATUS = 'pending' AND DTSAFJOB.IDJOB = DTSAFDATA.IDJOB AND DTSAFJOB.IDJOB = ?")
                        oCommand.CommandText = strTemp.ToString()
                        strTemp.Remove(0, strTemp.Length)
                        oCommand.Parameters.Append(oCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                        oReader = oCommand.Execute()

                        'Suppression des parametres
                        For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                            oCommand.Parameters.Delete(iiStat)
                        Next

                        While Not oReader.EOF

                            ' Each pending element's stored ELMNTDATA JSON is turned back into its
                            ' original check request to recover the reference. Rows with a NULL
                            ' ELMNTDATA are skipped.
                            If Not oReader.Fields("ELMNTDATA").Value Is DBNull.Value Then
                                Dim objCreateCheckData = CType(MyBase.ConvertJsonToObject(oReader.Fields("ELMNTDATA").Value.ToString(), "SISID_PAYMENT_CHECKS_CREA_REQ"), PAYMENT_CHECKS_CREA_REQ)
                                objCreateCheckReq.audits.Add(objCreateCheckData)
                            End If

                            oReader.MoveNext()
                        End While
                        oReader.Close()
                        oReader = Nothing

                        For Each objReq As PAYMENT_CHECKS_CREA_REQ In objCreateCheckReq.audits

                            Dim arrIdComp() As String = objReq.reference.Split(":"c)
                            ' Same flag update as for code 1002, but appends 1004, the code used
                            ' for elements that got no result by the last follow.
                            strTemp.Append("UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'1004' ELSE CONCAT(AFANODESC,N';1004') END WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?")
                            oCommand.CommandText = strTemp.ToString()
                            oCommand.Parameters.Append(oCommand.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                            oCommand.Parameters.Append(oCommand.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, CLng(arrIdComp(0))))
                            oCommand.Parameters(1).NumericScale = 0
                            oCommand.Parameters(1).Precision = 16
                            oCommand.Parameters.Append(oCommand.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, arrIdComp(1)))
                            oCommand.Execute(Type.Missing, Type.Missing, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            strTemp.Remove(0, strTemp.Length)

                            'Suppression des parametres
                            For iiStat = oCommand.Parameters.Count - 1 To 0 Step -1
                                oCommand.Parameters.Delete(iiStat)
                            Next

                            ' p_blnFindAno is set once for each flagged element, even though the
                            ' function keeps returning True for these pending rows.
                            p_blnFindAno = True
                        Next

                    End If
                End If

                ' All updates for this follow become visible together at this point; an exception
                ' before it skips the commit.
                oConnect.CommitTrans()
            End If

            ' Reached only after success. FreeDbContext in Finally also receives whatever is left
            ' here on the error paths.
            oCommand = Nothing
            oConnect.Close()
            oConnect = Nothing

        Catch ex2 As System.Net.WebException
            ' Only a protocol error that carries a response has a status code to report; timeouts
            ' and DNS or connection failures end in error 106106.
            If ex2.Status = WebExceptionStatus.ProtocolError AndAlso Not ex2.Response Is Nothing Then

                Dim resp As HttpWebResponse = CType(ex2.Response, HttpWebResponse)

                ' For 400, 401 and 403, the response body is read and included, since it holds the
                ' service's own error text.
                If resp.StatusCode = HttpStatusCode.BadRequest _
                            OrElse resp.StatusCode = HttpStatusCode.Unauthorized _
                            OrElse resp.StatusCode = HttpStatusCode.Forbidden Then

                    Dim streamBlock As Stream = resp.GetResponseStream()
                    Dim reader As New StreamReader(streamBlock)
                    Dim strError As String = reader.ReadToEnd()
                    Dim intStatusCode As Integer = CType(resp.StatusCode, Integer)
                    reader.Close()
                    resp.Close()

                    If Debug Then
                        Console.WriteLine("SisId Response Error [{0}]", strError)
                    End If

                    Me.RaiseComException("[106113] HTTP SisId STATUS CODE [" & intStatusCode & "] HTTP SisId STATUS DESC : [" & strError & "]")
                Else
                    ' Other HTTP status codes report only the numeric code and the status
                    ' description, without reading the body.
                    Me.RaiseComException("[106112] HTTP STATUS CODE : [" & CType(resp.StatusCode, Integer) & "] HTTP STATUS DESC :[" & resp.StatusDescription & "]")
                End If
            Else
                Me.RaiseComException("[106106]" & ex2.Message)
            End If
        Catch ex As Exception
            ' The stack trace is appended, wrapped in "<!-- -->", only the first time
            ' WriteStackTrace is False. Later errors on the same instance report just the message.
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[106111]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[106111]" & ex.Message)
            End If
        Finally
            ' Runs on every path with the last transaction id, and is also the only cleanup for a
            ' recordset or connection left open by an exception.
            Me.FreeDbContext(oReader, oCommand, oConnect, intTransId)
            objNavXmlLoc = Nothing
        End Try

        ' False means either that no pending row existed before the call or that none is left
        ' after it. True means that at least one element is still pending.
        Return blnFindAtLeastOnePending
    End Function
#End Region
End Class

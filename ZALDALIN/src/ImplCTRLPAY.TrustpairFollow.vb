' Checks the current state of payment checks that were submitted earlier to the Trustpair service
' and records each answer in the database. ImplFollowCtrlPayByTrustpair takes the job's pending
' response ids from DTSAFDATA and asks the service for their state in one request. It then writes
' every returned state to DTSAFDATA and to the DTSAFDATA_STATUS history, marks anomalies on the
' matching DTSAFBANKFILECP rows, and tells the caller whether anything is still pending.
' ImplFollowValidPayByTrustpair sends the same request for ids the caller supplies and makes only
' the two status writes. Both read the endpoint from m_objNavXml, and all writes for one response
' share a transaction that FreeDbContext receives in Finally.
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Xml.XPath
Imports System.Runtime.InteropServices
Imports ADODB
Imports DTSCOMMONPAY
Imports DTSCOMMONPAY.TRUSTPAIR

Partial Public Class ImplCTRLPAY
    Inherits BASE
    ''' <summary>
    ''' Returns True when at least one item in the service's answer is still "pending", so the
    ''' caller knows another follow-up is needed. It returns False when the job has no pending rows,
    ''' because then no request is sent at all. p_blnFindAno is only ever set to True here, so the
    ''' caller's incoming value survives when no anomaly is written. p_blnLastFollow switches on the
    ''' 1003 marking of items that are still pending.
    ''' </summary>
    Public Function ImplFollowCtrlPayByTrustpair(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByVal p_strIdJob As String, ByRef p_blnFindAno As Boolean, ByVal p_blnLastFollow As Boolean) As Boolean
        Dim objNodeTmp As XPathNavigator = Nothing
        Dim objDbCnx As ADODB.Connection = New ADODB.Connection
        Dim objDbCmd As ADODB.Command = New ADODB.Command
        Dim objStrBuild As New StringBuilder("", 1024)
        Dim objDbRs As ADODB.Recordset = Nothing
        Dim lngTransLevel As Integer = 0
        Dim lngLoop As Integer
        Dim strCommonDir As String
        strCommonDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' Both debug dump files are keyed by p_strFileId and are overwritten on every call for the
        ' same file.
        Dim strExportFile As String = strCommonDir + "\RALDEVIO\Trustpair\" & p_strFileId & "follow_resp.json"
        Dim strExportReq As String = strCommonDir + "\RALDEVIO\Trustpair\" & p_strFileId & "follow_req.json"
        ' Has two roles. First it records whether the database holds any pending row, then it is
        ' reset and records whether the service still reports any pending item. Only the second
        ' role decides the return value.
        Dim blnPending As Boolean = False
        ' A local accumulator, not a parameter, despite its prefix. It collects the RESPONSEID of
        ' every pending row, joined with commas.
        Dim p_strResponseId As String = ""
        Try
            If Debug Then
                If Not System.IO.Directory.Exists(strCommonDir + "\RALDEVIO") Then
                    System.IO.Directory.CreateDirectory(strCommonDir + "\RALDEVIO")
                End If
                If Not System.IO.Directory.Exists(strCommonDir + "\RALDEVIO\Trustpair") Then
                    System.IO.Directory.CreateDirectory(strCommonDir + "\RALDEVIO\Trustpair")
                End If
            End If
            ' The cursor location must be set before Open to take effect; a client-side cursor
            ' lets the recordset be read fully and closed independently of the command.
            objDbCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objDbCnx.Open(Dsn_Fi)
            InitConnection(objDbCnx)

            objDbCmd.ActiveConnection = objDbCnx

            ' The join yields one row per DTSAFDATA element of the job, and the single '?' is
            ' bound positionally by the parameter appended next.
            objStrBuild.Append("SELECT ELMNTSTATUS,RESPONSEID,PROVIDER FROM DTSAFJOB, DTSAFDATA WHERE DTSAFJOB.IDJOB = DTSAFDATA.IDJOB AND DTSAFJOB.IDJOB = ?")
            objDbCmd.CommandText = objStrBuild.ToString
            objDbCmd.Parameters.Append(objDbCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
            ' The one StringBuilder is reused for every statement in this method, so it is emptied
            ' after each CommandText assignment; otherwise the next SQL would be appended to the
            ' old one.
            objStrBuild.Remove(0, objStrBuild.Length)

            objDbRs = objDbCmd.Execute
            ' The same Command object is reused and Append adds to whatever is already there, so
            ' the old parameters are removed first. Deleting from the highest index down keeps
            ' every remaining index valid during the loop.
            For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                objDbCmd.Parameters.Delete(lngLoop)
            Next
            Dim strProvider = ""
            While (Not objDbRs.EOF)

                Dim strTmpStatus As String = objDbRs.Fields("ELMNTSTATUS").Value.ToString.Trim
                If (strTmpStatus = "pending") Then
                    If (Not blnPending) Then
                        blnPending = True
                        strProvider = objDbRs.Fields("PROVIDER").ToString.Trim
                    End If
                End If
                ' Only pending rows contribute ids. For example, rows (pending, R1), (favorable,
                ' R2), (pending, R3) give p_strResponseId = "R1,R3", and duplicate ids are kept as
                ' they come.
                If (strTmpStatus = "pending") Then
                    If (p_strResponseId = "") Then
                        p_strResponseId = objDbRs.Fields("RESPONSEID").Value.ToString.Trim
                    Else
                        p_strResponseId = p_strResponseId + "," + objDbRs.Fields("RESPONSEID").Value.ToString.Trim
                    End If
                End If
                objDbRs.MoveNext
            End While
            objDbRs.Close()
            objDbRs = Nothing
            ' Without any pending row the method skips the request, the transaction and all
            ' writes, and returns False.
            If blnPending Then
                blnPending = False
                If (p_strMode = "TEST") Then
                    ' Finds the provider entry whose id/code is "Trustpair" and then its
                    ' payment/test/followchecks node. The PROD branch reads
                    ' payment/prod/followchecks instead, and the mode must be exactly "TEST" or
                    ' "PROD", with case significant.
                    objNodeTmp = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/test/followchecks")
                    If objNodeTmp Is Nothing Then
                        Me.RaiseComException("[106015] createchecks node not found (test)")
                    End If
                ElseIf (p_strMode = "PROD") Then
                    objNodeTmp = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/prod/followchecks")
                    If objNodeTmp Is Nothing Then
                        Me.RaiseComException("[106017] createchecks node not found (prod)")
                    End If
                Else
                    Me.RaiseComException("[106014] Unknown mode [" + p_strMode + "]")
                End If
                ' The followchecks node must have method, endpoint and resource children. The URL
                ' is endpoint followed by resource, and method becomes the HTTP verb.
                Dim strMethod As String = objNodeTmp.SelectSingleNode("method").Value
                Dim strEndPoint As String = objNodeTmp.SelectSingleNode("endpoint").Value
                Dim strResource As String = objNodeTmp.SelectSingleNode("resource").Value

                ' CHECK SERVER CERTIFICATE
                ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(ByVal se As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslerror As System.Net.Security.SslPolicyErrors)
                                                                                                                                   If Debug Then Console.WriteLine("Policy Errors " + sslerror.ToString)
                                                                                                                                   ' A certificate is accepted only when the chain and
                                                                                                                                   ' name checks report no policy error.
                                                                                                                                   ' ServicePointManager is process-wide, so this
                                                                                                                                   ' callback also applies to every later HTTPS request
                                                                                                                                   ' in the process.
                                                                                                                                   Return sslerror = System.Net.Security.SslPolicyErrors.None
                                                                                                                               End Function)

                Net.ServicePointManager.Expect100Continue = True
                ' Assigning the property replaces the allowed protocol set rather than adding to
                ' it, so this process is left limited to TLS 1.2 from here on.
                Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

                If Debug Then
                    ' In debug mode the exact request URL is saved, so a failing follow-up can be
                    ' replayed by hand.
                    File.WriteAllText(strExportReq, strEndPoint + strResource + "?limit=100&ids=" + p_strResponseId)
                End If

                Dim objHttpRequest As HttpWebRequest
                ' The whole comma-joined list goes into a single ids query parameter, and the
                ' service is asked for at most 100 items per answer.
                objHttpRequest = HttpWebRequest.Create(strEndPoint + strResource + "?limit=100&ids=" + p_strResponseId)
                objHttpRequest.Headers.Add("Authorization", "Bearer " + p_strToken)
                objHttpRequest.ContentType = "application/json"
                objHttpRequest.Method = strMethod

                ' HttpWebRequest raises a WebException for non-success status codes, so error
                ' answers are handled in the WebException catch below rather than here.
                Dim objHttpResponse As HttpWebResponse = objHttpRequest.GetResponse()
                Dim strCharacterSet As String = objHttpResponse.CharacterSet
                Dim objReponseEncoding As Encoding = Nothing
                If Not String.IsNullOrEmpty(strCharacterSet) Then
                    ' Any "utf…8" charset selects UTF-8: "utf-8" and "UTF8" both match, because
                    ' "8" sits after index 0. Any other declared charset, such as "iso-8859-1" or
                    ' "utf-16", falls back to ASCII. A response with no charset is read as UTF-8.
                    If strCharacterSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso strCharacterSet.IndexOf("8") > 0 Then
                        objReponseEncoding = Encoding.UTF8
                    Else
                        objReponseEncoding = Encoding.ASCII
                    End If
                Else
                    objReponseEncoding = Encoding.UTF8
                End If
                Dim strContent As String = ""
                ' Using disposes the reader, and with it the response stream, as soon as the body
                ' has been read.
                Using objSr As New StreamReader(objHttpResponse.GetResponseStream(), objReponseEncoding)
                    strContent = objSr.ReadToEnd
                End Using

                If Debug Then
                    File.WriteAllText(strExportFile, strContent)
                End If


                Dim objListPay As LIST_PAYMENT_CHECKS_CREA_REP = New LIST_PAYMENT_CHECKS_CREA_REP
                Dim objPayment As UNIT_PAYMENT_CHECKS_CREA_REP = New UNIT_PAYMENT_CHECKS_CREA_REP
                ' The body is mapped onto LIST_PAYMENT_CHECKS_CREA_REP, and its data collection
                ' drives the loop below. Each item supplies attributes.state and
                ' attributes.payment_id.
                objListPay = CType(MyBase.ConvertJsonToObject(strContent, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)
                ' BeginTrans returns the nesting level. Keeping it lets FreeDbContext receive the
                ' level even when an error stops the loop before CommitTrans.
                lngTransLevel = objDbCnx.BeginTrans
                For Each p_objPayItem In objListPay.data
                    ' The same reason text from m_GetMotif is stored both as the current motif and
                    ' in the history row.
                    Dim strMotif As String = m_GetMotif(p_objPayItem)

                    ' The current state of each element is overwritten in place. An element is
                    ' matched by job id plus payment_id, which is stored in ELMNTID.
                    objStrBuild.Append("UPDATE DTSAFDATA SET ELMNTSTATUS = ?, ELMNTSTATUSMOTIF = ?, ELMNTSTATUSDATE = {fn now()} WHERE IDJOB = ? AND ELMNTID = ? ")
                    objDbCmd.CommandText = objStrBuild.ToString
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUS", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_objPayItem.attributes.state))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUSMOTIF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 2000, strMotif))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_objPayItem.attributes.payment_id))
                    objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    objStrBuild.Remove(0, objStrBuild.Length)
                    For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                        objDbCmd.Parameters.Delete(lngLoop)
                    Next

                    ' Unlike the update above, this adds a row on every follow-up, so
                    ' DTSAFDATA_STATUS keeps one entry per element per call.
                    objStrBuild.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                    objDbCmd.CommandText = objStrBuild.ToString
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 128, p_objPayItem.attributes.payment_id))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUS", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_objPayItem.attributes.state))
                    objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTMOTIF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 2000, strMotif))
                    objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    objStrBuild.Remove(0, objStrBuild.Length)
                    For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                        objDbCmd.Parameters.Delete(lngLoop)
                    Next
                    ' Every state other than "favorable" and "pending" counts as an anomaly and is
                    ' marked with code 1001.
                    If (p_objPayItem.attributes.state <> "favorable") AndAlso (p_objPayItem.attributes.state <> "pending") Then
                        ' payment_id must have the form "position:hpnum". For example "12:HP001"
                        ' gives POSITION 12 and HPNUM "HP001". A missing colon or a non-numeric
                        ' position raises error 106011, and the commit below is not reached.
                        Dim strSplit() As String = p_objPayItem.attributes.payment_id.Split(":")
                        ' AFANODESC acts as a semicolon-separated list of codes. A NULL value
                        ' becomes '1001', and an existing '1003' becomes '1003;1001', so repeated
                        ' follow-ups append the code again each time.
                        objStrBuild.Append("UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'1001' ELSE CONCAT(AFANODESC,N';1001') END WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?")
                        objDbCmd.CommandText = objStrBuild.ToString
                        objDbCmd.Parameters.Append(objDbCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                        objDbCmd.Parameters.Append(objDbCmd.CreateParameter("POSITION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CLng(strSplit(0))))
                        ' Parameter index 1 is POSITION. An adNumeric parameter needs an explicit
                        ' precision and scale, here 16 digits with no decimals, to match an
                        ' integer position.
                        objDbCmd.Parameters(1).NumericScale = 0
                        objDbCmd.Parameters(1).Precision = 16
                        objDbCmd.Parameters.Append(objDbCmd.CreateParameter("HPNUM", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 16, strSplit(1)))
                        objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                        objStrBuild.Remove(0, objStrBuild.Length)
                        For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                            objDbCmd.Parameters.Delete(lngLoop)
                        Next
                        ' This tells the caller that at least one bank-file line was marked during
                        ' this call.
                        p_blnFindAno = True
                    Else
                        ' On an earlier follow-up a pending item is left untouched, because the
                        ' next call will ask about it again.
                        If (p_blnLastFollow = True) Then
                            ' On the last follow-up, code 1003 is written for each item that is
                            ' still pending.
                            If (p_objPayItem.attributes.state = "pending") Then
                                Dim strSplit() As String = p_objPayItem.attributes.payment_id.Split(":")
                                ' This follows the 1001 case, with code 1003. A NULL value becomes
                                ' '1003', and an existing '1001' becomes '1001;1003'.
                                objStrBuild.Append("UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'1003' ELSE CONCAT(AFANODESC,';1003') END WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?")
                                objDbCmd.CommandText = objStrBuild.ToString
                                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("POSITION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CLng(strSplit(0))))
                                objDbCmd.Parameters(1).NumericScale = 0
                                objDbCmd.Parameters(1).Precision = 16
                                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("HPNUM", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 16, strSplit(1)))
                                objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                objStrBuild.Remove(0, objStrBuild.Length)
                                For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                                    objDbCmd.Parameters.Delete(lngLoop)
                                Next
                                p_blnFindAno = True
                            End If
                        End If
                    End If
                    ' Any still-pending item makes the method return True, even when it was also
                    ' marked 1003 on the last follow-up.
                    If (p_objPayItem.attributes.state = "pending") Then
                        blnPending = True
                    End If
                Next
                ' The commit is reached only after every item has been written. An error on any
                ' item leaves the whole response uncommitted, and the transaction level is handed
                ' to FreeDbContext instead.
                objDbCnx.CommitTrans()
            End If
            ' These lines run only on the normal path. After an error the same objects are
            ' released through FreeDbContext in Finally.
            objDbCmd = Nothing
            objDbCnx.Close()
            objDbCnx = Nothing
        Catch objEx1 As WebException
            ' A ProtocolError carrying a response means the server did answer, but with a
            ' non-success status. Other failures, such as connection or name-resolution errors,
            ' fall to code 106006.
            If objEx1.Status = WebExceptionStatus.ProtocolError AndAlso Not objEx1.Response Is Nothing Then
                Using objHttpResp As HttpWebResponse = CType(objEx1.Response, HttpWebResponse)
                ' For 400, 401 and 403 the server's body is read and put into the 106013 message.
                ' Any other status reports only its code and description, under 106012.
                If objHttpResp.StatusCode = HttpStatusCode.BadRequest OrElse objHttpResp.StatusCode = HttpStatusCode.Unauthorized OrElse objHttpResp.StatusCode = HttpStatusCode.Forbidden Then
                    Dim objReceiveStream As IO.Stream = objHttpResp.GetResponseStream()
                    Dim objReader As New StreamReader(objReceiveStream)
                    Dim strTmp As String = objReader.ReadToEnd
                    If Debug Then Console.WriteLine("Trustpair Response Error [{0}]", strTmp)
                    Me.RaiseComException("[106013] HTTP Trustpair STATUS CODE [" + CStr(objHttpResp.StatusCode) + "] HTTP Trustpair STATUS DESC : [" + strTmp + "]")
                Else
                    Me.RaiseComException("[106012] HTTP STATUS CODE : [" + CStr(objHttpResp.StatusCode) + "] HTTP STATUS DESC :[" + objHttpResp.StatusDescription + "]")
                End If
                End Using
            Else
                Me.RaiseComException("[106006]" + objEx1.Message)
            End If
        Catch objEx2 As Exception
            ' WriteStackTrace belongs to the instance, so only the first unexpected error on that
            ' instance carries the stack trace inside <!-- -->. Later errors carry just the
            ' message.
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[106011]" + objEx2.Message + "<!--" + objEx2.StackTrace + "-->")
            Else
                Me.RaiseComException("[106011]" + objEx2.Message)
            End If
        Finally
            ' Finally runs on every exit path, so the connection, command, any open recordset and
            ' the transaction level always reach FreeDbContext.
            Me.FreeDbContext(objDbRs, objDbCmd, objDbCnx, lngTransLevel)
            objNodeTmp = Nothing
        End Try
        ' Returns the value of blnPending at the end: False when nothing was pending in the
        ' database, otherwise whether the service's answer still held a pending item.
        Return blnPending
    End Function
    ''' <summary>
    ''' Fetches the state of the comma-separated response ids given by the caller and records each
    ''' one in DTSAFDATA and DTSAFDATA_STATUS for p_strIdJob. It does not read the database first
    ''' and writes no anomaly codes to DTSAFBANKFILECP. It reports errors under 101xxx codes and
    ''' returns nothing, so the caller cannot learn from it whether items are still pending.
    ''' </summary>
    Public Sub ImplFollowValidPayByTrustpair(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strResponseId As String, ByVal p_strIdJob As String)
        Dim objNodeTmp As XPathNavigator = Nothing
        Dim objDbCnx As ADODB.Connection = New ADODB.Connection
        Dim objDbCmd As ADODB.Command = New ADODB.Command
        Dim objStrBuild As New StringBuilder("", 1024)
        Dim lngLoop As Integer
        Dim lngTransLevel As Integer = 0
        Dim strCommonDir As String
        strCommonDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' These dump files are keyed by p_strIdJob, unlike the follow method, which keys them by
        ' file id.
        Dim strExportFile As String = strCommonDir + "\RALDEVIO\Trustpair\" & p_strIdJob & "follow_resp.json"
        Dim strExportReq As String = strCommonDir + "\RALDEVIO\Trustpair\" & p_strIdJob & "follow_req.json"
        Try
            If Debug Then
                If Not System.IO.Directory.Exists(strCommonDir + "\RALDEVIO") Then
                    System.IO.Directory.CreateDirectory(strCommonDir + "\RALDEVIO")
                End If
                If Not System.IO.Directory.Exists(strCommonDir + "\RALDEVIO\Trustpair") Then
                    System.IO.Directory.CreateDirectory(strCommonDir + "\RALDEVIO\Trustpair")
                End If
            End If
            ' The configuration and HTTP steps come before any database work, so a bad mode or a
            ' failed request ends the call without opening a connection.
            If (p_strMode = "TEST") Then
                objNodeTmp = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/test/followchecks")
                If objNodeTmp Is Nothing Then
                    Me.RaiseComException("[101015] createchecks node not found (test)")
                End If
            ElseIf (p_strMode = "PROD") Then
                objNodeTmp = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/prod/followchecks")
                If objNodeTmp Is Nothing Then
                    Me.RaiseComException("[101017] createchecks node not found (prod)")
                End If
            Else
                Me.RaiseComException("[101014] Unknown mode [" + p_strMode + "]")
            End If
            Dim strMethod As String = objNodeTmp.SelectSingleNode("method").Value
            Dim strEndPoint As String = objNodeTmp.SelectSingleNode("endpoint").Value
            Dim strResource As String = objNodeTmp.SelectSingleNode("resource").Value

            ' CHECK SERVER CERTIFICATE
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(ByVal se As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslerror As System.Net.Security.SslPolicyErrors)
                                                                                                                               If Debug Then Console.WriteLine("Policy Errors " + sslerror.ToString)
                                                                                                                               Return sslerror = System.Net.Security.SslPolicyErrors.None
                                                                                                                           End Function)

            Net.ServicePointManager.Expect100Continue = True
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            If Debug Then
                File.WriteAllText(strExportReq, strEndPoint + strResource + "?limit=100&ids=" + p_strResponseId)
            End If

            Dim objHttpRequest As HttpWebRequest
            ' p_strResponseId goes into the query exactly as the caller passes it. It is expected
            ' in the same comma-joined form that the follow method builds from DTSAFDATA.
            objHttpRequest = HttpWebRequest.Create(strEndPoint + strResource + "?limit=100&ids=" + p_strResponseId)
            objHttpRequest.Headers.Add("Authorization", "Bearer " + p_strToken)
            objHttpRequest.ContentType = "application/json"
            objHttpRequest.Method = strMethod

            Dim objHttpResponse As HttpWebResponse = objHttpRequest.GetResponse()
            Dim strCharacterSet As String = objHttpResponse.CharacterSet
            Dim objReponseEncoding As Encoding = Nothing
            If Not String.IsNullOrEmpty(strCharacterSet) Then
                If strCharacterSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso strCharacterSet.IndexOf("8") > 0 Then
                    objReponseEncoding = Encoding.UTF8
                Else
                    objReponseEncoding = Encoding.ASCII
                End If
            Else
                objReponseEncoding = Encoding.UTF8
            End If
            Dim strContent As String = ""
            Using objSr As New StreamReader(objHttpResponse.GetResponseStream(), objReponseEncoding)
                strContent = objSr.ReadToEnd
            End Using

            If Debug Then
                File.WriteAllText(strExportFile, strContent)
            End If


            Dim objListPay As LIST_PAYMENT_CHECKS_CREA_REP = New LIST_PAYMENT_CHECKS_CREA_REP
            Dim objPayment As UNIT_PAYMENT_CHECKS_CREA_REP = New UNIT_PAYMENT_CHECKS_CREA_REP
            objListPay = CType(MyBase.ConvertJsonToObject(strContent, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)

            ' The connection is opened only after the response has been parsed, so it is never
            ' held open while the service call is in flight.
            objDbCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            objDbCnx.Open(Dsn_Fi)
            InitConnection(objDbCnx)
            lngTransLevel = objDbCnx.BeginTrans
            objDbCmd.ActiveConnection = objDbCnx
            ' Each item gets the same current-state update and history insert as in
            ' ImplFollowCtrlPayByTrustpair, whatever its state.
            For Each p_objPayItem In objListPay.data
                Dim strMotif As String = m_GetMotif(p_objPayItem)

                objStrBuild.Append("UPDATE DTSAFDATA SET ELMNTSTATUS = ?, ELMNTSTATUSMOTIF = ?, ELMNTSTATUSDATE = {fn now()} WHERE IDJOB = ? AND ELMNTID = ? ")
                objDbCmd.CommandText = objStrBuild.ToString
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUS", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_objPayItem.attributes.state))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUSMOTIF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 2000, strMotif))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTID", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_objPayItem.attributes.payment_id))
                objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                objStrBuild.Remove(0, objStrBuild.Length)
                For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                    objDbCmd.Parameters.Delete(lngLoop)
                Next

                objStrBuild.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                objDbCmd.CommandText = objStrBuild.ToString
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 128, p_objPayItem.attributes.payment_id))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTSTATUS", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_objPayItem.attributes.state))
                objDbCmd.Parameters.Append(objDbCmd.CreateParameter("ELMNTMOTIF", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 2000, strMotif))
                objDbCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                objStrBuild.Remove(0, objStrBuild.Length)
                For lngLoop = objDbCmd.Parameters.Count - 1 To 0 Step -1
                    objDbCmd.Parameters.Delete(lngLoop)
                Next
            Next
            ' All items are committed together. An exception on any row skips this line and leaves
            ' the transaction to FreeDbContext.
            objDbCnx.CommitTrans()
            objDbCmd = Nothing
            objDbCnx.Close()
            objDbCnx = Nothing
            Exit Sub
        Catch objEx1 As WebException
            If objEx1.Status = WebExceptionStatus.ProtocolError AndAlso Not objEx1.Response Is Nothing Then
                Using objHttpResp As HttpWebResponse = CType(objEx1.Response, HttpWebResponse)
                If objHttpResp.StatusCode = HttpStatusCode.BadRequest OrElse objHttpResp.StatusCode = HttpStatusCode.Unauthorized OrElse objHttpResp.StatusCode = HttpStatusCode.Forbidden Then
                    Dim objReceiveStream As IO.Stream = objHttpResp.GetResponseStream()
                    Dim objReader As New StreamReader(objReceiveStream)
                    Dim strTmp As String = objReader.ReadToEnd
                    If Debug Then Console.WriteLine("Response Error [{0}]", strTmp)
                    ' Unlike code 106013 in the follow method, this message holds only the
                    ' server's body, without the status code.
                    Me.RaiseComException("[101013]" + strTmp)
                Else
                    Me.RaiseComException("[101012] HTTP STATUS CODE : [" + CStr(objHttpResp.StatusCode) + "] HTTP STATUS DESC :[" + objHttpResp.StatusDescription + "]")
                End If
                End Using
            Else
                Me.RaiseComException("[101006]" + objEx1.Message)
            End If
        Catch objEx2 As Exception
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[101011]" + objEx2.Message + "<!--" + objEx2.StackTrace + "-->")
            Else
                Me.RaiseComException("[101011]" + objEx2.Message)
            End If
        Finally
            ' FreeDbContext takes a recordset argument, but this method never opens one, so it is
            ' given Nothing.
            Dim objDbRs As ADODB.Recordset = Nothing
            Me.FreeDbContext(objDbRs, objDbCmd, objDbCnx, lngTransLevel)
            objNodeTmp = Nothing
        End Try
    End Sub
End Class

' Posts a JSON payload to a sendfile endpoint whose base URL comes from the fcs client
' configuration, then stores the id returned by the server in DTSAFBANKFILE.FILEREFEXT for the
' given FILE_ID. The securitylevel setting, http or https, chooses which servicehost key supplies
' that URL. The request is authenticated with TransportToken when it is set; otherwise a token is
' generated after logging in through the fcs client. The caller's ADODB command is reused for the
' update. Configuration, HTTP and server errors each go to RaiseComException with their own
' message or code.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Xml.XPath
Imports Sage.fcs.client
Imports Sage.fcs.client.Public

Partial Public Class ImplMANAGEFILE
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' p_oCmd must already have an active connection, because only its CommandText is set before
    ''' Execute. p_strFileId selects the DTSAFBANKFILE row that is updated.
    ''' </summary>
    Private Sub m_SentToFrpCom(ByVal p_strJsonData As String, ByRef p_oCmd As ADODB.Command, p_strFileId As String)
        '************************************************************
        'Purpose: 
        'Inputs:  
        'Outputs: 
        'Return : 
        '************************************************************
        'Date     : 13/12/2024
        'Revision : 
        '************************************************************
        Dim l_strUrlSendRemittance As String = ""
        Dim l_objNav As XPathNavigator
        Dim l_strSecurityLevel As String
        Dim l_FrpComSignResp As DTSCOMMONPAY.FRPCOMSIGN.FRPRESP

        ' m_objNavFcsClientConfig must already hold the loaded client configuration; each lookup
        ' calls RaiseComException and exits when its key is absent.
        l_objNav = m_objNavFcsClientConfig.SelectSingleNode("/configuration/appSettings/add[@key = 'securitylevel']")
        If l_objNav Is Nothing Then
            RaiseComException("securitylevel not found, please check Sage.fcs.client.dll.config.")
            Exit Sub
        Else
            l_strSecurityLevel = l_objNav.GetAttribute("value", "")
            If l_strSecurityLevel <> "http" AndAlso l_strSecurityLevel <> "https" Then
                RaiseComException("securitylevel should be http or https, please check Sage.fcs.client.dll.config.")
                Exit Sub
            End If
            ' The key name is built from the security level; for example, https gives
            ' https_servicehost_SXSABCPServer_priv.
            l_objNav = m_objNavFcsClientConfig.SelectSingleNode("/configuration/appSettings/add[@key = '" + l_strSecurityLevel + "_servicehost_SXSABCPServer_priv']")
            If l_objNav Is Nothing Then
                RaiseComException(l_strSecurityLevel + "_servicehost_SXSABCPServer_priv not found, please check Sage.fcs.client.dll.config.")
                Exit Sub
            Else
                l_strUrlSendRemittance = l_objNav.GetAttribute("value", "")
            End If
        End If

        If String.IsNullOrWhiteSpace(l_strUrlSendRemittance) Then
            RaiseComException("Url for Sage XRT Solutions Advanced Communication not found.")
            Exit Sub
        Else
            ' A configured base ending in :8443 becomes :8443/BCPPROD/sendfile.
            l_strUrlSendRemittance = l_strUrlSendRemittance + "/BCPPROD/sendfile"
        End If

        Try
            ' These ServicePointManager settings apply to the whole process, not just this
            ' request. The callback accepts a certificate only when sslerror is None, and only TLS
            ' 1.2 is allowed.
            ServicePointManager.ServerCertificateValidationCallback = _
                Function(se As Object, cert As X509Certificates.X509Certificate, chain As X509Certificates.X509Chain, sslerror As SslPolicyErrors)
                    If Debug Then Console.WriteLine("Policy Errors " & sslerror.ToString())
                    Return sslerror = SslPolicyErrors.None
                End Function
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            If Debug Then Console.WriteLine("FrpUrl : [" + l_strUrlSendRemittance + "]")
            Dim l_oHTTWReq As HttpWebRequest = CType(WebRequest.Create(l_strUrlSendRemittance), HttpWebRequest)
            Dim encodedData As Byte()
            ' Without a stored TransportToken, DoLoginService for TransportWorkgroup runs before
            ' GenerateToken. The SageAuth value it returns is used for this request only and is
            ' not assigned to TransportToken here.
            If String.IsNullOrWhiteSpace(TransportToken) Then
                Dim fcsClient As SageFcsClient = New SageFcsClient()
                Dim doLoginReq As DoLoginServiceReq = New DoLoginServiceReq()
                doLoginReq.servicename = ServiceName.SAGEFCSSERVICE
                doLoginReq.workgroup = TransportWorkgroup
                fcsClient.DoLoginService(doLoginReq)

                Dim tokenReq As GenerateTokenReq = New GenerateTokenReq()
                tokenReq.username = TransportUser
                Dim tokenRep As GenerateTokenRep = CType(fcsClient.GenerateToken(tokenReq), GenerateTokenRep)
                l_oHTTWReq.Headers.Add("SageAuth", tokenRep.usertoken.SageAuth)
            Else
                l_oHTTWReq.Headers.Add("SageAuth", TransportToken)
            End If
            l_oHTTWReq.Headers.Add("SageUser", TransportUser)
            l_oHTTWReq.Headers.Add("SageWkGrp", TransportWorkgroup)

            l_oHTTWReq.Method = "POST"
            ' ContentLength is the UTF-8 byte count, not the character count; for example, "é"
            ' counts as 2.
            encodedData = System.Text.Encoding.UTF8.GetBytes(p_strJsonData)
            l_oHTTWReq.ContentType = "application/json"
            l_oHTTWReq.ContentLength = encodedData.Length

            Dim requestStream As Stream
            ' Get the request stream.
            requestStream = l_oHTTWReq.GetRequestStream()

            ' Write the data to the request stream.
            Try
                requestStream.Write(encodedData, 0, encodedData.Length)
            Finally
                ' Closing the stream in Finally ends the request body before GetResponse is
                ' called.
                requestStream.Close()
            End Try

            Dim l_resp As HttpWebResponse = CType(l_oHTTWReq.GetResponse(), HttpWebResponse)
            Dim characterSet As String = l_resp.CharacterSet
            Dim encoding As System.Text.Encoding = Nothing
            If Not String.IsNullOrEmpty(characterSet) Then
                ' utf-8 or UTF8 selects UTF-8; any other declared charset falls back to ASCII,
                ' including utf-16, which has no "8"; no charset at all means UTF-8.
                encoding = If(characterSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso characterSet.IndexOf("8") > 0, System.Text.Encoding.UTF8, System.Text.Encoding.ASCII)
            Else
                encoding = System.Text.Encoding.UTF8
            End If
            Using reader As New StreamReader(l_resp.GetResponseStream(), encoding)
                Dim respBody As String = reader.ReadToEnd()
                If Debug Then Console.WriteLine("Response [{0}]", respBody)
                l_FrpComSignResp = CType(ConvertJsonToObject(respBody, "FRPCOMSIGNRESP"), DTSCOMMONPAY.FRPCOMSIGN.FRPRESP)

                ' A non-zero error.number is raised with the server's description, and the
                ' FILEREFEXT update is skipped.
                If l_FrpComSignResp.error.number <> 0 Then
                    RaiseComException(l_FrpComSignResp.error.description)
                Else
                    Dim l_intNbRec As Object = Nothing
                    Try
                        'stockage du bankreffile reffile return par le frp dans la table 
                        p_oCmd.CommandText = "UPDATE DTSAFBANKFILE SET FILEREFEXT = '" + Replace(l_FrpComSignResp.id, "'", "''") + "' WHERE FILE_ID ='" + Replace(p_strFileId, "'", "''") + "'"
                        ' A failed update is swallowed and printed only in Debug mode, so a send
                        ' that succeeded is not reported as an error.
                        p_oCmd.Execute(l_intNbRec, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    Catch ex As Exception
                        If Debug Then Console.WriteLine("Error RefExt storage [{0}]", ex.Message)
                    End Try
                End If
            End Using
        Catch ex As WebException
            ' A protocol error with a response means the server answered with a non-success
            ' status. A 400 is raised with the raw body; any other status is raised with code
            ' 5003, the numeric status and its description.
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso ex.Response IsNot Nothing Then
                Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Try
                    If response.StatusCode = HttpStatusCode.BadRequest Then
                        Dim l_bodyStream As Stream = response.GetResponseStream()
                        Dim l_Body As String
                        Using l_bodyReader As New StreamReader(l_bodyStream)
                            l_Body = l_bodyReader.ReadToEnd()
                        End Using
                        If Debug Then Console.WriteLine("Response Error [{0}]", l_Body)
                        RaiseComException(l_Body)
                    Else
                        RaiseComException("[5003] HTTP STATUS CODE : [" + CStr(response.StatusCode) + "] HTTP STATUS DESC :[" + response.StatusDescription + "]")
                    End If
                Finally
                    ' The response is closed in Finally, so it is released whichever branch runs.
                    response.Close()
                End Try
            Else
                ' WebExceptions without a protocol-error response, such as timeouts or
                ' name-resolution failures, are reported with code 5004.
                RaiseComException("[5004] " + ex.Message)
            End If
        Catch ex As Exception
            ' Any other exception thrown inside the Try block, for example one from the JSON
            ' conversion, is reported with code 5005 and its message.
            RaiseComException("[5005] " + ex.Message)
        End Try
    End Sub
End Class

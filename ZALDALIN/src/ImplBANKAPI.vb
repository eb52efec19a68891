Imports System.Xml
Imports System.Xml.XPath
Imports DTSCOMMONPAY.BANKAPISTRUCTURE
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Security
Imports System.Text
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Globalization

''' <summary>
''' Debug, read as Me.Debug, is inherited from BASE. When it is True, the methods write trace lines
''' to the console, and those lines include request bodies, bank responses and certificate lookup
''' misses.
''' </summary>
Public Class ImplBANKAPI
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Per-instance navigator over the read-only profile document. Every bank lookup in this class
    ''' runs an XPath query against it, so it must be set by the constructor before any other member
    ''' is used.
    ''' </summary>
    Private m_objNavXml As XPathNavigator = Nothing
    ''' <summary>
    ''' TLS client certificate for the certificate flow. It is Shared, so the first successful store
    ''' lookup is reused by every later instance and call. A failed lookup leaves it Nothing, and
    ''' the next call searches the stores again.
    ''' </summary>
    Private Shared m_certNatixisAuth As X509Certificate2 = Nothing
    ''' <summary>
    ''' Signing certificate for the certificate flow, cached the same way as the client certificate.
    ''' It is loaded together with the exported key held in m_strNatixisPKSign, and the two are only
    ''' ever set together.
    ''' </summary>
    Private Shared m_certNatixisSign As X509Certificate2 = Nothing
    ''' <summary>
    ''' Private key of the signing certificate, exported as XML with its private parameters when
    ''' that certificate is first loaded. The signing code imports it into a new provider whenever
    ''' the certificate's own key lives in a provider of a different type.
    ''' </summary>
    Private Shared m_strNatixisPKSign As String = ""

#Region "public functions"


    ''' <summary>
    ''' Locates the install folder through a machine-wide registry value and loads the profile file
    ''' from that folder. Each instance parses the file again, so edits to the profile take effect
    ''' for objects created after the change.
    ''' </summary>
    Public Sub New()
        If (m_objNavXml Is Nothing) Then
            Dim _xmlStream As XPathDocument
            Dim objKey As RegistryKey
            Dim strPath As String = ""
            ' The key is opened read-only and closed straight away. If the key does not exist,
            ' strPath stays empty.
            objKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")
            If (Not objKey Is Nothing) Then
                strPath = objKey.GetValue("INSTALLPATH").ToString()
                objKey.Close()
            End If
            ' Adds a trailing backslash only when the last character is not already one, so
            ' "C:\App" becomes "C:\App\" and "C:\App\" is left unchanged.
            If (String.Compare(strPath.Substring(strPath.Length - 1, 1), "\") <> 0) Then
                strPath = strPath & "\"
            End If


            ' The whole profile is read into memory here. Later methods do not touch the file, so
            ' a missing or malformed file surfaces from the constructor rather than from a payment
            ' call.
            _xmlStream = New XPathDocument(strPath & "\dtspay_profilsapi.xml")
            m_objNavXml = _xmlStream.CreateNavigator()
        End If

    End Sub

    ''' <summary>
    ''' Builds a JSON array with one object per bank, holding its code, its description and its
    ''' payment security block. The caller can list the banks and hand back a code that the other
    ''' methods can resolve.
    ''' </summary>
    Public Function ImplGetListBank() As String
        Dim objNodeIter As XPathNodeIterator = Nothing
        Dim strList As String = ""
        Dim objTmp As XPathNavigator = Nothing

        Try
            ' Each match is an id element, so the child paths code and desc are read from it, and
            ' ../pay reaches the sibling pay element of the same bank.
            objNodeIter = m_objNavXml.Select("/bank_list/bank/id")
            ' On récupère chacun des nodes
            While (objNodeIter.MoveNext())
                If (Not String.IsNullOrEmpty(strList)) Then
                    strList = strList & ","
                End If
                ' A comma goes before every object except the first. With two banks the result
                ' reads [{"code":"A",...},{"code":"B",...}]. The code and desc texts are trimmed
                ' but are otherwise inserted as they stand.
                strList = strList & "{""code"":""" & objNodeIter.Current.SelectSingleNode("code").Value.Trim() & """,""desc"":""" & objNodeIter.Current.SelectSingleNode("desc").Value.Trim() & ""","
                ' A bank without a pay/secu/test block gets an empty string in place of the
                ' block's markup, which is then converted and encoded the same way as a real
                ' block.
                objTmp = objNodeIter.Current.SelectSingleNode("../pay/secu/test")
                ' secu carries the whole security block, converted from XML to JSON and then
                ' Base64-encoded. The caller therefore receives it as one opaque string.
                strList = strList & """secu"":""" & JsonToBase64(ConvertXmlToJson(If(objTmp Is Nothing, "", objTmp.OuterXml))) & """"
                strList = strList & "}"
            End While
        Catch ex As Exception
            ' The stack trace is attached inside an HTML comment only on the first error that
            ' reaches this path. This class sets WriteStackTrace to True and never clears it, so
            ' every later error carries only the message.
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[100000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[100000]" & ex.Message)
            End If
        Finally
            objNodeIter = Nothing
            objTmp = Nothing
        End Try


        ' When the profile lists no banks, the loop never runs and the result is "[]".
        Return "[" & strList & "]"
    End Function

    ''' <summary>
    ''' Gets an OAuth access token for the certificate flow using the client-credentials grant, and
    ''' returns it Base64-encoded by TxtToBase64Enc. That value is what ImplSendPayInitRequest later
    ''' receives as p_strCode. No other bank code produces a token here, so it falls through to the
    ''' empty-result error at the end.
    ''' </summary>
    Public Function ImplInitBankApiToken(ByVal p_strBank As String) As String
        Dim strRet As String = ""
        Dim objTmpXml As XPathNavigator = Nothing

        Try
            ' p_strBank is placed between double quotes inside the XPath predicate, so it is
            ' matched exactly against the code text. This same lookup opens every public method
            ' except ImplGetListBank.
            objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../pay/secu/test")
            If (objTmpXml Is Nothing) Then
                RaiseComException("PROFIL : UNKNOWN SECURITY FOR BANK [" & p_strBank & "]")
            ElseIf (String.Compare(p_strBank, "NATIXIS") = 0) Then
                ' The SelectSingleNode(...).Value chains need every listed element to exist. A
                ' missing element throws, and the error is reported with code [100001].
                Dim strAuthCertSerialNumber As String = objTmpXml.SelectSingleNode("cert/auth").Value
                Dim strAccessToken_Method As String = objTmpXml.SelectSingleNode("token/access/method").Value
                Dim strAccessToken_Endpoint As String = objTmpXml.SelectSingleNode("token/access/endpoint").Value
                Dim strAccessToken_Resource As String = objTmpXml.SelectSingleNode("token/access/resource").Value
                Dim strAccessToken_ClientId As String = objTmpXml.SelectSingleNode("token/access/parameters/param[name = ""client_id""]/val").Value
                Dim strAccessToken_ClientSecret As String = objTmpXml.SelectSingleNode("token/access/parameters/param[name = ""client_secret""]/val").Value

                ' ServicePointManager settings apply to the whole process. This handler, which
                ' accepts a server certificate only when there are no policy errors, replaces any
                ' handler set before it, and TLS 1.2 becomes the only protocol offered for later
                ' requests in any code.
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(
                                            Function(ByVal se As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslerror As SslPolicyErrors) As Boolean
                                                If (Me.Debug = True) Then
                                                    Console.WriteLine("Policy Errors " & sslerror.ToString())
                                                End If
                                                Return sslerror = SslPolicyErrors.None
                                            End Function)
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Dim _request As HttpWebRequest = WebRequest.Create(strAccessToken_Endpoint & strAccessToken_Resource)
                ' The two lookups search the current user's stores first and then the machine's
                ' stores. Once a certificate is found, later calls skip the search even if the
                ' serial number in the profile changes.
                If (m_certNatixisAuth Is Nothing) Then
                    m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "CurrentUser")
                    If (m_certNatixisAuth Is Nothing) Then
                        m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "LocalMachine")
                    End If
                    If ((m_certNatixisAuth Is Nothing) AndAlso (Me.Debug = True)) Then
                        Console.WriteLine("Certificate with serial number [{0}] not found.", strAuthCertSerialNumber)
                    End If
                End If
                _request.ClientCertificates.Add(m_certNatixisAuth)
                ' The client id and client secret are joined with a colon and encoded through
                ' JsonToBase64 to form the Basic credential.
                _request.Headers.Add("Authorization", "Basic " & JsonToBase64(strAccessToken_ClientId & ":" & strAccessToken_ClientSecret))
                _request.Method = strAccessToken_Method


                'In this process the body should be grant_type=client_credentials
                Dim _postdata = "grant_type=client_credentials"
                ' ContentLength has to equal the number of bytes written, and it has to be set
                ' before GetRequestStream. The request stream must also be closed before
                ' GetResponse sends the request.
                Dim _postbytes As Byte() = New ASCIIEncoding().GetBytes(_postdata)
                _request.ContentType = "application/x-www-form-urlencoded"
                _request.ContentLength = _postbytes.Length

                Dim _requeststream As Stream = _request.GetRequestStream()
                _requeststream.Write(_postbytes, 0, _postbytes.Length)
                _requeststream.Close()

                'Now for proccessing the response
                Dim _res As System.Net.HttpWebResponse = _request.GetResponse()
                ' Chooses how the response is decoded. "utf-8" starts with utf and has an "8" at
                ' index 4, so it is read as UTF-8. "utf-16" and "ISO-8859-1" both fall to ASCII. A
                ' missing charset also means UTF-8.
                Dim _charset As String = _res.CharacterSet
                Dim _encoding As System.Text.Encoding = Nothing
                If Not String.IsNullOrEmpty(_charset) Then
                    If (_charset.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) = True) AndAlso (_charset.IndexOf("8") > 0) Then
                        _encoding = System.Text.Encoding.UTF8
                    Else
                        _encoding = System.Text.Encoding.ASCII
                    End If
                Else
                    _encoding = System.Text.Encoding.UTF8
                End If
                Using _streamReader As StreamReader = New StreamReader(_res.GetResponseStream(), _encoding)
                    Dim _returnstring As String = _streamReader.ReadToEnd()
                    ' The dotted key "jwt.user.body" is shortened to "jwt" wherever it appears in
                    ' the response text, before ConvertJsonToObject maps the JSON onto
                    ' NATIXIS_TOKEN. Only access_token is kept from the result.
                    Dim _natixis_token As NATIXIS_TOKEN = ConvertJsonToObject(_returnstring.Replace("jwt.user.body", "jwt"), "NATIXIS_TOKEN")

                    strRet = _natixis_token.access_token
                End Using
            End If

        Catch ex As WebException
            ' An HTTP error answer arrives as a ProtocolError that carries a response. Status 400
            ' passes on the bank's error body under code [100003], and any other status passes on
            ' the code and description under [100002]. Failures with no response, such as a
            ' timeout, a name lookup failure or a TLS handshake failure, are reported under
            ' [100006].
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                If resp.StatusCode = HttpStatusCode.BadRequest Then
                    Dim respStream As Stream = resp.GetResponseStream()
                    Dim strResp As String = New StreamReader(respStream).ReadToEnd()
                    If (Me.Debug = True) Then
                        Console.WriteLine("Response Error [{0}]", strResp)
                    End If

                    RaiseComException("[100003]" & strResp)
                Else
                    RaiseComException("[100002] HTTP STATUS CODE : [" & resp.StatusCode & "] HTTP STATUS DESC :[" & resp.StatusDescription & "]")
                End If
            Else
                RaiseComException("[100006]" & ex.Message)
            End If
        Catch ex As Exception
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[100001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[100001]" & ex.Message)
            End If
        Finally
            objTmpXml = Nothing
        End Try

        ' An empty token means no branch produced a value, for example for a bank that has a
        ' profile entry but no token flow here. This check reports that case separately from the
        ' transport errors above.
        If (String.IsNullOrWhiteSpace(strRet) = True) Then
            RaiseComException("CANNOT HAVE RESPONSE FOR INIT TOKEN FROM BANK [" & p_strBank & "]")
        End If

        Return TxtToBase64Enc(strRet)
    End Function

    ''' <summary>
    ''' Starts a payment. In the jwt flow, p_strCode is an authorization code, and the result is the
    ''' bank's JSON challenge, Base64-encoded for ImplGetOtpInfo. In the certificate flow, p_strCode
    ''' is the encoded token from ImplInitBankApiToken, and the result is Base64 JSON holding
    ''' location, code and guid for ImplSendPayValidRequest.
    ''' </summary>
    Public Function ImplSendPayInitRequest(ByVal p_strBank As String, ByVal p_strCode As String, ByVal p_strTrnData As String, ByVal p_strRedirectUrlAddOn As String) As String
        Dim strRet As String = ""
        Dim objTmpXml As XPathNavigator = Nothing
        Dim clnt As WebClient = Nothing


        Try
            objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../pay/secu/test")
            If (objTmpXml Is Nothing) Then
                RaiseComException("PROFIL : UNKNOWN SECURITY FOR BANK [" & p_strBank & "]")
            ElseIf (String.Compare(p_strBank, "BBVAES") = 0) Then
                Dim strAccessToken_Method As String = objTmpXml.SelectSingleNode("token/access/method").Value
                Dim strAccessToken_Endpoint As String = objTmpXml.SelectSingleNode("token/access/endpoint").Value
                Dim strAccessToken_Resource As String = objTmpXml.SelectSingleNode("token/access/resource").Value
                Dim strAccessToken_Authorization As String = objTmpXml.SelectSingleNode("token/access/parameters/param[name = ""Authorization""]/val").Value
                Dim strAccessToken_GrantType As String = objTmpXml.SelectSingleNode("token/access/parameters/param[name = ""grant_type""]/val").Value
                Dim strAccessToken_RedirectUri As String = objTmpXml.SelectSingleNode("token/access/parameters/param[name = ""redirect_uri""]/val").Value
                ' Same process-wide certificate policy as in the certificate flow, but this
                ' handler writes no trace.
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(
                                                        Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As SslPolicyErrors) As Boolean
                                                            Return sslerror = SslPolicyErrors.None
                                                        End Function)
                clnt = New WebClient()
                ' In this flow the Basic credential is taken ready-encoded from the profile,
                ' unlike the certificate flow, which builds it from the client id and secret.
                clnt.Headers.Add("Authorization", "Basic " & strAccessToken_Authorization)
                clnt.QueryString.Add("grant_type", strAccessToken_GrantType)
                clnt.QueryString.Add("code", p_strCode)
                ' The redirect URI sent here has to match the one used to obtain p_strCode. The
                ' add-on query is appended only when p_strRedirectUrlAddOn is exactly "YES", so
                ' "yes" or "Y" leave the URI as configured.
                clnt.QueryString.Add("redirect_uri", strAccessToken_RedirectUri & If(String.Compare(p_strRedirectUrlAddOn, "YES") = 0, "?redirecturladdon=YES", ""))

                If (Me.Debug = True) Then
                    Console.WriteLine("URL [{0}], METHOD [{1}]", strAccessToken_Endpoint & strAccessToken_Resource, strAccessToken_Method)
                End If

                ' The QueryString collection is both appended to the address by WebClient and
                ' passed to UploadValues as the form body, so grant_type, code and redirect_uri
                ' are sent in both places.
                Dim rspns As Byte() = clnt.UploadValues(strAccessToken_Endpoint & strAccessToken_Resource, strAccessToken_Method, clnt.QueryString)
                Dim strTmpResp As String = Encoding.UTF8.GetString(rspns)

                If (Me.Debug = True) Then
                    Console.WriteLine("Response [{0} characters]", strTmpResp.Length)
                End If

                clnt = Nothing
                Dim bbvaes_token As BBVAES_TOKEN
                bbvaes_token = ConvertJsonToObject(strTmpResp, "BBVAES_TOKEN")

                ' After the token call, objTmpXml is pointed at the bank's inst/test block, which
                ' gives the method, endpoint and resource for the payment call.
                objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../inst/test")
                If (objTmpXml Is Nothing) Then
                    RaiseComException("PROFIL : UNKNOWN INSTANT PAY FOR BANK [" & p_strBank & "]")
                Else
                    strAccessToken_Method = objTmpXml.SelectSingleNode("method").Value
                    strAccessToken_Endpoint = objTmpXml.SelectSingleNode("endpoint").Value
                    strAccessToken_Resource = objTmpXml.SelectSingleNode("resource").Value

                    clnt = New WebClient()
                    clnt.Headers.Add("Accept", "application/json")
                    clnt.Headers.Add("Content-Type", "application/json")
                    ' The scheme word "jwt" stands in front of the access token in place of the
                    ' usual "Bearer".
                    clnt.Headers.Add("Authorization", "jwt " & bbvaes_token.access_token)

                    Dim strTrnData As String = m_ConvertFcsTrnToBankTrn(p_strBank, p_strTrnData)

                    If (Me.Debug = True) Then
                        Console.WriteLine("URL [{0}], METHOD [{1}], DATA [{2}]", strAccessToken_Endpoint & strAccessToken_Resource, strAccessToken_Method, strTrnData)
                    End If

                    Try
                        ' A successful response is discarded, which leaves strRet empty and
                        ' triggers the "CANNOT HAVE RESPONSE" error at the end. The only outcome
                        ' that produces a result is the status 428 branch below, whose body
                        ' becomes the challenge.
                        clnt.UploadString(strAccessToken_Endpoint & strAccessToken_Resource, strAccessToken_Method, strTrnData)
                    Catch ex As WebException
                        If (ex.Response Is Nothing) Then
                            RaiseComException("[100005]" & ex.Message)
                        Else
                            Dim _resp As HttpWebResponse = ex.Response
                            ' HttpStatusCode has no named member used here, so 428 is cast from
                            ' its number. Its response body is read in full and becomes the
                            ' method's result after JsonToBase64.
                            If (_resp.StatusCode = CType(428, HttpStatusCode)) Then
                                Dim respStream = _resp.GetResponseStream()
                                strTmpResp = New StreamReader(respStream).ReadToEnd()

                                If (Me.Debug = True) Then
                                    Console.WriteLine("Response [{0}]", strTmpResp)
                                End If

                                strRet = JsonToBase64(strTmpResp)
                            Else
                                RaiseComException("[100004] HTTP STATUS CODE : [" & _resp.StatusCode & "] HTTP STATUS DESC :[" & _resp.StatusDescription & "]")
                            End If
                        End If
                    End Try
                    clnt = Nothing
                End If
            ElseIf (String.Compare(p_strBank, "NATIXIS") = 0) Then
                ' The profile holds a serial number for the TLS client certificate and both a
                ' serial number and an optional SHA-256 thumbprint for the signing certificate.
                ' The thumbprint is used only as the keyId in the Signature header.
                Dim strAuthCertSerialNumber As String = objTmpXml.SelectSingleNode("cert/auth").Value
                Dim strSignCertSerialNumber As String = objTmpXml.SelectSingleNode("cert/sign/serialnumber").Value
                Dim strSignCertThumbprint As String = objTmpXml.SelectSingleNode("cert/sign/thumbprintsha256").Value

                If (m_certNatixisAuth Is Nothing) Then
                    m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "CurrentUser")
                    If (m_certNatixisAuth Is Nothing) Then
                        m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "LocalMachine")
                    End If
                    If ((m_certNatixisAuth Is Nothing) AndAlso (Me.Debug = True)) Then
                        Console.WriteLine("Certificate with serial number [{0}] not found.", strAuthCertSerialNumber)
                    End If
                End If
                If (m_certNatixisSign Is Nothing) Then
                    m_certNatixisSign = m_GetCert(strSignCertSerialNumber, "CurrentUser")
                    If (m_certNatixisSign Is Nothing) Then
                        m_certNatixisSign = m_GetCert(strSignCertSerialNumber, "LocalMachine")
                    End If
                    If ((m_certNatixisSign Is Nothing) AndAlso (Me.Debug = True)) Then
                        Console.WriteLine("Certificate with serial number [{0}] not found.", strSignCertSerialNumber)
                    End If
                    ' The key export runs only in the same block that first loads the signing
                    ' certificate, so m_strNatixisPKSign and m_certNatixisSign stay in step across
                    ' calls.
                    m_strNatixisPKSign = m_certNatixisSign.PrivateKey.ToXmlString(True)
                End If

                ' The pain.001 XML is built once. The Digest hash and the request body below are
                ' both taken from this same string.
                Dim strTrnData As String = m_ConvertFcsTrnToBankTrn(p_strBank, p_strTrnData)
                Dim utf8EncodingObj As UTF8Encoding = New UTF8Encoding()
                ' The Digest header covers these UTF-8 bytes, which are the body written below.
                Dim encodedDataBytes As Byte() = utf8EncodingObj.GetBytes(strTrnData)
                Dim hashedDataBytes As Byte()
                Using hash As SHA256 = SHA256.Create()
                    hashedDataBytes = hash.ComputeHash(encodedDataBytes)
                End Using

                ' Unlike the jwt flow, this path does not check for a missing inst/test block. A
                ' missing block throws on the next line and is reported as [100001].
                objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../inst/test")
                Dim strPaymentCreation_Method As String = objTmpXml.SelectSingleNode("method").Value
                Dim strPaymentCreation_Endpoint As String = objTmpXml.SelectSingleNode("endpoint").Value
                Dim strPaymentCreation_Resource As String = objTmpXml.SelectSingleNode("resource").Value

                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(
                                            Function(ByVal se As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslerror As SslPolicyErrors) As Boolean
                                                If (Me.Debug = True) Then
                                                    Console.WriteLine("Policy Errors " & sslerror.ToString())
                                                End If
                                                Return sslerror = SslPolicyErrors.None
                                            End Function)
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Dim _request As HttpWebRequest = WebRequest.Create(strPaymentCreation_Endpoint & strPaymentCreation_Resource)
                _request.ClientCertificates.Add(m_certNatixisAuth)

                ' A new GUID per request serves as X-Request-Id. It is returned to the caller, who
                ' hands it back so that the status request in ImplSendPayValidRequest repeats the
                ' same id.
                Dim _requestguid As String = Guid.NewGuid.ToString()
                ' p_strCode is passed through Base64ToTxtEnc before use as the bearer token;
                ' ImplInitBankApiToken applied TxtToBase64Enc to the token it returned.
                _request.Headers.Add("Authorization", "Bearer " & Base64ToTxtEnc(p_strCode))
                _request.Headers.Add("X-Request-Id", _requestguid)
                _request.Headers.Add("Digest", "SHA-256=" & Convert.ToBase64String(hashedDataBytes))

                ' Builds the text to be signed: three lines joined by a line feed, with no line
                ' feed at the end. For a POST to /payments it reads "x-request-id: <guid>", then
                ' "digest: SHA-256=<base64>", then "(request-target): post /payments". The header
                ' values are read back from the request so they match exactly what is sent, and
                ' only the resource path, without the endpoint host, appears in the last line.
                Dim _headersignature = String.Format("x-request-id: {0}{1}digest: {2}{3}(request-target): {4} {5}",
                    _request.Headers("X-Request-Id").ToString(), vbLf,
                    _request.Headers("Digest").ToString(), vbLf,
                    strPaymentCreation_Method.ToLower(), strPaymentCreation_Resource)

                Dim _signaturebytes As Byte() = utf8EncodingObj.GetBytes(_headersignature)
                Dim _signaturehasheddatabytes As Byte()
                Using hash As SHA256 = SHA256.Create()
                    _signaturehasheddatabytes = hash.ComputeHash(_signaturebytes)
                End Using

                Dim _signaturebase64 As Byte()
                ' SignHash on RSACryptoServiceProvider uses PKCS#1 v1.5 padding over the SHA-256
                ' hash computed above. If the certificate's key sits in a provider that is not of
                ' the type this code pairs with the Enhanced RSA and AES provider name, the
                ' exported key is imported into a provider of that type before signing, so that
                ' SHA-256 signing can run.
                Dim rsa As RSACryptoServiceProvider = m_certNatixisSign.PrivateKey
                    If (rsa.CspKeyContainerInfo.ProviderType <> 24) Then
                        Dim cspParams As CspParameters
                        cspParams = New CspParameters(24, "Microsoft Enhanced RSA and AES Cryptographic Provider")
                        cspParams.Flags = CspProviderFlags.UseDefaultKeyContainer
                        Using rsa2 = New RSACryptoServiceProvider(cspParams)
                            rsa2.FromXmlString(m_strNatixisPKSign)
                            _signaturebase64 = rsa2.SignHash(_signaturehasheddatabytes, CryptoConfig.MapNameToOID("SHA256"))
                        End Using

                    Else
                        _signaturebase64 = rsa.SignHash(_signaturehasheddatabytes, CryptoConfig.MapNameToOID("SHA256"))
                    End If
                ' The header lists the signed header names in the same order as the lines of the
                ' signing text. The bank has to rebuild the text in that order for the signature
                ' to verify.
                _request.Headers.Add("Signature",
                                     "Signature keyId=""" & If(String.IsNullOrWhiteSpace(strSignCertThumbprint), m_certNatixisSign.Thumbprint, strSignCertThumbprint) & """," &
                                     "algorithm=""rsa-sha256""," &
                                     "headers=""x-request-id digest (request-target)""," &
                                     "signature=""" & Convert.ToBase64String(_signaturebase64) & """")

                ' The body is pain.001 XML, so the content type here is XML, whereas the token
                ' request uses a form body.
                _request.ContentType = "application/xml"
                _request.Method = strPaymentCreation_Method
                ' The body is sent in the UTF-8 bytes hashed for the Digest header.
                Dim _postbytes As Byte() = utf8EncodingObj.GetBytes(strTrnData)
                _request.ContentLength = _postbytes.Length

                Dim _requeststream As Stream = _request.GetRequestStream()
                _requeststream.Write(_postbytes, 0, _postbytes.Length)
                _requeststream.Close()

                'Now for proccessing the response
                Dim _res As System.Net.HttpWebResponse = _request.GetResponse()
                Dim _charset As String = _res.CharacterSet
                Dim _encoding As System.Text.Encoding = Nothing
                If Not String.IsNullOrEmpty(_charset) Then
                    If (_charset.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) = True) AndAlso (_charset.IndexOf("8") > 0) Then
                        _encoding = System.Text.Encoding.UTF8
                    Else
                        _encoding = System.Text.Encoding.ASCII
                    End If
                Else
                    _encoding = System.Text.Encoding.UTF8
                End If


                ' The response body is not read; only the Location header is kept, and the response
                ' is closed to free its connection. The token (p_strCode) and the GUID are echoed so
                ' ImplSendPayValidRequest can rebuild the status call. A missing Location header
                ' dereferences Nothing and surfaces as [100001].
                strRet = JsonToBase64("{" &
                                      """location"":""" & _res.Headers("Location").ToString & """," &
                                      """code"":""" & p_strCode & """," &
                                      """guid"":""" & _requestguid & """" &
                                      "}")
                ' Closing the response returns its connection to the pool, since this branch does
                ' not read the body.
                _res.Close()
            Else
                RaiseComException("PROFIL BANK [" & p_strBank & "] NOT IMPLEMENTED.")
            End If


        Catch ex As WebException
            ' Same mapping of web errors to codes as in ImplInitBankApiToken. A rejected payment
            ' post with status 400 therefore reaches the caller with the bank's error text under
            ' [100003].
            If ex.Status = WebExceptionStatus.ProtocolError AndAlso Not ex.Response Is Nothing Then
                Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                If resp.StatusCode = HttpStatusCode.BadRequest Then
                    Dim respStream As Stream = resp.GetResponseStream()
                    Dim strResp As String = New StreamReader(respStream).ReadToEnd()
                    If (Me.Debug = True) Then
                        Console.WriteLine("Response Error [{0}]", strResp)
                    End If

                    RaiseComException("[100003]" & strResp)
                Else
                    RaiseComException("[100002] HTTP STATUS CODE : [" & resp.StatusCode & "] HTTP STATUS DESC :[" & resp.StatusDescription & "]")
                End If
            Else
                RaiseComException("[100006]" & ex.Message)
            End If
        Catch ex As Exception
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[100001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[100001]" & ex.Message)
            End If
        Finally
            objTmpXml = Nothing
            clnt = Nothing
        End Try

        ' Covers every branch that ends without a value, including a successful jwt-flow payment
        ' post and a bank code that reached the "NOT IMPLEMENTED" branch.
        If (String.IsNullOrWhiteSpace(strRet) = True) Then
            RaiseComException("CANNOT HAVE RESPONSE FOR INIT PAY REQUEST FROM BANK [" & p_strBank & "]")
        End If

        Return strRet
    End Function


    ''' <summary>
    ''' Jwt flow only. This method takes the Base64 challenge returned by ImplSendPayInitRequest and
    ''' fills the two ByRef outputs with the page address and the Authorization header the caller
    ''' needs to open the one-time-password page. It returns nothing itself, and any other bank code
    ''' reaches the "NOT IMPLEMENTED" branch.
    ''' </summary>
    Public Sub ImplGetOtpInfo(ByVal p_strBank As String, ByVal p_strData As String, ByRef p_strUrl As String, ByRef p_oHeaders As REQUESTDATA, ByVal p_strRedirectUrlAddOn As String)
        Dim objTmpXml As XPathNavigator = Nothing

        Try
            objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../pay/secu/test")
            If (objTmpXml Is Nothing) Then
                RaiseComException("PROFIL : UNKNOWN SECURITY FOR BANK [" & p_strBank & "]")
            ElseIf (String.Compare(p_strBank, "BBVAES") = 0) Then
                ' The challenge is decoded and mapped onto BBVAES_REQUEST. Its data.token and
                ' data.ticket supply the header and the ticket parameter.
                Dim bbvaes_payment_init_response As BBVAES_REQUEST = ConvertJsonToObject(Base64ToJson(p_strData), "BBVAES_REQUEST")

                Dim strOpt_Method As String = objTmpXml.SelectSingleNode("opt/method").Value
                Dim strOpt_Endpoint As String = objTmpXml.SelectSingleNode("opt/endpoint").Value
                Dim strOpt_Resource As String = objTmpXml.SelectSingleNode("opt/resource").Value
                ' The same exact "YES" test as in ImplSendPayInitRequest adds the redirect add-on
                ' to the configured back URL before the URL is encoded.
                Dim strOpt_BackUrl As String = objTmpXml.SelectSingleNode("opt/parameters/param[name = ""back_url""]/val").Value & If(String.Compare(p_strRedirectUrlAddOn, "YES") = 0, "?redirecturladdon=YES", "")

                p_oHeaders.Add("Authorization", bbvaes_payment_init_response.data.token)
                ' The ticket is inserted without encoding. The back URL is percent-encoded, so its
                ' own "?" and "=" become %3F and %3D and stay inside back_url instead of starting
                ' new parameters.
                p_strUrl = strOpt_Endpoint & strOpt_Resource & "?ticket=" & bbvaes_payment_init_response.data.ticket & "&back_url=" & WebUtility.UrlEncode(strOpt_BackUrl)
            Else
                RaiseComException("PROFIL BANK [" & p_strBank & "] NOT IMPLEMENTED.")
            End If


        Catch ex As Exception
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[100010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[100010]" & ex.Message)
            End If
        Finally
            objTmpXml = Nothing
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Completes a payment and always answers with a small JSON object of the form {"created":
    ''' bool, "desc": text, "opeid": text}. In the jwt flow, p_strAuth is the challenge JSON in
    ''' Base64. In the certificate flow, it is the Base64 location/code/guid object that
    ''' ImplSendPayInitRequest returned.
    ''' </summary>
    Public Function ImplSendPayValidRequest(ByVal p_strBank As String, ByVal p_strAuth As String, ByVal p_strTrnData As String) As String
        Dim strRet As String = ""
        Dim objTmpXml As XPathNavigator = Nothing
        Dim clnt As WebClient = Nothing

        Try
            objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../pay/secu/test")
            If (objTmpXml Is Nothing) Then
                RaiseComException("PROFIL : UNKNOWN SECURITY FOR BANK [" & p_strBank & "]")
            ElseIf (String.Compare(p_strBank, "BBVAES") = 0) Then
                objTmpXml = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../inst/test")
                If (objTmpXml Is Nothing) Then
                    RaiseComException("PROFIL : UNKNOWN INSTANT PAY FOR BANK [" & p_strBank & "]")
                Else
                    Dim strInstantPayment_Method As String = objTmpXml.SelectSingleNode("method").Value
                    Dim strInstantPayment_Endpoint As String = objTmpXml.SelectSingleNode("endpoint").Value
                    Dim strInstantPayment_Resource As String = objTmpXml.SelectSingleNode("resource").Value

                    ' The token taken from the challenge, and not the earlier access token,
                    ' authorizes this second post of the payment.
                    Dim bbvaes_payment_init_response As BBVAES_REQUEST = ConvertJsonToObject(Base64ToJson(p_strAuth), "BBVAES_REQUEST")


                    clnt = New WebClient()
                    clnt.Headers.Add("Accept", "application/json")
                    clnt.Headers.Add("Content-Type", "application/json")
                    clnt.Headers.Add("Authorization", "jwt " & bbvaes_payment_init_response.data.token)

                    Dim strTrnData As String = m_ConvertFcsTrnToBankTrn(p_strBank, p_strTrnData)

                    If (Me.Debug = True) Then
                        Console.WriteLine("URL [{0}], METHOD [{1}], DATA [{2}]", strInstantPayment_Endpoint & strInstantPayment_Resource, strInstantPayment_Method, strTrnData)
                    End If

                    Try
                        ' When UploadString returns without an exception, the payment was
                        ' accepted. The bank's info text goes into desc and the new operation id
                        ' goes into opeid.
                        Dim strTmpResp As String = clnt.UploadString(strInstantPayment_Endpoint & strInstantPayment_Resource, strInstantPayment_Method, strTrnData)
                        Dim bbvaes_payment_valid_response As BBVAES_RESPONSE
                        bbvaes_payment_valid_response = ConvertJsonToObject(strTmpResp, "BBVAES_RESPONSE")

                        strRet = "{""created"": true, ""desc"":""" & bbvaes_payment_valid_response.result.info & """,""opeid"":""" & bbvaes_payment_valid_response.data.id & """}"
                    Catch ex As WebException
                        If (ex.Response Is Nothing) Then
                            RaiseComException("[100025]" & ex.Message)
                        Else
                            ' Any HTTP status code other than 201 is an error.
                            Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                            If resp.StatusCode <> HttpStatusCode.Created Then
                                Dim respStream As Stream = resp.GetResponseStream()
                                Dim strResp As String = New StreamReader(respStream).ReadToEnd()
                                If (Me.Debug = True) Then
                                    Console.WriteLine("Response [{0}]", strResp)
                                End If

                                Dim bbvaes_payment_valid_response As BBVAES_RESPONSE
                                bbvaes_payment_valid_response = ConvertJsonToObject(strResp, "BBVAES_RESPONSE")

                                ' A refusal is still a normal result: its body is parsed with the
                                ' same response type and reported with created set to false and an
                                ' empty opeid, rather than raised as an error.
                                strRet = "{""created"": false, ""desc"":""" & bbvaes_payment_valid_response.result.info & """,""opeid"":""""}"
                            Else
                                RaiseComException("[100024] HTTP STATUS CODE : [" & resp.StatusCode & "] HTTP STATUS DESC :[" & resp.StatusDescription & "]")
                            End If
                        End If
                    End Try
                    clnt = Nothing
                End If
            ElseIf (String.Compare(p_strBank, "NATIXIS") = 0) Then
                ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(
                                            Function(ByVal se As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslerror As SslPolicyErrors) As Boolean
                                                If (Me.Debug = True) Then
                                                    Console.WriteLine("Policy Errors " & sslerror.ToString())
                                                End If
                                                Return sslerror = SslPolicyErrors.None
                                            End Function)
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                Dim strAuthCertSerialNumber As String = objTmpXml.SelectSingleNode("cert/auth").Value
                Dim strSignCertSerialNumber As String = objTmpXml.SelectSingleNode("cert/sign/serialnumber").Value
                Dim strSignCertThumbprint As String = objTmpXml.SelectSingleNode("cert/sign/thumbprintsha256").Value

                If (m_certNatixisAuth Is Nothing) Then
                    m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "CurrentUser")
                    If (m_certNatixisAuth Is Nothing) Then
                        m_certNatixisAuth = m_GetCert(strAuthCertSerialNumber, "LocalMachine")
                    End If
                    If ((m_certNatixisAuth Is Nothing) AndAlso (Me.Debug = True)) Then
                        Console.WriteLine("Certificate with serial number [{0}] not found.", strAuthCertSerialNumber)
                    End If
                End If
                If (m_certNatixisSign Is Nothing) Then
                    m_certNatixisSign = m_GetCert(strSignCertSerialNumber, "CurrentUser")
                    If (m_certNatixisSign Is Nothing) Then
                        m_certNatixisSign = m_GetCert(strSignCertSerialNumber, "LocalMachine")
                    End If
                    If ((m_certNatixisSign Is Nothing) AndAlso (Me.Debug = True)) Then
                        Console.WriteLine("Certificate with serial number [{0}] not found.", strSignCertSerialNumber)
                    End If
                    m_strNatixisPKSign = m_certNatixisSign.PrivateKey.ToXmlString(True)
                End If


                Dim natixis_valid_response As NATIXIS_VALIDMESS
                ' location, code and guid come from the object built by ImplSendPayInitRequest, so
                ' the status request reuses that call's token and request id.
                natixis_valid_response = ConvertJsonToObject(Base64ToJson(p_strAuth), "NATIXIS_VALIDMESS")

                ' Only the scheme, host and port of the Location are compared with the configured
                ' endpoint, ignoring case. A Location that points to any other server is rejected
                ' before a request is built, so the client certificate and bearer token are sent
                ' only to the configured host.
                Dim objInstXml As XPathNavigator = m_objNavXml.SelectSingleNode("/bank_list/bank/id[code = """ & p_strBank & """]/../inst/test")
                If (objInstXml Is Nothing) Then
                    Throw New InvalidOperationException("PROFIL : UNKNOWN INSTANT PAY FOR BANK [" & p_strBank & "]")
                End If
                Dim _endpointUri As Uri = New Uri(objInstXml.SelectSingleNode("endpoint").Value)
                Dim _locationUri As Uri = New Uri(natixis_valid_response.location)
                If (Uri.Compare(_locationUri, _endpointUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) <> 0) Then
                    Throw New InvalidOperationException("LOCATION [" & natixis_valid_response.location & "] DOES NOT MATCH ENDPOINT FOR BANK [" & p_strBank & "]")
                End If

                Dim _request As HttpWebRequest = WebRequest.Create(_locationUri)
                Dim utf8EncodingObj As UTF8Encoding = New UTF8Encoding()
                _request.ClientCertificates.Add(m_certNatixisAuth)

                _request.Headers.Add("Authorization", "Bearer " & Base64ToTxtEnc(natixis_valid_response.code))
                _request.Headers.Add("X-Request-Id", natixis_valid_response.guid)
                ' The status check is a GET with no body, so no Digest header is added and the
                ' signature covers only the request id.
                _request.Method = "GET"

                ' With a single signed header, the signing text is the one line "x-request-id:
                ' <guid>", with no line feed.
                Dim _headersignature = String.Format("x-request-id: {0}",
                    _request.Headers("X-Request-Id").ToString())

                Dim _signaturebytes As Byte() = utf8EncodingObj.GetBytes(_headersignature)
                Dim _signaturehasheddatabytes As Byte()
                Using hash As SHA256 = SHA256.Create()
                    _signaturehasheddatabytes = hash.ComputeHash(_signaturebytes)
                End Using

                Dim _signaturebase64 As Byte()
                Dim rsa As RSACryptoServiceProvider = m_certNatixisSign.PrivateKey
                    If (rsa.CspKeyContainerInfo.ProviderType <> 24) Then
                        Dim cspParams As CspParameters
                        cspParams = New CspParameters(24, "Microsoft Enhanced RSA and AES Cryptographic Provider")
                        cspParams.Flags = CspProviderFlags.UseDefaultKeyContainer
                        Using rsa2 = New RSACryptoServiceProvider(cspParams)
                            rsa2.FromXmlString(m_strNatixisPKSign)
                            _signaturebase64 = rsa2.SignHash(_signaturehasheddatabytes, CryptoConfig.MapNameToOID("SHA256"))
                        End Using
                    Else
                        _signaturebase64 = rsa.SignHash(_signaturehasheddatabytes, CryptoConfig.MapNameToOID("SHA256"))
                    End If
                ' headers lists only x-request-id, which matches the one line that was signed.
                _request.Headers.Add("Signature",
                                     "Signature keyId=""" & If(String.IsNullOrWhiteSpace(strSignCertThumbprint), m_certNatixisSign.Thumbprint, strSignCertThumbprint) & """," &
                                     "algorithm=""rsa-sha256""," &
                                     "headers=""x-request-id""," &
                                     "signature=""" & Convert.ToBase64String(_signaturebase64) & """")

                'Now for proccessing the response
                Dim _res As System.Net.HttpWebResponse = _request.GetResponse()
                Dim _charset As String = _res.CharacterSet
                Dim _encoding As Encoding = Nothing
                If Not String.IsNullOrEmpty(_charset) Then
                    If (_charset.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) = True) AndAlso (_charset.IndexOf("8") > 0) Then
                        _encoding = System.Text.Encoding.UTF8
                    Else
                        _encoding = System.Text.Encoding.ASCII
                    End If
                Else
                    _encoding = System.Text.Encoding.UTF8
                End If

                Using _streamReader As StreamReader = New StreamReader(_res.GetResponseStream(), _encoding)
                    Dim _xmldoc As XmlDocument = New XmlDocument()
                    ' Setting XmlResolver to Nothing means the parser fetches no external DTDs or
                    ' entities while it loads the bank's answer.
                    _xmldoc.XmlResolver = Nothing
                    Dim _returnstring As String = _streamReader.ReadToEnd()

                    If (Me.Debug = True) Then
                        Console.WriteLine("Natixis Xml Response : [" & _returnstring & "]")
                    End If

                    _xmldoc.LoadXml(_returnstring)

                    ' A root element named PaymentStatusReport is read as a report that is not yet
                    ' final. It becomes created false with desc "PDNG", and the caller can query
                    ' again later.
                    If _xmldoc.DocumentElement.Name = "PaymentStatusReport" Then
                        strRet = "{""created"": false, ""desc"":""PDNG"",""opeid"":""""}"
                    Else
                        Dim _nsmgr = New XmlNamespaceManager(_xmldoc.NameTable)
                        _nsmgr.AddNamespace("bk", "urn:iso:std:iso:20022:tech:xsd:pain.002.001.03")
                        ' Otherwise the answer is read as pain.002 in its namespace. Transaction
                        ' status ACCP yields created true with the status id as opeid, and any
                        ' other status yields the reason code and additional information, joined
                        ' by " - ". A missing element throws and is reported as [100021].
                        If _xmldoc.SelectSingleNode("descendant::bk:CstmrPmtStsRpt/bk:OrgnlPmtInfAndSts/bk:TxInfAndSts/bk:TxSts", _nsmgr).InnerText = "ACCP" Then
                            strRet = "{""created"": true, ""desc"":"""",""opeid"":""" & _xmldoc.SelectSingleNode("descendant::bk:CstmrPmtStsRpt/bk:OrgnlPmtInfAndSts/bk:TxInfAndSts/bk:StsId", _nsmgr).InnerText & """}"
                        Else
                            strRet = "{""created"": false, ""desc"":""" & _xmldoc.SelectSingleNode("descendant::bk:CstmrPmtStsRpt/bk:OrgnlPmtInfAndSts/bk:TxInfAndSts/bk:StsRsnInf/bk:Rsn/bk:Cd", _nsmgr).InnerText & " - " & _xmldoc.SelectSingleNode("descendant::bk:CstmrPmtStsRpt/bk:OrgnlPmtInfAndSts/bk:TxInfAndSts/bk:StsRsnInf/bk:AddtlInf", _nsmgr).InnerText & """,""opeid"":""""}"
                        End If
                    End If
                End Using
            Else
                RaiseComException("PROFIL BANK [" & p_strBank & "] NOT IMPLEMENTED.")
            End If

        Catch ex As Exception
            ' This method has no separate WebException handler, so HTTP errors, the location check
            ' and XML parsing errors all reach the caller as [100021].
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[100021]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[100021]" & ex.Message)
            End If
        Finally
            objTmpXml = Nothing
            clnt = Nothing
        End Try

        If (String.IsNullOrWhiteSpace(strRet) = True) Then
            RaiseComException("CANNOT HAVE RESPONSE FOR VALID PAY REQUEST FROM BANK [" & p_strBank & "]")
        End If

        Return strRet
    End Function
#End Region


#Region "private functions"
    ''' <summary>
    ''' Turns the caller's Base64 payment request, mapped onto FCS_PAYMENT_REQUEST, into the body
    ''' each bank expects: JSON for the jwt flow and a pain.001 XML document for the certificate
    ''' flow. Any other bank code leaves the result empty, and the check at the end raises an error.
    ''' </summary>
    Private Function m_ConvertFcsTrnToBankTrn(ByVal p_strBank As String, ByVal p_strTrnData As String) As String
        Dim strRet As String = ""

        If (String.Compare(p_strBank, "BBVAES") = 0) Then
            Dim fcs_payment_request As FCS_PAYMENT_REQUEST
            fcs_payment_request = ConvertJsonToObject(Base64ToJson(p_strTrnData), "FCS_PAYMENT_REQUEST")
            ' Only the debtor account, the creditor's name, account and BIC, and the amount come
            ' from the request. The currency, transfer type, fee policy and description are fixed,
            ' and the values are inserted into the JSON without escaping.
            strRet = "{""originAccount"":{""id"":""" & fcs_payment_request.transaction.DebtorAcctId & """}," &
                        """remoteAccount"":{""name"":""" & fcs_payment_request.transaction.CreditorName & """,""number"":""" & fcs_payment_request.transaction.CreditorAcctId & """,""bic"":""" & fcs_payment_request.transaction.CreditorAgtBIC & """}," &
                        """value"":{""amount"":""" & fcs_payment_request.transaction.TransactionAmount.ToString() & """,""currency"":""EUR""}," &
                        """transferType"":""SEPA""," &
                        """feePolicy"":""SHARED""," &
                        """description"":""Help friend""" &
                        "}"
        ElseIf (String.Compare(p_strBank, "NATIXIS") = 0) Then
            Dim fcs_payment_request As FCS_PAYMENT_REQUEST
            Dim strMsgId As String

            fcs_payment_request = ConvertJsonToObject(Base64ToJson(p_strTrnData), "FCS_PAYMENT_REQUEST")
            ' The message id is "PAYHUB" followed by the milliseconds between the start of the
            ' Unix epoch and the local clock. It is a Double, so the text can carry a fractional
            ' part. The same id is used for MsgId, PmtInfId and InstrId, and as the fallback
            ' EndToEndId.
            strMsgId = "PAYHUB" & (DateTime.Now() - New DateTime(1970, 1, 1)).TotalMilliseconds
            ' The invariant culture keeps the creation timestamp and the execution date in fixed
            ' ISO form whatever the machine's regional settings are. Both are taken from the local
            ' time.
            Dim strNow As String = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture.DateTimeFormat)
            Dim strNowDate As String = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture.DateTimeFormat)
            ' A single transaction is assumed throughout, so NbOfTxs is fixed at 1 and both
            ' CtrlSum elements repeat the transaction amount. Free-text fields pass through
            ' SecurityElement.Escape, so characters such as & and < become entities. The amount,
            ' the message id and the dates are inserted as they stand.
            strRet = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
                        "<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:pain.001.001.03"">" &
                        "<CstmrCdtTrfInitn>" &
                        "<GrpHdr>" &
                        "<MsgId>" & strMsgId & "</MsgId>" &
                        "<CreDtTm>" & strNow & "</CreDtTm>" &
                        "<NbOfTxs>1</NbOfTxs>" &
                        "<CtrlSum>" & fcs_payment_request.transaction.TransactionAmount.ToString() & "</CtrlSum>" &
                        "<InitgPty>" &
                        "<Nm>PAYHUB</Nm>" &
                        "</InitgPty>" &
                        "</GrpHdr>" &
                        "<PmtInf>" &
                        "<PmtInfId>" & strMsgId & "</PmtInfId>" &
                        "<PmtMtd>TRF</PmtMtd>" &
                        "<BtchBookg>false</BtchBookg>" &
                        "<NbOfTxs>1</NbOfTxs>" &
                        "<CtrlSum>" & fcs_payment_request.transaction.TransactionAmount.ToString() & "</CtrlSum>" &
                        "<PmtTpInf>" &
                        "<SvcLvl>" &
                        "<Cd>SEPA</Cd>" &
                        "</SvcLvl>" &
                        "<LclInstrm>" &
                        "<Cd>INST</Cd>" &
                        "</LclInstrm>" &
                        "</PmtTpInf>" &
                        "<ReqdExctnDt>" & strNowDate & "</ReqdExctnDt>" &
                        "<Dbtr>" &
                        "<Nm>" & SecurityElement.Escape(fcs_payment_request.transaction.DebtorName) & "</Nm>" &
                        "<PstlAdr>" &
                        "<Ctry>" & SecurityElement.Escape(fcs_payment_request.transaction.DebtorCountryCode) & "</Ctry>" &
                        "<AdrLine>" & SecurityElement.Escape(fcs_payment_request.transaction.DebtorAddressLine1) & " " & SecurityElement.Escape(fcs_payment_request.transaction.DebtorAddressLine2) & "</AdrLine>" &
                        "</PstlAdr>" &
                        "</Dbtr>" &
                        "<DbtrAcct>" &
                        "<Id>" &
                        "<IBAN>" & SecurityElement.Escape(fcs_payment_request.transaction.DebtorAcctId) & "</IBAN>" &
                        "</Id>" &
                        "</DbtrAcct>" &
                        "<DbtrAgt>" &
                        "<FinInstnId>" &
                        "<BIC>" & SecurityElement.Escape(fcs_payment_request.transaction.DebtorAgentBIC) & "</BIC>" &
                        "</FinInstnId>" &
                        "</DbtrAgt>" &
                        "<ChrgBr>SLEV</ChrgBr>" &
                        "<CdtTrfTxInf>" &
                        "<PmtId>" &
                        "<InstrId>" & strMsgId & "</InstrId>" &
                        "<EndToEndId>" & SecurityElement.Escape(If(String.IsNullOrWhiteSpace(fcs_payment_request.transaction.TransactionReference), strMsgId, fcs_payment_request.transaction.TransactionReference)) & "</EndToEndId>" &
                        "</PmtId>" &
                        "<Amt>" &
                        "<InstdAmt Ccy=""EUR"">" & fcs_payment_request.transaction.TransactionAmount.ToString() & "</InstdAmt>" &
                        "</Amt>" &
                        "<CdtrAgt>" &
                        "<FinInstnId>" &
                        "<BIC>" & SecurityElement.Escape(fcs_payment_request.transaction.CreditorAgtBIC) & "</BIC>" &
                        "</FinInstnId>" &
                        "</CdtrAgt>" &
                        "<Cdtr>" &
                        "<Nm>" & SecurityElement.Escape(fcs_payment_request.transaction.CreditorName) & "</Nm>" &
                        "<PstlAdr>" &
                        "<Ctry>" & SecurityElement.Escape(fcs_payment_request.transaction.CreditorCountryCode) & "</Ctry>" &
                        "<AdrLine>" & SecurityElement.Escape(fcs_payment_request.transaction.CreditorAddressLine1) & " " & SecurityElement.Escape(fcs_payment_request.transaction.CreditorAddressLine2) & "</AdrLine>" &
                        "</PstlAdr>" &
                        "</Cdtr>" &
                        "<CdtrAcct>" &
                        "<Id>" &
                        "<IBAN>" & SecurityElement.Escape(fcs_payment_request.transaction.CreditorAcctId) & "</IBAN>" &
                        "</Id>" &
                        "</CdtrAcct>" &
                        "<RmtInf>" &
                        "<Ustrd>" & SecurityElement.Escape(If(String.IsNullOrWhiteSpace(fcs_payment_request.transaction.TransactionReason), "Reason", fcs_payment_request.transaction.TransactionReason)) & "</Ustrd>" &
                        "</RmtInf>" &
                        "</CdtTrfTxInf>" &
                        "</PmtInf>" &
                        "</CstmrCdtTrfInitn>" &
                        "</Document>"
        End If

        ' Catches bank codes with no conversion. A request that fails to decode throws from
        ' ConvertJsonToObject before this point instead.
        If (String.IsNullOrWhiteSpace(strRet) = True) Then
            RaiseComException("CANNOT CONVERT TRN DATA FOR BANK [" & p_strBank & "]")
        End If


        Return strRet
    End Function

    ''' <summary>
    ''' Looks for a certificate by serial number in one store location, chosen by the exact string
    ''' "LocalMachine", with any other value meaning the current user. It returns the first match or
    ''' Nothing.
    ''' </summary>
    Private Function m_GetCert(ByVal p_strSerialNumber As String, ByVal p_strStoreLocation As String) As X509Certificate2
        ' Two stores are prepared for the same location: the AddressBook store, which is searched
        ' first, and the personal My store, which is searched only when the first holds no match.
        Dim store As X509Store = New X509Store(StoreName.AddressBook, If(String.Compare(p_strStoreLocation, "LocalMachine") = 0, StoreLocation.LocalMachine, StoreLocation.CurrentUser))
        Dim storeMy As X509Store = New X509Store(StoreName.My, If(String.Compare(p_strStoreLocation, "LocalMachine") = 0, StoreLocation.LocalMachine, StoreLocation.CurrentUser))
        Dim cert As X509Certificate2 = Nothing


        store.Open(OpenFlags.ReadOnly)

        For i As Integer = 0 To store.Certificates.Count - 1
            ' The serial number comparison ignores case, so a serial written in lowercase in the
            ' profile still matches the uppercase hex that the store reports.
            If (String.Compare(store.Certificates(i).SerialNumber, p_strSerialNumber, True) = 0) Then
                cert = store.Certificates(i)
                Exit For
            End If
        Next
        store.Close()

        If (cert Is Nothing) Then
            storeMy.Open(OpenFlags.ReadOnly)
            For i As Integer = 0 To storeMy.Certificates.Count - 1
                If (String.Compare(storeMy.Certificates(i).SerialNumber, p_strSerialNumber, True) = 0) Then
                    cert = storeMy.Certificates(i)
                    Exit For
                End If
            Next
            storeMy.Close()
        End If

        Return cert
    End Function
#End Region

End Class

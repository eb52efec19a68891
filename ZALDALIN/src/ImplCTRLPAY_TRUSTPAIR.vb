' Sends payment transactions to the Trustpair API for checking and stores the results. It also
' reads back, deletes and locally controls job data in the database reached through Dsn_Fi.
' ImplPostValidPayByTrustpair reads a JSON payment request, posts it in chunks, and merges the
' replies into one response file under the common application data folder. It then writes rows for
' each returned check to DTSAFDATA and DTSAFDATA_STATUS inside one transaction.
' ImplResponseFlowByTrustpair later rebuilds a single JSON document from a job's DTSAFDATA rows,
' ImplDeleteAfJob removes transaction-type jobs, and ImplCtrlTrn routes a control point code to
' one of several checks sharing one transaction.
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json
Imports DTSCOMMONPAY.TRUSTPAIR
Imports System.Web.Script.Serialization
Imports DTSCOMMONPAY.BANKAPISTRUCTURE
Imports System.Net

Partial Public Class ImplCTRLPAY

    Inherits BASE

    'post sync call
    Public Sub ImplPostValidPayByTrustpair(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFilePath As String, ByVal p_strIdJob As String)


        ' Holds the selected createchecks configuration node, which is only read on the web path
        ' and stays Nothing when a saved response file is replayed. p_strMode must be TEST or
        ' PROD, p_strToken is sent as a bearer token, p_strFilePath holds the JSON payment
        ' request, and p_strIdJob prefixes the work file names and keys every stored row.
        Dim l_objNavNode As System.Xml.XPath.XPathNavigator = Nothing

        Dim l_cnPostValid As New ADODB.Connection
        Dim l_cmPostValid As New ADODB.Command
        Dim l_sbSQL As New System.Text.StringBuilder("", 1024)
        ' Level returned by BeginTrans; it stays 0 until the transaction starts and is handed to
        ' FreeDbContext in the Finally block.
        Dim l_lngTransLevel As Integer = 0
        Dim l_intCpt As Integer

        Try

            
            Dim l_strAppdataPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
            ' Both work files are named by job, so for job J42 the reply is saved as
            ' J42post_resp.json in the Trustpair folder and separate jobs do not overwrite each
            ' other's files.
            Dim l_strResponseFile As String = l_strAppdataPath + "\RALDEVIO\Trustpair\" + p_strIdJob + "post_resp.json"
            Dim l_strPostRequestFile As String = l_strAppdataPath + "\RALDEVIO\Trustpair\" + p_strIdJob + "post_req.json"
            Dim l_strResponseJson As String = ""

            Dim l_strErrorMessage As String = ""
            ' The license check runs before any folder, file or network work; a zero result stops
            ' the call with the reason the check returned.
            If m_IsLicOk(l_strErrorMessage, 1) = 0 Then
                RaiseComException("You do not have a license to use Trustpair Api." + "[" + l_strErrorMessage + "]")
            End If

            ' Missing folders are created one level at a time, so the later WriteAllText calls
            ' always have a folder to write into.
            If Not System.IO.Directory.Exists(l_strAppdataPath + "\RALDEVIO") Then System.IO.Directory.CreateDirectory(l_strAppdataPath + "\RALDEVIO")
            If Not System.IO.Directory.Exists(l_strAppdataPath + "\RALDEVIO\Trustpair") Then System.IO.Directory.CreateDirectory(l_strAppdataPath + "\RALDEVIO\Trustpair")

            'If response file exists get  data from the file otherwise call webservice
            If Not System.IO.File.Exists(l_strResponseFile) Then

                ' The mode selects the test or prod createchecks node under the provider whose id
                ' code is Trustpair. The comparison is case sensitive, so a value such as "test"
                ' falls to the unknown mode error before the request file is read.
                If p_strMode = "TEST" Then
                    l_objNavNode = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/test/createchecks")
                    If l_objNavNode Is Nothing Then
                        RaiseComException("[101005] createchecks node not found (test)")
                    End If

                ElseIf p_strMode = "PROD" Then
                    l_objNavNode = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/prod/createchecks")
                    If l_objNavNode Is Nothing Then
                        RaiseComException("[101007] createchecks node not found (prod)")
                    End If

                Else
                    'unknown mode error
                    RaiseComException("[101004] Unknown mode [" + p_strMode + "]")
                End If

                ' The request file is deserialized into the payment request list, and each
                ' transaction becomes one check request carrying supplier, payment reference,
                ' company identity, bank account, amount and currency.
                Dim l_objReqPayment As LIST_FCS_PAYMENT_REQUEST = Me.ConvertJsonToObject(System.IO.File.ReadAllText(p_strFilePath), "LIST_FCS_PAYMENT_REQUEST")
                Dim l_objPostRequest As New LIST_PAYMENT_CHECKS_CREA_REQ
                Dim l_objDetailRequest As PAYMENT_CHECKS_CREA_REQ
                l_objPostRequest.data = New List(Of PAYMENT_CHECKS_CREA_REQ)

                For Each l_objTransaction As TRANSACTION In l_objReqPayment.Transaction
                    l_objDetailRequest = New PAYMENT_CHECKS_CREA_REQ
                    l_objDetailRequest.supplier_id = l_objTransaction.CreditorCode
                    l_objDetailRequest.payment_id = l_objTransaction.TransactionReference
                    l_objDetailRequest.company_name = l_objTransaction.CreditorName
                    l_objDetailRequest.company_country_code = l_objTransaction.CreditorCountryCode
                    l_objDetailRequest.company_registration = l_objTransaction.CreditorNationalId
                    ' The creditor id is routed by its type code: 002 fills duns, 039 fills
                    ' tax_number, and any other type leaves both empty. Account type 1 sends the
                    ' account id as an IBAN; every other type sends it as a plain account number.
                    If l_objTransaction.CreditorIdType = "002" Then l_objDetailRequest.duns = l_objTransaction.CreditorId
                    If l_objTransaction.CreditorIdType = "039" Then l_objDetailRequest.tax_number = l_objTransaction.CreditorId
                    If l_objTransaction.CreditorAcctType = "1" Then
                        l_objDetailRequest.iban = l_objTransaction.CreditorAcctId
                    Else
                        l_objDetailRequest.bank_account_number = l_objTransaction.CreditorAcctId
                    End If
                    l_objDetailRequest.bank_account_bic = l_objTransaction.CreditorAgtBIC

                    l_objDetailRequest.amount = l_objTransaction.TransactionAmount
                    l_objDetailRequest.currency = l_objTransaction.TransactionTransfertCurrency

                    ' Payment references must be unique because replies and errors are matched
                    ' back by payment_id. The search runs before the add, so the second occurrence
                    ' of a reference raises 101008 and nothing is sent.
                    If l_objPostRequest.data.Find(Function(t) t.payment_id = l_objTransaction.TransactionReference) IsNot Nothing Then
                        RaiseComException("[101008] you have duplicate transaction reference in your request.")
                    End If

                    l_objPostRequest.data.Add(l_objDetailRequest)
                Next

                ' The chunk list is reused for every post. Each parsed reply takes the next slot
                ' of the reply array, so all chunks can be merged afterwards in the order they
                ' were sent.
                Dim l_boolSync As Boolean = False
                Dim l_objPostRequestChunk As New LIST_PAYMENT_CHECKS_CREA_REQ
                l_objPostRequestChunk.data = New List(Of PAYMENT_CHECKS_CREA_REQ)
                Dim l_arrFullPostResponseList(500) As LIST_PAYMENT_CHECKS_CREA_REP
                Dim l_intArrayIndex As Integer = 0

                For l_intCpt = 0 To l_objPostRequest.data.Count - 1
                    'sync the request when maximum number of transactions have reach
                    'otherwise add transaction to the array
                    'the maximum number is 100
                    l_objPostRequestChunk.data.Add(l_objPostRequest.data(l_intCpt))

                    ' A post is triggered after the last transaction or whenever the index is a
                    ' multiple of 99. With a single transaction, index 0 is both, so exactly one
                    ' post is made.
                    If l_intCpt = l_objPostRequest.data.Count - 1 OrElse l_intCpt Mod 99 = 0 Then
                        l_boolSync = True
                    End If

                    If l_boolSync Then
                        l_boolSync = False

                        ' The chunk is serialized before it is cleared, so the JSON keeps its
                        ' transactions while the same list object is refilled for the next chunk.
                        Dim l_strPostRequestJson As String = ConvertObjectToJson("LIST_PAYMENT_CHECKS_CREA_REQ", l_objPostRequestChunk)
                        l_objPostRequestChunk.data.Clear()

                        ' In debug mode the request body is written to the request file, which
                        ' each chunk overwrites, so only the last chunk sent remains there.
                        If Debug Then System.IO.File.WriteAllText(l_strPostRequestFile, l_strPostRequestJson)
                        ' Method, endpoint and resource are read from the selected node for each
                        ' post. The URL is endpoint and resource joined with no separator, so any
                        ' slash must come from the configuration.
                        Dim l_strMethod As String = l_objNavNode.SelectSingleNode("method").Value
                        Dim l_strEndPoint As String = l_objNavNode.SelectSingleNode("endpoint").Value
                        Dim l_strResource As String = l_objNavNode.SelectSingleNode("resource").Value

                        ' These ServicePointManager settings are process-wide and also apply to
                        ' other web calls in the same process. The callback accepts a server
                        ' certificate only when no SSL policy error was reported, and TLS 1.2 is
                        ' required.
                        ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(
                            Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors)
                                If Debug Then System.Console.WriteLine("Policy Errors " + sslerror.ToString())
                                Return sslerror = System.Net.Security.SslPolicyErrors.None
                            End Function)

                        ServicePointManager.Expect100Continue = True
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                        Dim l_objPostHttpRequest As HttpWebRequest = DirectCast(WebRequest.Create(l_strEndPoint + l_strResource), HttpWebRequest)
                        l_objPostHttpRequest.Headers.Add("Authorization", "Bearer " + p_strToken)
                        l_objPostHttpRequest.ContentType = "application/json"
                        l_objPostHttpRequest.Method = l_strMethod

                        ' ContentLength must be the byte count. UTF-8 keeps non-ASCII characters,
                        ' such as one in an accented creditor name, intact.
                        Dim l_bytPost As Byte() = Encoding.UTF8.GetBytes(l_strPostRequestJson)
                        l_objPostHttpRequest.ContentLength = l_bytPost.Length

                        Using l_objPostBodyStream As Stream = l_objPostHttpRequest.GetRequestStream()
                            l_objPostBodyStream.Write(l_bytPost, 0, l_bytPost.Length)
                        End Using

                        ' GetResponse throws a WebException for error statuses such as 400 or 422,
                        ' which leaves this loop for the WebException handler. Replies from chunks
                        ' already sent are then not saved, because the response file is written
                        ' only after every chunk succeeds.
                        Dim l_objPostResponse As HttpWebResponse = CType(l_objPostHttpRequest.GetResponse(), HttpWebResponse)
                        Dim l_strResponseCharSet As String = l_objPostResponse.CharacterSet

                        ' The reply charset decides the decoder. A value starting with utf and
                        ' containing 8 after its first character, such as utf-8, uses UTF-8, and a
                        ' missing charset also uses UTF-8; any other named charset is read as
                        ' ASCII.
                        Dim l_encResponseEncoding As Encoding = Nothing
                        If Not String.IsNullOrEmpty(l_strResponseCharSet) Then
                            l_encResponseEncoding = If(l_strResponseCharSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) _
                                                    AndAlso l_strResponseCharSet.IndexOf("8") > 0, Encoding.UTF8, Encoding.ASCII)
                        Else
                            l_encResponseEncoding = Encoding.UTF8
                        End If

                        Using l_objPostReaderStream As StreamReader = New StreamReader(l_objPostResponse.GetResponseStream(), l_encResponseEncoding)
                            l_strResponseJson = l_objPostReaderStream.ReadToEnd()
                            ' Each reply is parsed at once so the merge step works on objects, and
                            ' the slot index advances only after a successful parse.
                            l_arrFullPostResponseList(l_intArrayIndex) = DirectCast(Me.ConvertJsonToObject(l_strResponseJson, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)
                            l_intArrayIndex += 1
                        End Using

                    End If
                Next

                'concat all return into one json string
                Dim l_objPostReturn As New LIST_PAYMENT_CHECKS_CREA_REP
                l_objPostReturn.data = New List(Of PAYMENT_CHECKS_CREA_REP)
                l_objPostReturn.errors = New List(Of PAYMENT_CHECKS_CREA_ERROR_REP)

                ' Merging walks every slot and skips empty ones, appending each reply's data and
                ' errors in chunk order into one combined reply.
                For l_intRowCpt As Integer = 0 To l_arrFullPostResponseList.Length - 1
                    If Not l_arrFullPostResponseList(l_intRowCpt) Is Nothing Then
                        For l_intDataCpt As Integer = 0 To l_arrFullPostResponseList(l_intRowCpt).data.Count - 1
                            l_objPostReturn.data.Add(l_arrFullPostResponseList(l_intRowCpt).data(l_intDataCpt))
                        Next

                        For l_intDataCpt As Integer = 0 To l_arrFullPostResponseList(l_intRowCpt).errors.Count - 1
                            l_objPostReturn.errors.Add(l_arrFullPostResponseList(l_intRowCpt).errors(l_intDataCpt))
                        Next
                    End If
                Next

                ' The merged reply is saved before any database work. A run that fails while
                ' writing rows can therefore be repeated from this file without posting the
                ' payments again.
                l_strResponseJson = Me.ConvertObjectToJson("LIST_PAYMENT_CHECKS_CREA_REP", l_objPostReturn)
                System.IO.File.WriteAllText(l_strResponseFile, l_strResponseJson)
            Else
                l_strResponseJson = System.IO.File.ReadAllText(l_strResponseFile)
            End If

            ' From here both paths are the same: the JSON, fresh or replayed, is parsed back into
            ' objects and written to the database.
            Dim l_objPostResponseTrustpair As New LIST_PAYMENT_CHECKS_CREA_REP
            Dim l_htPaymentIdErr As New Hashtable(10)

            l_objPostResponseTrustpair = DirectCast(Me.ConvertJsonToObject(l_strResponseJson, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)

            ' A client-side cursor is set before opening. Every insert for this job runs inside
            ' one transaction, so the commit is reached only after all rows of the reply were
            ' executed.
            l_cnPostValid.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnPostValid.Open(Dsn_Fi)
            InitConnection(l_cnPostValid)
            l_lngTransLevel = l_cnPostValid.BeginTrans()

            l_cmPostValid.ActiveConnection = l_cnPostValid

            ' Errors are indexed by the payment_id in their payload so each data row can look up
            ' its message. Hashtable.Add throws on a repeated key, so two errors for one
            ' payment_id end in the generic 101001 error before any row is inserted.
            For Each l_objPostErrorReturn As PAYMENT_CHECKS_CREA_ERROR_REP In l_objPostResponseTrustpair.errors
                l_htPaymentIdErr.Add(l_objPostErrorReturn.payload.payment_id, l_objPostErrorReturn.message)
            Next

            ' A data row whose payment_id appears in the error list is stored with status Error
            ' and that message; otherwise the state reported by the service is stored with an
            ' empty reason. For example, payment P1 listed with "invalid IBAN" is stored as Error
            ' with that text.
            For Each l_objDatas As PAYMENT_CHECKS_CREA_REP In l_objPostResponseTrustpair.data
                Dim l_strStatus As String
                Dim l_strMessage As String
                'search payment_id in hashtable
                'if finded the payment_id of the post resquest have a bad request error
                If l_htPaymentIdErr.ContainsKey(l_objDatas.attributes.payment_id) Then
                    l_strStatus = "Error"
                    l_strMessage = l_htPaymentIdErr(l_objDatas.attributes.payment_id).ToString
                Else
                    l_strStatus = l_objDatas.attributes.state
                    l_strMessage = ""
                End If
                ' Each data row gives two inserts. DTSAFDATA keeps the whole row as JSON for
                ' ImplResponseFlowByTrustpair to read back, and DTSAFDATA_STATUS keeps only the
                ' status. Both take their dates from the ODBC now() escape.
                l_sbSQL.Append("INSERT INTO DTSAFDATA(IDJOB,RESPONSEID,ELMNTID,ELMNTDATA,ELMNTSTATUS,ELMNTSTATUSMOTIF,ELMNTSTATUSDATE,DATECREA) VALUES (?,?,?,?,?,?,{fn now()},{fn now()})")
                l_cmPostValid.CommandText = l_sbSQL.ToString
                ' Parameters are positional, so they must be appended in the same order as the
                ' question marks in the statement.
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("RESPONSEID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_objDatas.id))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, l_objDatas.attributes.payment_id))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTDATA", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, Me.ConvertObjectToJson("PAYMENT_CHECKS_CREA_REP", l_objDatas)))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strStatus))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTSTATUSMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, l_strMessage))
                l_cmPostValid.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                ' The builder is emptied after each execute because the next statement is appended
                ' to it rather than assigned.
                l_sbSQL.Remove(0, l_sbSQL.Length)

                ' Parameters are deleted from the last index down, so each deletion leaves the
                ' remaining indexes valid and the next statement starts with none left over.
                For l_intCpt = l_cmPostValid.Parameters.Count - 1 To 0 Step -1
                    l_cmPostValid.Parameters.Delete(l_intCpt)
                Next

                l_sbSQL.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                l_cmPostValid.CommandText = l_sbSQL.ToString
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 128, l_objDatas.attributes.payment_id))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strStatus))
                l_cmPostValid.Parameters.Append(l_cmPostValid.CreateParameter("ELMNTMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, l_strMessage))
                l_cmPostValid.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_sbSQL.Remove(0, l_sbSQL.Length)

                For l_intCpt = l_cmPostValid.Parameters.Count - 1 To 0 Step -1
                    l_cmPostValid.Parameters.Delete(l_intCpt)
                Next
            Next

            ' The commit comes before the response file is deleted, so the file survives any
            ' failure that stops the inserts.
            l_cnPostValid.CommitTrans()

            l_cmPostValid = Nothing
            l_cnPostValid.Close()
            l_cnPostValid = Nothing

            ' Outside debug mode the response file is removed once its rows are committed, so the
            ' next call for the same job contacts the service again instead of replaying old
            ' replies.
            If System.IO.File.Exists(l_strResponseFile) And Debug = False Then System.IO.File.Delete(l_strResponseFile)

            Return


        Catch exWeb As WebException

            ' Only protocol errors carry an HTTP response. For 400, 401, 403 and 422 the service
            ' body is read and becomes the error text under 101003. Other statuses give 101002
            ' with code and description, and failures without a response give 101006.
            If exWeb.Status = WebExceptionStatus.ProtocolError AndAlso Not exWeb.Response Is Nothing Then
                Dim exWebResponse = CType(exWeb.Response, HttpWebResponse)

                If exWebResponse.StatusCode = HttpStatusCode.BadRequest OrElse exWebResponse.StatusCode = HttpStatusCode.Unauthorized OrElse exWebResponse.StatusCode = HttpStatusCode.Forbidden OrElse exWebResponse.StatusCode = 422 Then
                    Dim dataStream As Stream = exWebResponse.GetResponseStream()
                    Dim responseFromServer As String
                    Using reader = New StreamReader(dataStream)
                        responseFromServer = reader.ReadToEnd()
                    End Using
                    exWebResponse.Close()

                    If Debug Then System.Console.WriteLine("Response Error [{0}]", responseFromServer)
                    RaiseComException("[101003]" + responseFromServer)
                Else
                    RaiseComException("[101002] HTTP STATUS CODE : " + "[" + CInt(exWebResponse.StatusCode).ToString() + "]" + " HTTP STATUS DESC :" + "[" + exWebResponse.StatusDescription + "]")
                End If

            Else
                RaiseComException("[101006]" + exWeb.Message)
            End If


        Catch ex As Exception
            ' The stack trace, wrapped in an HTML comment marker, is added only while
            ' WriteStackTrace is false. The flag is then set, so later errors carry the message
            ' alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[101001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[101001]" + ex.Message)
            End If


        Finally
            ' On success the command and connection were already set to Nothing, so only a failed
            ' run hands live objects and an open transaction level to FreeDbContext.
            FreeDbContext(Nothing, l_cmPostValid, l_cnPostValid, l_lngTransLevel)
            l_objNavNode = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds a JSON document from the stored check rows of one Trustpair job, placing each
    ''' non-null ELMNTDATA value in a data array in query order. With rows A and B the result is
    ''' {"data": [A,B]}. With no rows, or only null values, an empty string is returned.
    ''' </summary>
    Public Function ImplResponseFlowByTrustpair(ByVal p_strIdJob As String) As String

        Dim l_cnReturnFlow As New ADODB.Connection
        Dim l_cmReturnFlow As New ADODB.Command
        Dim l_sbSQL As New System.Text.StringBuilder("", 1024)
        Dim l_sbReturnFlow As New System.Text.StringBuilder("", 2048)
        Dim l_intCpt As Integer
        Dim l_rsXmlData As ADODB.Recordset = Nothing

        Try

            Dim l_strErrorMessage As String = ""
            If m_IsLicOk(l_strErrorMessage, 1) = 0 Then
                RaiseComException("You do not have a license to use Trustpair Api." + "[" + l_strErrorMessage + "]")
            End If

            l_cnReturnFlow.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            l_cnReturnFlow.Open(Dsn_Fi)
            InitConnection(l_cnReturnFlow)
            l_cmReturnFlow.ActiveConnection = l_cnReturnFlow

            ' The join on DTSAFJOB limits rows to jobs whose provider is TRUSTPAIR, so the id of a
            ' job from another provider returns nothing.
            l_sbSQL.Append("SELECT DTSAFDATA.ELMNTDATA FROM DTSAFJOB,DTSAFDATA WHERE DTSAFJOB.IDJOB = DTSAFDATA.IDJOB AND DTSAFJOB.PROVIDER = 'TRUSTPAIR' AND DTSAFJOB.IDJOB = ?")

            l_cmReturnFlow.CommandText = l_sbSQL.ToString

            l_cmReturnFlow.Parameters.Append(l_cmReturnFlow.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))

            l_rsXmlData = l_cmReturnFlow.Execute()

            For l_intCpt = l_cmReturnFlow.Parameters.Count - 1 To 0 Step -1
                l_cmReturnFlow.Parameters.Delete(l_intCpt)
            Next

            Dim l_blnFirstRow As Boolean = True

            ' The first non-null row opens the wrapper, and each later row is prefixed with a
            ' comma, so the array never gets a leading or trailing comma.
            While Not l_rsXmlData.EOF
                If l_rsXmlData.Fields("ELMNTDATA").Value IsNot DBNull.Value Then
                    If l_blnFirstRow Then
                        l_sbReturnFlow.Append("{""data"": [")
                        l_sbReturnFlow.Append(l_rsXmlData.Fields("ELMNTDATA").Value.ToString)
                        l_blnFirstRow = False
                    Else
                        l_sbReturnFlow.Append(",")
                        l_sbReturnFlow.Append(l_rsXmlData.Fields("ELMNTDATA").Value.ToString)
                    End If
                End If
                l_rsXmlData.MoveNext()
            End While

            l_rsXmlData.Close()
            l_rsXmlData = Nothing
            ' The closing brackets are added only when the wrapper was opened, so the result is
            ' either empty or a complete document.
            If l_blnFirstRow = False Then l_sbReturnFlow.Append("]}")

            l_cmReturnFlow = Nothing
            l_cnReturnFlow.Close()
            l_cnReturnFlow = Nothing


        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[102001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[102001]" + ex.Message)
            End If


        Finally
            ' Transaction level 0 is passed because this read starts no transaction.
            FreeDbContext(l_rsXmlData, l_cmReturnFlow, l_cnReturnFlow, 0)
        End Try

        Return l_sbReturnFlow.ToString()

    End Function


    ''' <summary>
    ''' Deletes transaction-type jobs whose ids appear in a comma-separated list. Each entry is
    ''' trimmed of spaces, then of single quotes, and bound as its own parameter. For example,
    ''' "'J1', 'J2'" yields IN (?,?) with J1 and J2. An empty list still gives one empty parameter.
    ''' </summary>
    Public Sub ImplDeleteAfJob(ByVal p_strListIdJob As String)

        Dim l_cnDeleteJob As New ADODB.Connection
        Dim l_cmDeleteJob As New ADODB.Command
        Dim l_sbSQLDeleteJob As New System.Text.StringBuilder("", 1024)
        Dim l_lngTransLevel As Integer = 0
        Dim l_intCpt As Integer

        Try
            l_cnDeleteJob.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnDeleteJob.Open(Dsn_Fi)
            InitConnection(l_cnDeleteJob)
            l_lngTransLevel = l_cnDeleteJob.BeginTrans()
            l_cmDeleteJob.ActiveConnection = l_cnDeleteJob
            l_sbSQLDeleteJob.Append("DELETE FROM DTSAFJOB WHERE IDJOB IN (")
            Dim l_arrIdJob As String() = p_strListIdJob.Split(","c)
            For l_intCpt = 0 To l_arrIdJob.Length - 1
                If l_intCpt > 0 Then l_sbSQLDeleteJob.Append(",")
                l_sbSQLDeleteJob.Append("?")
                l_cmDeleteJob.Parameters.Append(l_cmDeleteJob.CreateParameter("IDJOB" & l_intCpt, ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_arrIdJob(l_intCpt).Trim().Trim("'"c)))
            Next
            ' The CTRLTYPE filter keeps jobs of other control types even when their id is listed.
            l_sbSQLDeleteJob.Append(") AND CTRLTYPE = 'TRANSACTION'")
            l_cmDeleteJob.CommandText = l_sbSQLDeleteJob.ToString
            l_cmDeleteJob.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_cnDeleteJob.CommitTrans()
            l_cmDeleteJob = Nothing
            l_cnDeleteJob.Close()
            l_cnDeleteJob = Nothing

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[103001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[103001]" + ex.Message)
            End If


        Finally
            FreeDbContext(Nothing, l_cmDeleteJob, l_cnDeleteJob, l_lngTransLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Runs one local control, chosen by p_strCtrlPoint, over the file p_strFileId, and reports
    ''' through p_blnFindAno whether an anomaly was found. The flag is cleared first and again on
    ''' error, so a stale True from an earlier call is never left in place.
    ''' </summary>
    Public Sub ImplCtrlTrn(ByVal p_strFileId As String, ByVal p_strCtrlPoint As String, ByRef p_blnFindAno As Boolean)

        Dim l_cnControlTransaction As New ADODB.Connection
        Dim l_cmControlTransaction As New ADODB.Command
        Dim l_lngTransLevel As Integer = 0

        Try
            p_blnFindAno = False
            l_cnControlTransaction.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_cnControlTransaction.Open(Dsn_Fi)
            InitConnection(l_cnControlTransaction)

            l_cmControlTransaction.ActiveConnection = l_cnControlTransaction
            l_lngTransLevel = l_cnControlTransaction.BeginTrans()

            ' Codes 1 to 6 and 8 each map to one check, and any other code, 7 included, raises an
            ' unknown control point error. The chosen check receives the shared command, so its
            ' work falls inside the one transaction committed after it returns.
            If p_strCtrlPoint = "1" Then
                m_CtrlLocalWhiteList(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "2" Then
                m_CtrlLocalBlackList(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "3" Then
                m_CtrlOfacList(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "4" Then
                m_CtrlEuList(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "5" Then
                m_CtrlUnList(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "6" Then
                m_CtrlTrnRisk(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            ElseIf p_strCtrlPoint = "8" Then
                m_CtrlDepositHour(l_cmControlTransaction, p_strFileId, p_blnFindAno)
            Else
                RaiseComException("unknown control point [" + p_strCtrlPoint + "]")
            End If

            l_cnControlTransaction.CommitTrans()
            l_cmControlTransaction = Nothing
            l_cnControlTransaction.Close()
            l_cnControlTransaction = Nothing

        Catch ex As Exception
            p_blnFindAno = False
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[104001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[104001]" + ex.Message)
            End If

        Finally
            FreeDbContext(Nothing, l_cmControlTransaction, l_cnControlTransaction, l_lngTransLevel)
        End Try

    End Sub

End Class

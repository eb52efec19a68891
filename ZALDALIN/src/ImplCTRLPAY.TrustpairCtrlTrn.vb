' Sends the creditor lines of one bank file to the Trustpair API as payment checks, then records
' each check's outcome in the database. The creditor rows for the file are read with ADODB and
' mapped to request objects. They are posted in batches, and the batch replies are merged into a
' single JSON file under the common application data folder. That file, whether just built or left
' by an earlier run, is parsed and written inside one transaction to DTSAFDATA and
' DTSAFDATA_STATUS. Lines whose outcome is neither favorable nor pending are flagged as anomalies
' in DTSAFBANKFILECP. Every failure is re-raised through RaiseComException with a numbered code.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath

Imports SevenZip

Imports DTSCOMMONPAY.SYNCTRANSLATION
Imports DTSCOMMONPAY.TRUSTPAIR

Partial Public Class ImplCTRLPAY
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' p_strMode chooses the TEST or PROD configuration, p_strToken is sent as the bearer token,
    ''' and p_strFileId selects the bank file rows and names the work files. p_blnFindAno is only
    ''' ever set to True here, so the caller's value is kept when no anomaly is found. p_strIdJob
    ''' tags every inserted status row.
    ''' </summary>
    Public Sub ImplCtrlTrnByTrustpair(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean, ByVal p_strIdJob As String)
        Const apModuleName As String = "ImplCTRLPAY.ImplCtrlTrnByTrustpair"
        'nav vers sectns tests/prod contenant les url
        Dim l_objNavMode As XPathNavigator = Nothing
        Dim l_objConnection As New ADODB.Connection
        Dim l_objCommand As New ADODB.Command
        Dim l_strSQL As New System.Text.StringBuilder("", 1024)
        Dim l_objTmpRdst As Recordset = Nothing
        Dim l_lngTransLevel As Integer
        Dim l_lngNbRows As Integer
        Dim l_strMethod As String
        Dim l_strResource As String
        Dim l_strTruestDir As String
        Dim l_strPath As String
        Dim l_strFileReq As String
        Dim l_strError As String
        Dim i As Integer
        Try
            l_strError = ""
            ' A zero return from m_IsLicOk stops the run before any folder, connection or HTTP
            ' call is made, and the text it fills in is appended to the message.
            If m_IsLicOk(l_strError, 1) = 0 Then
                RaiseComException("You do not have a license to use Trustpair Api.[" & l_strError & "]")
            End If

            ' The work files live under <CommonApplicationData>\RALDEVIO\Trustpair, and both
            ' folder levels are created on demand.
            l_strTruestDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            If Not Directory.Exists(l_strTruestDir & "\RALDEVIO") Then
                Directory.CreateDirectory(l_strTruestDir & "\RALDEVIO")
            End If

            If Not Directory.Exists(l_strTruestDir & "\RALDEVIO\Trustpair") Then
                Directory.CreateDirectory(l_strTruestDir & "\RALDEVIO\Trustpair")
            End If

            ' A client-side cursor is set before Open so that the recordsets returned by this
            ' connection use client cursors.
            l_objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_objConnection.Open(Dsn_Fi)
            InitConnection(l_objConnection)

            l_objCommand.ActiveConnection = l_objConnection
            ' Both file names start with the file id, so runs for different files do not share
            ' work files.
            l_strPath = l_strTruestDir & "\RALDEVIO\Trustpair\" & p_strFileId & "post_resp.json"
            l_strFileReq = l_strTruestDir & "\RALDEVIO\Trustpair\" & p_strFileId & "post_req.json"

            Dim l_strResponses_JSON As String = ""
            ' When a merged response file is already present, no HTTP call is made and that file
            ' is replayed into the database. In that case the mode is not checked at all.
            If Not File.Exists(l_strPath) Then
                ' test or prod
                If p_strMode = "TEST" Then
                    l_objNavMode = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/test/createchecks")
                    If l_objNavMode Is Nothing Then
                        RaiseComException("[105005] createchecks node not found (test)")
                    End If
                ElseIf p_strMode = "PROD" Then
                    l_objNavMode = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""Trustpair""]/../payment/prod/createchecks")
                    If l_objNavMode Is Nothing Then
                        RaiseComException("[105007] createchecks node not found (prod)")
                    End If
                Else
                    RaiseComException("[105004] Unknown mode [" & p_strMode & "]")
                End If

                Dim l_LIST_PAYMENT_CHECKS_CREA_REQ As New LIST_PAYMENT_CHECKS_CREA_REQ
                Dim l_data_req As PAYMENT_CHECKS_CREA_REQ = Nothing
                l_LIST_PAYMENT_CHECKS_CREA_REQ.data = New List(Of PAYMENT_CHECKS_CREA_REQ)

                ' A single positional parameter is used, and the rows come back in whatever order
                ' the database returns them, which is also the order in which they are batched.
                l_objCommand.CommandText = "SELECT POSITION,HPNUM,CREDITOR_NAME,CREDITOR_COUNTRY,CREDITOR_ACCOUNT,CREDITOR_BANK_BIC,CTL_MONTANT,CTL_DEVISE " & _
                                            "FROM DTSAFBANKFILECP " & _
                                            "WHERE FILE_ID = ? "
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))

                l_objTmpRdst = l_objCommand.Execute
                ' The FILE_ID parameter is removed so the same command object can be reused for
                ' the INSERT and UPDATE statements, each of which builds its own parameter list.
                l_objCommand.Parameters.Delete("FILE_ID")

                Do While Not l_objTmpRdst.EOF
                    l_data_req = New PAYMENT_CHECKS_CREA_REQ

                    ' payment_id joins POSITION and HPNUM with a colon, for example "12:A7". The
                    ' update step further down splits on that colon to find the row again.
                    l_data_req.payment_id = l_objTmpRdst.Fields("POSITION").Value.ToString & ":" & l_objTmpRdst.Fields("HPNUM").Value.ToString
                    l_data_req.company_name = If(l_objTmpRdst.Fields("CREDITOR_NAME").Value Is System.DBNull.Value, "", l_objTmpRdst.Fields("CREDITOR_NAME").Value.ToString)

                    l_data_req.company_country_code = If(l_objTmpRdst.Fields("CREDITOR_COUNTRY").Value Is System.DBNull.Value, "", l_objTmpRdst.Fields("CREDITOR_COUNTRY").Value.ToString)

                    ' An account longer than two characters goes to iban when IsCountryCode
                    ' accepts its first two letters in upper case. Otherwise it goes to
                    ' bank_account_number, and a two-character account such as "12" always does.
                    ' An empty or null account leaves both fields unset.
                    Dim l_strAccount = If(l_objTmpRdst.Fields("CREDITOR_ACCOUNT").Value Is System.DBNull.Value, "", l_objTmpRdst.Fields("CREDITOR_ACCOUNT").Value.ToString.Trim)
                    If l_strAccount <> "" Then
                        If l_strAccount.Length > 2 Then
                            If IsCountryCode(l_strAccount.Substring(0, 2).ToUpper) Then
                                l_data_req.iban = l_strAccount
                            Else
                                l_data_req.bank_account_number = l_strAccount
                            End If
                        Else
                            'bank account number
                            l_data_req.bank_account_number = l_strAccount
                        End If
                    End If

                    l_data_req.bank_account_bic = If(l_objTmpRdst.Fields("CREDITOR_BANK_BIC").Value Is System.DBNull.Value, "", l_objTmpRdst.Fields("CREDITOR_BANK_BIC").Value.ToString.Trim)

                    ' A null amount leaves amount unset. Any other value is converted with CDbl.
                    If l_objTmpRdst.Fields("CTL_MONTANT").Value IsNot System.DBNull.Value Then
                        l_data_req.amount = CDbl(l_objTmpRdst.Fields("CTL_MONTANT").Value)
                    End If

                    l_data_req.currency = If(l_objTmpRdst.Fields("CTL_DEVISE").Value Is System.DBNull.Value, "", l_objTmpRdst.Fields("CTL_DEVISE").Value.ToString.Trim)
                    l_LIST_PAYMENT_CHECKS_CREA_REQ.data.Add(l_data_req)
                    l_objTmpRdst.MoveNext()
                Loop
                l_objTmpRdst.Close()
                l_objTmpRdst = Nothing

                ' The rows are regrouped into batches, and each batch is serialized and posted on
                ' its own.
                Dim pack As Boolean = False
                Dim l_LIST_PAYMENT_CHECKS_CREA_REQ_TMP As New LIST_PAYMENT_CHECKS_CREA_REQ
                l_LIST_PAYMENT_CHECKS_CREA_REQ_TMP.data = New List(Of PAYMENT_CHECKS_CREA_REQ)
                ' The bound of 500 gives 501 slots, one for each batch reply, filled in order
                ' through l_NbRecordsLoads.
                Dim l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(500) As LIST_PAYMENT_CHECKS_CREA_REP
                Dim l_NbRecordsLoads As Integer = 0
                For i = 0 To l_LIST_PAYMENT_CHECKS_CREA_REQ.data.Count - 1

                    l_LIST_PAYMENT_CHECKS_CREA_REQ_TMP.data.Add(l_LIST_PAYMENT_CHECKS_CREA_REQ.data.Item(i))
                    If i = (l_LIST_PAYMENT_CHECKS_CREA_REQ.data.Count - 1) Then
                        pack = True
                    Else
                        ' A batch is sent at i = 99, 198, 297, and so on, and again at the last
                        ' row. With 250 rows, the first batch holds rows 0 to 99 (100 items), the
                        ' second holds rows 100 to 198 (99 items), and the last holds rows 199 to
                        ' 249 (51 items). With zero rows nothing is sent.
                        If i > 0 AndAlso (i Mod 99 = 0) Then
                            pack = True
                        End If
                    End If
                    If pack = True Then
                        pack = False
                        ' The batch is serialized first and then cleared, so the next batch starts
                        ' empty while the JSON text is kept for sending.
                        l_strResponses_JSON = ConvertObjectToJson("LIST_PAYMENT_CHECKS_CREA_REQ", l_LIST_PAYMENT_CHECKS_CREA_REQ_TMP)
                        l_LIST_PAYMENT_CHECKS_CREA_REQ_TMP.data.Clear()

                        ' In Debug mode the request file is overwritten for each batch, so only
                        ' the last batch's request remains on disk.
                        If Debug Then
                            File.WriteAllText(l_strFileReq, l_strResponses_JSON)
                        End If

                        ' method
                        l_strMethod = l_objNavMode.SelectSingleNode("method").Value
                        ' endpoint
                        Dim l_strEndpoint = l_objNavMode.SelectSingleNode("endpoint").Value

                        ' resource
                        l_strResource = l_objNavMode.SelectSingleNode("resource").Value

                        ' The callback is set on the process-wide ServicePointManager, so it
                        ' applies to every HTTPS call in the process. It accepts a server
                        ' certificate only when there are no SSL policy errors.
                        ServicePointManager.ServerCertificateValidationCallback = Function(se As Object,
                                                                                           cert As System.Security.Cryptography.X509Certificates.X509Certificate,
                                                                                           chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                                                                           sslerror As System.Net.Security.SslPolicyErrors) As Boolean
                                                                                              If Debug Then
                                                                                                  Console.WriteLine("Policy Errors " & sslerror.ToString())
                                                                                              End If
                                                                                              Return sslerror = System.Net.Security.SslPolicyErrors.None
                                                                                          End Function


                        'Set Security.
                        ServicePointManager.Expect100Continue = True
                        ' TLS 1.2 is forced process-wide before each request is created.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

                        ' The URL is the endpoint and resource texts joined with nothing between
                        ' them, so any separating slash must come from the configuration.
                        Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create(l_strEndpoint & l_strResource), HttpWebRequest)

                        request.Headers.Add("Authorization", "Bearer " & p_strToken)
                        request.ContentType = "application/json"
                        request.Method = l_strMethod

                        '' We need to count how many bytes we're sending.
                        Dim bytes As Byte() = New UTF8Encoding(False).GetBytes(l_strResponses_JSON)
                        ' The length is taken from the UTF-8 bytes, written without a BOM, not
                        ' from the string. Non-ASCII creditor names take more than one byte each.
                        request.ContentLength = bytes.Length

                        Using requestStream As IO.Stream = request.GetRequestStream()
                            '' Send it.
                            requestStream.Write(bytes, 0, bytes.Length)
                        End Using

                        '' Get response.
                        Dim oResponse As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)

                        ''' Get character set of response if one is set in the Header.
                        Dim characterSet As String = oResponse.CharacterSet

                        Dim encoding As Encoding = Nothing
                        '' Construct appropriate Encoding object.
                        If Not String.IsNullOrEmpty(characterSet) Then
                            ' A charset that starts with "utf" and has an "8" after its first
                            ' character gives UTF-8. For example "utf-8" gives UTF-8, while
                            ' "utf-16" or "iso-8859-1" gives ASCII. A missing charset defaults to
                            ' UTF-8.
                            encoding = If(characterSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso characterSet.IndexOf("8") > 0, Encoding.UTF8, Encoding.ASCII)
                        Else
                            encoding = Encoding.UTF8
                        End If

                        Using reader As New StreamReader(oResponse.GetResponseStream(), encoding)
                            '' Output result.
                            l_strResponses_JSON = reader.ReadToEnd

                            ' Each reply is parsed right away into the next free slot of the
                            ' array. l_strResponses_JSON is then reused for the next batch's
                            ' request.
                            l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(l_NbRecordsLoads) = DirectCast(ConvertJsonToObject(l_strResponses_JSON, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)
                            l_NbRecordsLoads = l_NbRecordsLoads + 1
                        End Using
                    End If
                Next

                '' merge all requests responses into a single response file
                Dim l_LIST_PAYMENT_CHECKS_CREA_REP_PACK As New LIST_PAYMENT_CHECKS_CREA_REP
                ' The replies are merged in batch order. Their data items and error items are each
                ' appended to one combined list, and empty slots are skipped.
                l_LIST_PAYMENT_CHECKS_CREA_REP_PACK.data = New List(Of PAYMENT_CHECKS_CREA_REP)
                l_LIST_PAYMENT_CHECKS_CREA_REP_PACK.errors = New List(Of PAYMENT_CHECKS_CREA_ERROR_REP)
                For i = 0 To l_LIST_PAYMENT_CHECKS_CREA_REP_ARR.Length - 1
                    If l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(i) IsNot Nothing Then
                        For j As Integer = 0 To l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(i).data.Count - 1
                            l_LIST_PAYMENT_CHECKS_CREA_REP_PACK.data.Add(l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(i).data.Item(j))
                        Next

                        For k As Integer = 0 To l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(i).errors.Count - 1
                            l_LIST_PAYMENT_CHECKS_CREA_REP_PACK.errors.Add(l_LIST_PAYMENT_CHECKS_CREA_REP_ARR(i).errors.Item(k))
                        Next
                    End If
                Next
                ' The merged reply is saved before any database write. If the transaction later
                ' fails, a rerun replays this file instead of calling the API again.
                l_strResponses_JSON = ConvertObjectToJson("LIST_PAYMENT_CHECKS_CREA_REP", l_LIST_PAYMENT_CHECKS_CREA_REP_PACK)
                File.WriteAllText(l_strPath, l_strResponses_JSON)
            Else
                ' This is the replay path: the stored JSON from an earlier run is used as it is.
                l_strResponses_JSON = File.ReadAllText(l_strPath)
            End If

            '' typage au format json
            Dim l_LIST_PAYMENT_CHECKS_CREA_REP As New LIST_PAYMENT_CHECKS_CREA_REP
            Dim ht As New Hashtable(10)
            ' Both the fresh and the replayed paths go through this same parse, so the database
            ' step always works from the serialized merged form.
            l_LIST_PAYMENT_CHECKS_CREA_REP = DirectCast(ConvertJsonToObject(l_strResponses_JSON, "LIST_PAYMENT_CHECKS_CREA_REP"), LIST_PAYMENT_CHECKS_CREA_REP)

            ' One transaction covers every insert and update for the file. The returned level is
            ' also passed to FreeDbContext in the Finally block.
            l_lngTransLevel = l_objConnection.BeginTrans
            For Each l_objErrElmt As PAYMENT_CHECKS_CREA_ERROR_REP In l_LIST_PAYMENT_CHECKS_CREA_REP.errors
                ' The API errors are indexed by the payment_id of their payload. Hashtable.Add
                ' throws on a duplicate id, and that ends up as a 105001 error.
                ht.Add(l_objErrElmt.payload.payment_id, l_objErrElmt.message)
            Next
            Dim status As String
            Dim motif As String
            For Each dataelmt As PAYMENT_CHECKS_CREA_REP In l_LIST_PAYMENT_CHECKS_CREA_REP.data
                ' An API error for the same payment_id overrides the returned state: the status
                ' becomes "Error" and the reason is the error message. Otherwise the state is
                ' stored with an empty reason.
                If ht.ContainsKey(dataelmt.attributes.payment_id) Then
                    status = "Error"
                    motif = ht(dataelmt.attributes.payment_id).ToString
                Else
                    status = dataelmt.attributes.state
                    motif = ""
                End If

                ' The creation date and status date are both set by the database through the ODBC
                ' {fn now()} escape, not by the client clock.
                l_strSQL.Append("INSERT INTO DTSAFDATA(IDJOB,RESPONSEID,ELMNTID,ELMNTDATA,ELMNTSTATUS,ELMNTSTATUSMOTIF,ELMNTSTATUSDATE,DATECREA) VALUES (?,?,?,?,?,?,{fn now()},{fn now()})")
                l_objCommand.CommandText = l_strSQL.ToString

                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("RESPONSEID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, dataelmt.id))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, dataelmt.attributes.payment_id))
                ' The full data element is stored again as JSON text. The size given is
                ' Int32.MaxValue, the largest long-text size ADODB accepts.
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTDATA", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, 2147483647, ConvertObjectToJson("PAYMENT_CHECKS_CREA_REP", dataelmt)))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, status))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTSTATUSMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, motif))

                l_objCommand.Execute(l_lngNbRows, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                ' The builder is emptied after each statement because the next statement is
                ' appended to it, not assigned.
                l_strSQL.Remove(0, l_strSQL.Length)

                'RemoveParameters
                For i = l_objCommand.Parameters.Count - 1 To 0 Step -1
                    ' Parameters are deleted from the last index down, so removing one never
                    ' shifts the index of those still to be deleted.
                    l_objCommand.Parameters.Delete(i)
                Next

                ' A second row with the same status and reason is written to DTSAFDATA_STATUS.
                ' Here ELMNTID is fixed-length adChar, not the adVarWChar used in DTSAFDATA.
                l_strSQL.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                l_objCommand.CommandText = l_strSQL.ToString
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 128, dataelmt.attributes.payment_id))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, status))
                l_objCommand.Parameters.Append(l_objCommand.CreateParameter("ELMNTMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, motif))
                l_objCommand.Execute(l_lngNbRows, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_strSQL.Remove(0, l_strSQL.Length)

                'RemoveParameters
                For i = l_objCommand.Parameters.Count - 1 To 0 Step -1
                    l_objCommand.Parameters.Delete(i)
                Next

                ' Any status other than exactly "favorable" or "pending", including "Error", marks
                ' the source line as an anomaly.
                If status <> "favorable" AndAlso status <> "pending" Then
                    ' The id is split back into POSITION and HPNUM, so "12:A7" gives POSITION 12
                    ' and HPNUM "A7". If the first part is not numeric, CLng throws and the whole
                    ' transaction is left uncommitted.
                    Dim arrElmntId() As String = dataelmt.attributes.payment_id.Split(":"c)
                    ' Code 1001 is added to AFANODESC, either as the first entry or appended after
                    ' a semicolon to the existing codes.
                    l_strSQL.Append("UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'1001' ELSE CONCAT(AFANODESC,';1001') END WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?")
                    l_objCommand.CommandText = l_strSQL.ToString
                    l_objCommand.Parameters.Append(l_objCommand.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                    l_objCommand.Parameters.Append(l_objCommand.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, Nothing, CLng(arrElmntId(0))))
                    ' Index 1 is the POSITION parameter, because FILE_ID was appended first. An
                    ' adNumeric parameter needs its precision and scale set explicitly.
                    l_objCommand.Parameters(1).NumericScale = 0
                    l_objCommand.Parameters(1).Precision = 16
                    l_objCommand.Parameters.Append(l_objCommand.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, arrElmntId(1)))
                    l_objCommand.Execute(l_lngNbRows, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    l_strSQL.Remove(0, l_strSQL.Length)

                    'RemoveParameters
                    For i = l_objCommand.Parameters.Count - 1 To 0 Step -1
                        l_objCommand.Parameters.Delete(i)
                    Next
                    ' The anomaly flag is raised for the caller as soon as any line is flagged.
                    p_blnFindAno = True
                End If

            Next

            ' The commit happens only after every element has been written. Setting the command
            ' and connection to Nothing afterwards means the Finally cleanup receives them already
            ' released.
            l_objConnection.CommitTrans()
            l_objCommand = Nothing

            l_objConnection.Close()
            l_objConnection = Nothing

            ' The merged response file is removed only after a successful commit, and it is kept
            ' in Debug mode. Because it is kept on any failure, the next run replays it.
            If File.Exists(l_strPath) And Not Debug Then
                File.Delete(l_strPath)
            End If

        Catch e As WebException
            ' Only HTTP protocol errors that have a response are examined further. Timeouts, name
            ' resolution failures and other network errors go to 105006.
            If e.Status = WebExceptionStatus.ProtocolError AndAlso e.Response IsNot Nothing Then
                Dim resp As HttpWebResponse = DirectCast(e.Response, HttpWebResponse)
                ' For 400, 401, 403 and 422, the server's body is read, with the stream and
                ' response closed in a Finally block, and raised as 105003 so the API's own
                ' message reaches the caller.
                If resp.StatusCode = HttpStatusCode.BadRequest OrElse resp.StatusCode = HttpStatusCode.Unauthorized OrElse resp.StatusCode = HttpStatusCode.Forbidden OrElse resp.StatusCode = CType(422, System.Net.HttpStatusCode) Then
                    Dim stream As IO.Stream = resp.GetResponseStream()
                    Dim sr As New StreamReader(stream)
                    Dim res As String
                    Try
                        res = sr.ReadToEnd()
                    Finally
                        sr.Close()
                        resp.Close()
                    End Try
                    If Debug Then
                        Console.WriteLine("Response Error [{0}]", res)
                    End If
                    RaiseComException("[105003]" & res)
                Else
                    ' Other HTTP status codes are reported as 105002 with only the numeric code
                    ' and its description.
                    RaiseComException("[105002] HTTP STATUS CODE : [" & CInt(resp.StatusCode) & "] HTTP STATUS DESC :[" & resp.StatusDescription & "]")
                End If
            Else
                RaiseComException("[105006]" & e.Message)
            End If
        Catch e As Exception
            ' The stack trace is added inside an HTML comment only while WriteStackTrace is False.
            ' The flag is then set, so later failures report only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[105001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[105001]" & e.Message)
            End If
        Finally
            ' The cleanup runs on every path, with the recordset, command, connection and
            ' transaction level, whether or not the body finished.
            FreeDbContext(l_objTmpRdst, l_objCommand, l_objConnection, l_lngTransLevel)
            l_objNavMode = Nothing
        End Try
    End Sub

End Class

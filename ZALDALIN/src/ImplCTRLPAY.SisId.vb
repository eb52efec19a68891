' Submits one bank file's payment lines to the SisId API as a batch of payment checks and records
' a status for each line. The file also flags a file's payment lines against name lookup tables
' and a deposit-time window. ImplCtrlTrnBySisId reads the lines from DTSAFBANKFILECP and builds
' one request item per line. It posts the batch, or replays a response saved on disk, and writes
' one DTSAFDATA row and one DTSAFDATA_STATUS row per item inside a single transaction. The m_Ctrl*
' routines run UPDATEs on a command the caller has already connected, and they only ever set the
' by-reference anomaly flag to True.
Imports System.Text
Imports System.IO
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports DTSCOMMONPAY.SISID
Imports DTSSYNCDATA.DbMapping
Imports DTSSYNCDATA.RALMEDEXSerialize


Partial Public Class ImplCTRLPAY
    Inherits ZALDALIN.BASE


#Region "Sisid"
    ''' <summary>
    ''' Checks the license, loads the file's lines, and gets the API response from the saved file or
    ''' a fresh HTTP call. It then matches error references back to request items and inserts their
    ''' statuses. Every failure is turned into a COM exception with a numeric tag, and the Finally
    ''' block hands the database objects to FreeDbContext.
    ''' </summary>
    Public Sub ImplCtrlTrnBySisId(ByVal p_strMode As String, ByVal p_strToken As String, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean, ByVal p_strIdJob As String)
        Dim s_objNavCmd As XPath.XPathNavigator = Nothing
        Dim s_objCnx As New ADODB.Connection
        Dim s_objCmd As New ADODB.Command
        Dim s_objResult As ADODB.Recordset = Nothing
        Dim s_strSql As New System.Text.StringBuilder("", 1024)
        Dim s_intTrans As Integer = 0
        Dim k As Integer = 0
        Dim srvData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        ' The response and request paths are keyed by file id, so each bank file has its own saved
        ' response under the common application data folder.
        Dim pathReponse As String = srvData & "\RALDEVIO" & "\Sisid" & "\" & p_strFileId & "post_resp.json"
        Dim pathRequete As String = srvData & "\RALDEVIO" & "\Sisid" & "\" & p_strFileId & "post_req.json"
        Dim strResponse As String = ""
        Try
            Dim strInfo As String = ""
            ' A zero result from the license check stops the method before any directory, database
            ' or network work is done.
            If Me.m_IsLicOk(strInfo, 2) = 0 Then
                RaiseComException("You do not have a license to use SisId Api.[" & strInfo & "]")
            End If

            ' Both folders must exist before the request or response files are written into them.
            If System.IO.Directory.Exists(srvData & "\RALDEVIO") = False Then
                System.IO.Directory.CreateDirectory(srvData & "\RALDEVIO")
            End If

            If System.IO.Directory.Exists(srvData & "\RALDEVIO" & "\Sisid") = False Then
                System.IO.Directory.CreateDirectory(srvData & "\RALDEVIO" & "\sisid")
            End If

            ' The client cursor location is set before Open so it applies to the connection and to
            ' the recordsets it returns.
            s_objCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            s_objCnx.Open(Me.Dsn_Fi)
            Me.InitConnection(s_objCnx)
            s_objCmd.ActiveConnection = s_objCnx

            Dim list_req As New DTSCOMMONPAY.SISID.LIST_PAYMENT_CHECKS_CREA_REQ
            list_req.audits = New System.Collections.Generic.List(Of PAYMENT_CHECKS_CREA_REQ)()
            list_req.name = "Batch " + p_strIdJob
            s_objCmd.CommandText = "SELECT POSITION,HPNUM,CREDITOR_NAME,CREDITOR_COUNTRY,CREDITOR_ACCOUNT,CREDITOR_BANK_BIC FROM DTSAFBANKFILECP WHERE FILE_ID = ? "
            ' FILE_ID is bound as a 37-character fixed string. It is removed by name right after
            ' Execute so the same command starts the insert loop with an empty parameter
            ' collection.
            s_objCmd.Parameters.Append(s_objCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            s_objResult = s_objCmd.Execute()
            s_objCmd.Parameters.Delete("FILE_ID")

            While s_objResult.EOF = False
                Dim itOrder As New PAYMENT_CHECKS_CREA_REQ
                itOrder.company = New PAYMENT_CHECKS_CREA_REQ_COMPANY
                itOrder.paymentIdentity = New PAYMENT_CHECKS_CREA_REQ_ID
                ' The reference joins POSITION and HPNUM, for example position 3 and HPNUM 1001
                ' give "3:1001". The API echoes this key in its errors, which lets each error be
                ' matched back to its line.
                itOrder.reference = s_objResult.Fields("POSITION").Value.ToString() + ":" + s_objResult.Fields("HPNUM").Value.ToString()

                itOrder.company.name = If(s_objResult.Fields("CREDITOR_NAME").Value Is DBNull.Value, "", s_objResult.Fields("CREDITOR_NAME").Value.ToString())
                itOrder.company.countryCode = If(s_objResult.Fields("CREDITOR_COUNTRY").Value Is DBNull.Value, "", s_objResult.Fields("CREDITOR_COUNTRY").Value.ToString())

                ' A null account becomes an empty string and is trimmed, so padding from
                ' fixed-width columns does not reach the request.
                Dim straccount As String = If(s_objResult.Fields("CREDITOR_ACCOUNT").Value Is DBNull.Value, "", s_objResult.Fields("CREDITOR_ACCOUNT").Value.ToString().Trim())
                ' Only accounts longer than two characters are classified. Shorter or empty
                ' accounts leave both iban and bban unset.
                If straccount <> "" AndAlso straccount.Length > 2 Then
                    ' The first two characters, upper-cased, decide the field. For example
                    ' "fr7630..." gives "FR", which goes to iban if IsCountryCode accepts it,
                    ' while "12345678" goes to bban.
                    If (IsCountryCode(straccount.Substring(0, 2).ToUpper())) Then
                        itOrder.paymentIdentity.iban = straccount
                    Else
                        itOrder.paymentIdentity.bban = straccount
                    End If
                End If
                itOrder.paymentIdentity.bic = If(s_objResult.Fields("CREDITOR_BANK_BIC").Value Is DBNull.Value, "", s_objResult.Fields("CREDITOR_BANK_BIC").Value.ToString().Trim())
                list_req.audits.Add(itOrder)
                s_objResult.MoveNext()
            End While
            s_objResult.Close()
            s_objResult = Nothing

            ' If a saved response exists, no HTTP call is made and that text is parsed instead.
            ' The file is deleted only after a successful commit outside Debug mode, so a rerun
            ' after a database failure replays the earlier response rather than posting the batch
            ' again.
            If System.IO.File.Exists(pathReponse) = False Then
                If p_strMode = "TEST" Then
                    ' The XPath finds the provider whose id/code is "SisId", climbs to that
                    ' provider, and takes the createchecks node for the requested mode. A missing
                    ' node or any mode other than TEST or PROD raises before anything is sent.
                    s_objNavCmd = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""SisId""]/../payment/test/createchecks")
                    If (s_objNavCmd Is Nothing) Then
                        RaiseComException("[105105] createchecks node not found (test)")
                    End If
                ElseIf p_strMode = "PROD" Then
                    s_objNavCmd = m_objNavXml.SelectSingleNode("/provider_list/provider/id[code = ""SisId""]/../payment/prod/createchecks")
                    If (s_objNavCmd Is Nothing) Then
                        RaiseComException("[105107] createchecks node not found (prod)")
                    End If
                Else
                    RaiseComException("[105104] Unknown mode [" + p_strMode + "]")
                End If
                ' The batch is serialized once, and the same string is both logged in Debug mode
                ' and sent as the body.
                Dim l_CustJson As String = ConvertObjectToJson("SISID_LIST_PAYMENT_CHECKS_CREA_REQ", list_req)

                If Debug Then
                    System.IO.File.WriteAllText(pathRequete, l_CustJson)
                End If

                ' Method, endpoint and resource come from child nodes of the selected createchecks
                ' entry. The URL is endpoint and resource joined with no separator added.
                Dim strMethod As String = s_objNavCmd.SelectSingleNode("method").Value
                Dim strEndpoint = s_objNavCmd.SelectSingleNode("endpoint").Value
                Dim strResource = s_objNavCmd.SelectSingleNode("resource").Value

                ' ServicePointManager settings are process-wide, so this callback,
                ' Expect100Continue and the TLS 1.2 setting apply to later requests in the process
                ' too. The callback accepts a server certificate only when there are no policy
                ' errors.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(se As Object, cert As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslerror As System.Net.Security.SslPolicyErrors) As Boolean
                                                                                                                                                     If Debug Then
                                                                                                                                                         Console.WriteLine("Policy Errors " + sslerror.ToString())
                                                                                                                                                     End If
                                                                                                                                                     Return sslerror = System.Net.Security.SslPolicyErrors.None
                                                                                                                                                 End Function)
                System.Net.ServicePointManager.Expect100Continue = True
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

                Dim r As HttpWebRequest = System.Net.WebRequest.Create(strEndpoint + strResource)
                ' The token must be exactly "clientId|secret". Any other count of pipe-separated
                ' parts, including none or an extra pipe, raises error 105109.
                Dim token() As String = p_strToken.Split("|"c)
                If token.Length <> 2 Then
                    RaiseComException("[105109] Wrong Token.")
                End If

                r.Headers.Add("X-IBM-Client-Id", token(0))
                r.Headers.Add("X-IBM-Client-Secret", token(1))
                r.ContentType = "application/json"
                r.Method = strMethod

                ' UTF-8 without a byte order mark keeps the body pure JSON. ContentLength is the
                ' byte count, not the character count: "é" is one character but two bytes.
                Dim enc As UTF8Encoding = New UTF8Encoding(False)
                Dim bytes As Byte() = enc.GetBytes(l_CustJson)
                r.ContentLength = bytes.Length

                Using postStream As Stream = r.GetRequestStream()
                    postStream.Write(bytes, 0, bytes.Length)
                End Using

                ' For non-success HTTP statuses GetResponse throws a WebException, which the first
                ' Catch block turns into tagged errors.
                Dim response As HttpWebResponse = r.GetResponse()
                Dim serverCharSet As String = response.CharacterSet

                Dim encoding As System.Text.Encoding = Nothing
                If (Not String.IsNullOrEmpty(serverCharSet)) Then
                    ' A charset such as "utf-8" starts with "utf" and has "8" after position 0, so
                    ' it maps to UTF-8. Any other declared charset, for example "ISO-8859-1", is
                    ' read as ASCII. A response with no charset defaults to UTF-8.
                    encoding = If(serverCharSet.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso serverCharSet.IndexOf("8") > 0, System.Text.Encoding.UTF8, System.Text.Encoding.ASCII)
                Else
                    encoding = System.Text.Encoding.UTF8
                End If

                Using reader As New IO.StreamReader(response.GetResponseStream(), encoding)
                    strResponse = reader.ReadToEnd
                End Using

                ' The raw response is saved before it is parsed, so a later parsing or database
                ' failure still leaves it on disk for replay.
                System.IO.File.WriteAllText(pathReponse, strResponse)
            Else
                strResponse = System.IO.File.ReadAllText(pathReponse)
            End If

            Dim list_resp = New DTSCOMMONPAY.SISID.LIST_PAYMENT_CHECKS_CREA_REP
            list_resp = DirectCast(ConvertJsonToObject(strResponse, "SISID_LIST_PAYMENT_CHECKS_CREA_REP"), DTSCOMMONPAY.SISID.LIST_PAYMENT_CHECKS_CREA_REP)

            ' A response with no id is treated as a rejected batch, and the whole response text
            ' goes into the error.
            If list_resp.id Is Nothing Then
                RaiseComException("[105108]" + strResponse)
            End If

            Dim ofErr = New System.Collections.Hashtable(10)
            ' Errors are indexed by reference only when the response reports a positive error
            ' count. If the same reference appears twice, Hashtable.Add throws and the general
            ' handler reports it.
            If list_resp.nbErrorItems > 0 Then
                For Each err As LIST_PAYMENT_CHECKS_CREA_REP_ERR In list_resp.errors
                    ofErr.Add(err.reference, err.message)
                Next
            End If

            ' All inserts for every item run in one transaction, which is committed only after the
            ' last item is written.
            s_intTrans = s_objCnx.BeginTrans()
            For Each item As DTSCOMMONPAY.SISID.PAYMENT_CHECKS_CREA_REQ In list_req.audits
                Dim strStatus As String
                Dim strMotif As String
                ' Items whose reference appears in the error table get status "Error" with the API
                ' message. All other items are recorded as "pending" with an empty motive.
                If ofErr.ContainsKey(item.reference) Then
                    strStatus = "Error"
                    strMotif = ofErr(item.reference).ToString()
                Else
                    strStatus = "pending"
                    strMotif = ""
                End If

                ' Both timestamps come from the database's {fn now()} function rather than the
                ' client clock. The six placeholders are filled by the parameters appended next,
                ' in the same order.
                s_strSql.Append("INSERT INTO DTSAFDATA(IDJOB,RESPONSEID,ELMNTID,ELMNTDATA,ELMNTSTATUS,ELMNTSTATUSMOTIF,ELMNTSTATUSDATE,DATECREA) VALUES (?,?,?,?,?,?,{fn now()},{fn now()})")
                s_objCmd.CommandText = s_strSql.ToString()
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("RESPONSEID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, list_resp.id))

                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, item.reference))
                ' The full JSON of the individual request item is stored, so each row keeps
                ' exactly what was sent for that line.
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTDATA", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, ConvertObjectToJson("SISID_PAYMENT_CHECKS_CREA_REQ", item)))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, strStatus))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTSTATUSMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, strMotif))
                s_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                s_strSql.Remove(0, s_strSql.Length)
                ' Parameters are deleted from the highest index down, so removing one never shifts
                ' the index of a parameter not yet deleted.
                For k = s_objCmd.Parameters.Count - 1 To 0 Step -1
                    s_objCmd.Parameters.Delete(k)
                Next

                ' A matching status-history row is written for the same item with the same status
                ' and motive.
                s_strSql.Append("INSERT INTO DTSAFDATA_STATUS(IDJOB,ELMNTID,ELMNTSTATUS,ELMNTMOTIF,DATECREA) VALUES (?,?,?,?,{fn now()})")
                s_objCmd.CommandText = s_strSql.ToString()
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTID", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, item.reference))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTSTATUS", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, strStatus))
                s_objCmd.Parameters.Append(s_objCmd.CreateParameter("ELMNTMOTIF", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 2000, strMotif))

                s_objCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                s_strSql.Remove(0, s_strSql.Length)
                For k = s_objCmd.Parameters.Count - 1 To 0 Step -1
                    s_objCmd.Parameters.Delete(k)
                Next

            Next
            ' Commit comes before the connection is closed. The command and connection are then
            ' released, and FreeDbContext in Finally receives them along with the transaction
            ' level.
            s_objCnx.CommitTrans()
            s_objCmd = Nothing
            s_objCnx.Close()
            s_objCnx = Nothing

            ' The saved response is kept in Debug mode for inspection. Otherwise it is removed so
            ' the next run calls the API again.
            If System.IO.File.Exists(pathReponse) And Debug = False Then
                System.IO.File.Delete(pathReponse)
            End If

        Catch ex As System.Net.WebException
            ' Only protocol errors that carry a response have an HTTP status and body to report.
            ' Timeouts, DNS failures and similar errors fall to error 105106 with the exception
            ' message.
            If ex.Status = System.Net.WebExceptionStatus.ProtocolError _
                AndAlso ex.Response IsNot Nothing Then
                Dim r As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                ' For 400, 401, 403, 408 and 429 the server's body is read and returned as error
                ' 105103. The response is closed after reading.
                If r.StatusCode = HttpStatusCode.BadRequest _
                                                            OrElse r.StatusCode = HttpStatusCode.Unauthorized _
                                                            OrElse r.StatusCode = HttpStatusCode.Forbidden _
                                                            OrElse r.StatusCode = HttpStatusCode.RequestTimeout _
                                                            OrElse r.StatusCode = CType(429, HttpStatusCode) Then
                    Dim body As Stream = r.GetResponseStream()
                    Dim strError As String
                    Using sr As New StreamReader(body)
                        strError = sr.ReadToEnd()
                    End Using
                    r.Close()
                    If Debug Then
                        Console.WriteLine("Response Error [{0}]", strError)
                    End If
                    RaiseComException("[105103]" + strError)
                Else
                    ' Other HTTP error statuses report only the numeric code and the status
                    ' description as error 105102.
                    RaiseComException("[105102] HTTP STATUS CODE : [" & r.StatusCode & "] " & "HTTP STATUS DESC :[" & r.StatusDescription & "]")
                End If
            Else
                RaiseComException("[105106]" + ex.Message)
            End If
        Catch ex As Exception
            ' WriteStackTrace is set the first time a general error occurs. Only that first error
            ' carries the stack trace inside an HTML comment, and later errors report the message
            ' alone.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[105101]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[105101]" + ex.Message)
            End If
        Finally
            Me.FreeDbContext(s_objResult, s_objCmd, s_objCnx, s_intTrans)
            s_objNavCmd = Nothing
        End Try

    End Sub
#End Region

#Region "Fi List"
    ''' <summary>
    ''' Flags lines of the file whose creditor name, and then whose creditor bank name, matches an
    ''' RS value in DTSAFOFACSDNSEARCH. Code 300 is appended for a name match and 301 for a
    ''' bank-name match. A line matching both ends up with "300;301", or with both codes after any
    ''' codes already present.
    ''' </summary>
    Private Sub m_CtrlOfacList(ByRef p_oCmd As ADODB.Command, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim l_objResult As Object = Nothing
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'300' ELSE " _
            & "CONCAT(AFANODESC,N';300') END WHERE EXISTS(SELECT DTSAFOFACSDNSEARCH.RS FROM DTSAFOFACSDNSEARCH WHERE " _
            & "DTSAFBANKFILECP.CREDITOR_NAME = DTSAFOFACSDNSEARCH.RS) AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        ' The first argument of Execute receives the number of affected rows. Any count above zero
        ' sets the caller's anomaly flag.
        p_oCmd.Execute(l_objResult, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(l_objResult.ToString()) > 0 Then
            p_blnFindAno = True
        End If
        ' Removing FILE_ID by name hands the command back to the caller with the parameter
        ' collection it received, so it can be reused for the next check.
        p_oCmd.Parameters.Delete("FILE_ID")

        ' The second UPDATE reuses the same command, with FILE_ID added again because it was
        ' removed after the first statement.
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'301' ELSE " _
            & "CONCAT(AFANODESC,N';301') END WHERE EXISTS(SELECT DTSAFOFACSDNSEARCH.RS FROM DTSAFOFACSDNSEARCH WHERE " _
            & "DTSAFBANKFILECP.CREDITOR_BANK_NAME = DTSAFOFACSDNSEARCH.RS) AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(l_objResult, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(l_objResult.ToString()) > 0 Then
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")
    End Sub

    ''' <summary>
    ''' Flags lines whose creditor name matches an RS value in DTSAFEUSEARCH. Code 400 is appended,
    ''' or set when AFANODESC is null, and AFANOID is set to 1.
    ''' </summary>
    Private Sub m_CtrlEuList(ByRef p_oCmd As ADODB.Command, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim l_objResult As Object = Nothing
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'400' ELSE " _
                    & "CONCAT(AFANODESC,N';400') END WHERE EXISTS(SELECT DTSAFEUSEARCH.RS FROM DTSAFEUSEARCH WHERE DTSAFBANKFILECP.CREDITOR_NAME = " _
                    & "DTSAFEUSEARCH.RS) AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(l_objResult, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(l_objResult.ToString()) > 0 Then
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")
    End Sub

    ''' <summary>
    ''' Flags lines whose creditor name matches an RS value in DTSAFUNSEARCH, appending code 500 in
    ''' the same way as the other list checks.
    ''' </summary>
    Private Sub m_CtrlUnList(ByRef p_oCmd As ADODB.Command, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim l_objResult As Object = Nothing
        p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'500' ELSE " _
                    & "CONCAT(AFANODESC,N';500') END WHERE EXISTS(SELECT DTSAFUNSEARCH.RS FROM DTSAFUNSEARCH WHERE DTSAFBANKFILECP.CREDITOR_NAME = " _
                    & "DTSAFUNSEARCH.RS) AND DTSAFBANKFILECP.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        p_oCmd.Execute(l_objResult, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
        If CInt(l_objResult.ToString()) > 0 Then
            p_blnFindAno = True
        End If
        p_oCmd.Parameters.Delete("FILE_ID")
    End Sub
#End Region

#Region "Deposit Hour"
    ''' <summary>
    ''' Reads the deposit window for the file's procedure task of type 8. It then flags every line
    ''' of the file whose bank file creation time of day falls outside that window.
    ''' </summary>
    Private Sub m_CtrlDepositHour(ByRef p_oCmd As ADODB.Command, ByVal p_strFileId As String, ByRef p_blnFindAno As Boolean)
        Dim l_objResult As Object = Nothing
        Dim l_objResultTask As ADODB.Recordset = Nothing
        Dim l_strDepPeriodBeg As String = ""
        Dim l_strDepPeriodEnd As String = ""
        ' The left joins keep the task row even when either bound is missing, and a missing bound
        ' comes back as null.
        p_oCmd.CommandText = "SELECT D1.TVARCHAR AS DEPPERIODBEG, D2.TVARCHAR AS DEPPERIODEND" & vbCrLf _
                          & "                              FROM DTSAFPROC_EXEC,DTSPAYPROC_TASK " & vbCrLf _
                          & "                              LEFT OUTER JOIN DTSPAYPROC_TASK_DATA D1 ON DTSPAYPROC_TASK.IDTASK = D1.IDTASK AND D1.DATANAME = 'DEPPERIODBEG' " & vbCrLf _
                          & "                              LEFT OUTER JOIN DTSPAYPROC_TASK_DATA D2 ON DTSPAYPROC_TASK.IDTASK = D2.IDTASK AND D2.DATANAME = 'DEPPERIODEND' " & vbCrLf _
                          & "                              WHERE DTSAFPROC_EXEC.IDPROC = DTSPAYPROC_TASK.IDPROC AND DTSPAYPROC_TASK.TASKTYPE = 8 AND DTSAFPROC_EXEC.FILE_ID = ?"
        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
        l_objResultTask = p_oCmd.Execute()
        p_oCmd.Parameters.Delete("FILE_ID")

        ' Only the first row is used. With no matching task both bounds stay empty and no UPDATE
        ' is run.
        If l_objResultTask.EOF = False Then
            l_strDepPeriodBeg = If(l_objResultTask.Fields("DEPPERIODBEG").Value Is DBNull.Value, "", l_objResultTask.Fields("DEPPERIODBEG").Value)
            l_strDepPeriodEnd = If(l_objResultTask.Fields("DEPPERIODEND").Value Is DBNull.Value, "", l_objResultTask.Fields("DEPPERIODEND").Value)
        End If
        l_objResultTask.Close()
        l_objResultTask = Nothing

        ' Both bounds must be present. Each must begin with four digits in HHMM form, or Substring
        ' and CInt throw.
        If l_strDepPeriodBeg <> "" AndAlso l_strDepPeriodEnd <> "" Then
            ' Dsn_FiType 1 uses DATEPART syntax and other types use EXTRACT. Both build minutes
            ' since midnight from the creation time.
            If (Me.Dsn_FiType = 1) Then
                ' The bounds are turned into minutes and inlined as integer literals, with the
                ' range inclusive at both ends. For example "0830" and "1745" give 510 and 1065,
                ' so a file created at 18:02 (1082 minutes) has no matching row, and NOT EXISTS
                ' flags its lines with 700.
                p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'700' ELSE " _
                                      & "CONCAT(AFANODESC,N';700') END WHERE " & vbCrLf _
                                      & "                                      NOT EXISTS(" & vbCrLf _
                                      & "                                                    SELECT DTSAFBANKFILE.DATECREA FROM DTSAFBANKFILE WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID " & vbCrLf _
                                      & "                                                    AND DATEPART(HOUR, DTSAFBANKFILE.DATECREA) * 60 + DATEPART(MINUTE, DTSAFBANKFILE.DATECREA) >= " & (CInt(l_strDepPeriodBeg.Substring(0, 2)) * 60 + CInt(l_strDepPeriodBeg.Substring(2, 2))) & " " & vbCrLf _
                                      & "                                                    AND DATEPART(HOUR, DTSAFBANKFILE.DATECREA) * 60 + DATEPART(MINUTE, DTSAFBANKFILE.DATECREA) <= " & (CInt(l_strDepPeriodEnd.Substring(0, 2)) * 60 + CInt(l_strDepPeriodEnd.Substring(2, 2))) & vbCrLf _
                                      & "                                                 ) " & vbCrLf _
                                      & "                                      AND DTSAFBANKFILECP.FILE_ID = ?"
            Else
                p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'700' ELSE " _
                                      & "CONCAT(AFANODESC,N';700') END WHERE " & vbCrLf _
                                      & "                                      NOT EXISTS(" & vbCrLf _
                                      & "                                                    SELECT DTSAFBANKFILE.DATECREA FROM DTSAFBANKFILE WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID " & vbCrLf _
                                      & "                                                    AND EXTRACT(HOUR FROM DTSAFBANKFILE.DATECREA) * 60 + EXTRACT(MINUTE FROM DTSAFBANKFILE.DATECREA) >= " & (CInt(l_strDepPeriodBeg.Substring(0, 2)) * 60 + CInt(l_strDepPeriodBeg.Substring(2, 2))) & " " & vbCrLf _
                                      & "                                                    AND EXTRACT(HOUR FROM DTSAFBANKFILE.DATECREA) * 60 + EXTRACT(MINUTE FROM DTSAFBANKFILE.DATECREA) <= " & (CInt(l_strDepPeriodEnd.Substring(0, 2)) * 60 + CInt(l_strDepPeriodEnd.Substring(2, 2))) & vbCrLf _
                                      & "                                                 ) " & vbCrLf _
                                      & "                                      AND DTSAFBANKFILECP.FILE_ID = ?"
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            p_oCmd.Execute(l_objResult, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ' As in the list checks, any affected row sets the anomaly flag, and the flag is never
            ' reset here.
            If CInt(l_objResult.ToString()) > 0 Then
                p_blnFindAno = True
            End If
            p_oCmd.Parameters.Delete("FILE_ID")
        End If
    End Sub
#End Region
End Class

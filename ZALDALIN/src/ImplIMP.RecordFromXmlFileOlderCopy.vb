' Imports a payment XML file into DTSPAYVIR_TMP. Each <payment> element is wrapped into its own
' small XML document and passed to m_RecordFromObject. That method writes through one shared ADO
' command inside a single transaction on the Dsn_Fi connection, and a set of hashtables created
' once per file goes to every call. After the loop, batch-level SQL adjusts statuses and dates for
' the batch id from m_CreateBatchId. When a job id is set, post-generation exits are registered
' through m_SetExitsPostGen, from cloud partner configuration or from the job's payment mode. The
' work between batch creation and commit runs under g_Semaphore.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Sage.fcs.client
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Text.Encoding
Imports System.Xml.XPath
Imports SevenZip
Imports TranscodageLib
Imports System.Threading


Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' p_iNbOfRecord is only incremented, once per payment, so the caller's starting value is kept.
    ''' p_lngIdBatch receives the id from m_CreateBatchId and is set back to 0 when the count is
    ''' still 0 at the end. Failures are rethrown through RaiseComException with a [1000] prefix.
    ''' </summary>
    Public Sub ImplRecordFromXmlFile(ByVal p_strVirType As String, ByVal p_strLevel As String, ByVal p_strXmlFile As String, ByRef p_iNbOfRecord As Integer, ByRef p_lngIdBatch As Long)

        ' Reads payment tags one at a time through FirstXMLValue and NextXMLValue; it is closed
        ' after the loop, or in the outer Catch on failure.
        Dim objXmlFile As SERVEROBRLib.FastXmlFile = Nothing

        Dim nTagBenefCount As Integer

        ' One buffer is reused for every payment and is emptied after each one, so no per-payment
        ' allocation is needed.
        Dim strBuffer As New System.Text.StringBuilder("", 8192)
        Dim objObject As Object = Nothing
        Dim objCon As New ADODB.Connection
        Dim objAdoCommand As New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing

        Dim nTransactionLevel As Integer

        Dim strModePaiement As String = Nothing
        Dim strNomFacteur As String = Nothing
        Dim strClientExt As String = Nothing

        ' Holds the row count of the transition update. It stays Nothing when that update is
        ' skipped, and that later also skips the APRUN association.
        Dim lngRecordsEffected As Object = Nothing

        Dim wfile As XPath.XPathNavigator = Nothing
        Dim tmem As IO.MemoryStream = Nothing
        Dim utf8 As New UTF8Encoding

        ' These hashtables live for the whole file and go by reference to every m_RecordFromObject
        ' call, so anything stored in them while handling one payment is still visible for later
        ' payments of the same file.
        Dim clientAddrLine1 As New Hashtable(20)
        Dim clientAddrLine2 As New Hashtable(20)
        Dim clientAddrLine3 As New Hashtable(20)
        Dim clientAddrLine4 As New Hashtable(20)
        Dim clientAddrLine5 As New Hashtable(20)

        Dim benefProductName As New Hashtable(20)

        Dim idCarrierKey As New Hashtable(20)
        Dim idCarrierKeyOri As New Hashtable(20)

        Dim benefCurrency As New Hashtable(20)
        Dim donorDrestCurrency As New Hashtable(20)
        Dim debitSpace As New Hashtable(20)

        Dim benefOriName As New Hashtable(20)
        Dim benefOriAddress1 As New Hashtable(20)
        Dim benefOriAddress2 As New Hashtable(20)
        Dim benefOriCity As New Hashtable(20)
        Dim benefOriCountry As New Hashtable(20)

        Dim paymentCreditDescPerTransaction As New Hashtable(20)
        Dim paymentDebitDescPerTransaction As New Hashtable(20)

        Dim beneficiaryAgentBIC As New Hashtable(20)
        Dim benefAccountNumberNATIO As New Hashtable(20)
        Dim benefAccountCurrency As New Hashtable(20)
        Dim benefAccountIsBBAN As New Hashtable(20)

        Try
            objXmlFile = New SERVEROBRLib.FastXmlFile
            objXmlFile.SetDoc(p_strXmlFile)
            ' A count of -1 and a count of 0 are rejected with different errors before any
            ' database work starts.
            nTagBenefCount = objXmlFile.GetNumberofXMLTag("payment")

            If nTagBenefCount = -1 Then
                RaiseComException(ERROR1)
            ElseIf nTagBenefCount = 0 Then
                RaiseComException(ERROR2)
            End If

            ' Fills strClientExt from the document; it is only used when the batch row is created.
            m_GetXmlAttrib(objXmlFile, strClientExt)

            objObject = objXmlFile.FirstXMLValue("payment")

            Call InitCommand(objAdoCommand, True)

            objCon.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' Read-uncommitted isolation is set only for Dsn_FiType 1, the same type the cloud
            ' partner branch insists on.
            If Dsn_FiType = 1 Then
                objCon.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            objCon.Open(Dsn_Fi)
            Call InitConnection(objCon)

            ' The returned level is kept so the outer Catch can hand it to FreeDbContext together
            ' with the command and connection.
            nTransactionLevel = objCon.BeginTrans

            objAdoCommand.ActiveConnection = objCon

            ' The batch is created inside the transaction, so a later failure rolls it back along
            ' with the payments. p_lngIdBatch is set here and filters every batch-level statement
            ' below.
            Call m_CreateBatchId(objAdoCommand, p_lngIdBatch, p_strXmlFile, strClientExt, p_strLevel, p_strVirType)
            ' WaitOne returns False when TIMEOUT elapses, and processing still goes on. brolock
            ' records whether a Release is owed, so the semaphore is released only when it was
            ' actually acquired.
            Dim brolock As Boolean = g_Semaphore.WaitOne(TIMEOUT, False)
            Try
                Dim cpentity As String = ""
                Dim cpclient As String = ""
                Dim cpdb As String = ""
                Dim cpurl As String = ""
                Dim cpbdk As String = ""

                ' The regex from the cloud partner rule is matched against the connection's
                ' Initial Catalog. Group 1 becomes the partner entity and group 2 the client. The
                ' entity replaces %CP% in both the database name and the REST url. cpurl is
                ' everything after the first colon of PayFlowMd: "CLOUDPARTNER:abc" gives "abc",
                ' and with no colon IndexOf returns -1, so the whole string is kept.
                If PayFlowMd.StartsWith("CLOUDPARTNER") Then
                    If Dsn_FiType <> 1 Then
                        If Debug Then Console.WriteLine("Cloud Partner only works with Sql Server")
                        RaiseComException("Your environment do not support Cloud Partner.")
                    End If
                    Dim rbdk As Regex = New Regex(NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/db/base_scs_sxa").Value)
                    Dim mbdk As Match = rbdk.Match(objCon.Properties("Initial Catalog").Value.ToString)
                    If mbdk.Success Then
                        cpentity = mbdk.Groups(1).Value
                        cpclient = mbdk.Groups(2).Value
                        cpdb = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/db/base_sxbe").Value
                        cpdb = cpdb.Replace("%CP%", cpentity)
                        cpurl = PayFlowMd.Substring(PayFlowMd.IndexOf(":") + 1)
                    Else
                        If Debug Then Console.WriteLine("Your schema name Is Not correct [" & objCon.Properties("Current Catalog").Value.ToString & "].")
                        RaiseComException("Your schema name Is Not correct.")
                    End If
                    cpbdk = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/restsrvc/url").Value
                    cpbdk = cpbdk.Replace("%CP%", cpentity)
                End If
                ' The loop ends when NextXMLValue yields an empty value, which happens after the
                ' last payment tag.
                Do While Not String.IsNullOrEmpty(objObject.ToString)

                    ' The fragment is wrapped in a payment_list root with a UTF-8 declaration, and
                    ' the bytes below are UTF-8 encoded to match, so each payment parses as a
                    ' standalone document.
                    strBuffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    strBuffer.Append("<payment_list>")
                    strBuffer.Append(objObject.ToString())
                    strBuffer.Append("</payment_list>")

                    tmem = New IO.MemoryStream(utf8.GetBytes(strBuffer.ToString()), True)
                    Dim xfile As XPathDocument
                    xfile = New XPathDocument(tmem)
                    wfile = xfile.CreateNavigator()

                    Call m_RecordFromObject(p_strVirType, p_strLevel, wfile, p_lngIdBatch, objAdoCommand, clientAddrLine1, clientAddrLine2, clientAddrLine3, clientAddrLine4, clientAddrLine5, benefProductName, idCarrierKey, idCarrierKeyOri, benefCurrency, donorDrestCurrency, debitSpace, benefOriName, benefOriAddress1, benefOriAddress2, benefOriCity, benefOriCountry, paymentCreditDescPerTransaction, paymentDebitDescPerTransaction, beneficiaryAgentBIC, benefAccountNumberNATIO, benefAccountCurrency, benefAccountIsBBAN)
                    ' A payment is counted only after m_RecordFromObject returns without throwing.
                    p_iNbOfRecord += 1

                    ' Clearing is required: otherwise the next document would carry two
                    ' payment_list roots and fail to parse.
                    strBuffer.Remove(0, strBuffer.Length)
                    objObject = Nothing

                    tmem.Dispose()
                    tmem = Nothing
                    wfile = Nothing
                    objObject = objXmlFile.NextXMLValue()

                Loop
                objXmlFile.CloseDoc()

                ' Runs only for level TRN and types other than op and vts. Batch rows whose
                ' issuing bank party is flagged AS_TRANSITION = 1, or whose debit account is
                ' flagged AS_TRANSITION_CPTE = 1, get STATUS 12.
                If p_strLevel = "TRN" AndAlso p_strVirType.ToString <> "op" AndAlso p_strVirType.ToString <> "vts" Then
                    objAdoCommand.CommandText = "UPDATE DTSPAYVIR_TMP Set STATUS = 12 WHERE (BANKEMET = (Select VPNAME FROM DTSPAYPARTIES E WHERE E.VPNAME=DTSPAYVIR_TMP.BANKEMET And E.AS_TRANSITION = 1) Or ACCT_FROM = (Select COMPTE FROM DTSPAYCPTE C WHERE C.COMPTE = DTSPAYVIR_TMP.ACCT_FROM And C.AS_TRANSITION_CPTE = 1)) And VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString
                    objAdoCommand.Execute(lngRecordsEffected, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' Only when the previous update changed at least one row does the batch move
                    ' to status 6, with a matching history row stamped with the current user.
                    If CLng(lngRecordsEffected) > 0 Then
                        objAdoCommand.CommandText = "UPDATE DTSPAYPAYBATCH SET STATUS = 6 WHERE IDBATCH = " & p_lngIdBatch.ToString
                        objAdoCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        objAdoCommand.CommandText = "INSERT INTO DTSPAYSTATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (" & p_lngIdBatch.ToString & ",6,{fn now()},'" & Replace(User_Name, "'", "''") & "',N'" + FullUser_Name.Replace("'", "''") + "')"
                        objAdoCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                End If

                '2016 02 25
                If p_strVirType.ToString <> "op" Then
                    ' For every type except op, OP_DATE_INIT is copied from OP_DATE on all rows of
                    ' the batch.
                    objAdoCommand.CommandText = "UPDATE DTSPAYVIR_TMP SET OP_DATE_INIT = OP_DATE WHERE VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString
                    objAdoCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                End If

                '2016 02 25
                If p_strVirType.ToString <> "op" Then
                    ' VAL_DATE defaults to OP_DATE only where it is still NULL, so values supplied
                    ' in the file are kept.
                    objAdoCommand.CommandText = "UPDATE DTSPAYVIR_TMP SET VAL_DATE = OP_DATE WHERE VAL_DATE IS NULL AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString
                    objAdoCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' Post-generation exits are registered only when a job id is present.
                If Not String.IsNullOrWhiteSpace(Id_Job) Then
                    If PayFlowMd.StartsWith("CLOUDPARTNER") Then
                        ' In cloud partner mode the job's PAYMODE is forced to APPLICANT. The
                        ' IDJOB parameter is deleted right after execution so the shared command
                        ' carries no leftover parameter into later statements.
                        objAdoCommand.CommandText = "UPDATE DTSPAYJOB SET PAYMODE = 'APPLICANT' WHERE IDJOB = ? AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                        objAdoCommand.Parameters.Append(objAdoCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, Id_Job))
                        rs = objAdoCommand.Execute()
                        objAdoCommand.Parameters.Delete("IDJOB")
                        ' A separate connection to cpurl groups the batch rows by ordering party
                        ' and joins them to AUTACK_MD and SIGN_ENT in the partner database cpdb.
                        ' This yields one row per ordering party, bank, client, service and
                        ' protocol.
                        Dim cpcon As New ADODB.Connection
                        Dim cpcmd As New ADODB.Command
                        Dim cprs As ADODB.Recordset = Nothing
                        Dim cpl As New List(Of CloudPartnerData)
                        Dim ctxid As Integer = 0
                        Try
                            cpcon.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            cpcon.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
                            cpcon.Open(cpurl)
                            ctxid = cpcon.BeginTrans
                            cpcmd.ActiveConnection = cpcon
                            cpcmd.CommandText = "SELECT T2.DONORDRE, T3.VCNAME, T3.VPNAME, T3.VXNAME, T3.PROTOCOLE FROM  DTSPAYVIR_TMP T2, " & cpdb & ".dbo.AUTACK_MD T3 " & " WHERE " & " T3.VPNAME = T2.BANKEMET " & " AND T3.VCNAME = (SELECT VPNAME FROM " & cpdb & ".dbo.SIGN_ENT WHERE ENSEIGNE = T2.DONORDRE) " & " AND T2.IDBATCH = " & p_lngIdBatch.ToString & " GROUP BY T2.DONORDRE, T3.VCNAME, T3.VPNAME, T3.VXNAME, T3.PROTOCOLE "
                            cprs = cpcmd.Execute
                            Do While Not cprs.EOF
                                Dim cpd As CloudPartnerData = New CloudPartnerData()
                                cpd.bank = cprs.Fields("VPNAME").Value.ToString.Trim
                                cpd.client = cprs.Fields("VCNAME").Value.ToString.Trim
                                cpd.donordre = cprs.Fields("DONORDRE").Value.ToString.Trim
                                ' Known protocol codes map to names. Any other value is kept as
                                ' its own text, so a code of 8 yields "8".
                                Select Case CLng(cprs.Fields("PROTOCOLE").Value)
                                    Case 2
                                        cpd.protocol = "PeSITD"
                                    Case 4
                                        cpd.protocol = "PeSITE"
                                    Case 32
                                        cpd.protocol = "Etebac3"
                                    Case 128
                                        cpd.protocol = "Ftp"
                                    Case 256
                                        cpd.protocol = "Email"
                                    Case 131072
                                        cpd.protocol = "Http"
                                    Case 262144
                                        cpd.protocol = "X400"
                                    Case 524288
                                        cpd.protocol = "Mom"
                                    Case 1048576
                                        cpd.protocol = "External"
                                    Case 4194304
                                        cpd.protocol = "CopyFile"
                                    Case 16777216
                                        cpd.protocol = "OFtp"
                                    Case 33554432
                                        cpd.protocol = "Soap"
                                    Case 67108864
                                        cpd.protocol = "Swift"
                                    Case 134217728
                                        cpd.protocol = "As2"
                                    Case 268435456
                                        cpd.protocol = "Ebics"
                                    Case 536870912
                                        cpd.protocol = "Sftp"
                                    Case 1073741824
                                        cpd.protocol = "Padef"
                                    Case Else
                                        cpd.protocol = cprs.Fields("PROTOCOLE").Value.ToString
                                End Select
                                cpd.service = cprs.Fields("VXNAME").Value.ToString.Trim
                                ' The service name, with every occurrence of the client name
                                ' removed, is looked up among the configured services; "PAYABC"
                                ' with client "ABC" is looked up as "PAY". A match supplies the
                                ' format into profilpay and keeps the row. Unmatched rows are
                                ' dropped, with a message only in Debug mode.
                                If NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/srvcs/srvc[@n = '" & cpd.service.Replace(cpclient, "") & "']") Is Nothing Then
                                    If Debug Then Console.WriteLine($"CloudPartner Service Error For Partner [{cpentity}] And Client [{cpclient}] : [{cpd.service}]")
                                Else
                                    cpd.profilpay = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/srvcs/srvc[@n = '" & cpd.service.Replace(cpclient, "") & "']/format").Value
                                    cpl.Add(cpd)
                                End If
                                cprs.MoveNext()
                            Loop
                            cprs.Close()
                            cprs = Nothing
                            ' Commits only when BeginTrans reported a level above 0.
                            If ctxid > 0 Then cpcon.CommitTrans()
                            cpcon.Close()
                        Catch ex As Exception
                            ' After releasing the partner objects, the rethrown error passes
                            ' through the inner Catch, which releases the semaphore, and then
                            ' reaches the outer Catch, which frees the main transaction.
                            FreeDbContext(cprs, cpcmd, cpcon, ctxid)
                            RaiseComException("CloudPartner Connection Error :" & ex.Message)
                        End Try
                        ' No usable service row aborts the whole import, since no exit could be
                        ' registered.
                        If cpl.Count = 0 Then
                            If Debug Then Console.WriteLine($"CloudPartner Paramaters Error For Partner [{cpentity}] And Client [{cpclient}] :")
                            RaiseComException($"CloudPartner Paramaters Error For Partner [{cpentity}] And Client [{cpclient}] :")
                        End If
                        For Each cpd As CloudPartnerData In cpl
                            ' IDCAT is set from the category whose LIBELLE equals profilpay. The
                            ' exit name is taken from between the first character and the first
                            ' "]": "[FMT]x" has "]" at index 4, so Substring(1, 3) gives "FMT". A
                            ' profilpay without "]" makes the length negative, and Substring
                            ' throws.
                            objAdoCommand.CommandText = "UPDATE DTSPAYVIR_TMP SET IDCAT = (SELECT IDCAT from DTSPAYCAT_TRANS_PAY WHERE LIBELLE = '" & Replace(cpd.profilpay, "'", "''") & "' AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "') WHERE DONORDRE = '" & cpd.donordre.Replace("'", "''") & "' AND BANKEMET = '" & Replace(cpd.bank, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString
                            objAdoCommand.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            m_SetExitsPostGen(cpd.bank, cpd.donordre, CStr(cpd.profilpay.Substring(1, cpd.profilpay.IndexOf("]") - 1)), cpd.service, cpd.protocol, cpd.client, cpbdk)
                        Next
                    Else
                        'on va rechercher le mode de paiement de la factory
                        objAdoCommand.CommandText = "SELECT PAYMODE FROM DTSPAYJOB WHERE IDJOB = ? AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
                        objAdoCommand.Parameters.Append(objAdoCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, Id_Job))
                        rs = objAdoCommand.Execute()
                        objAdoCommand.Parameters.Delete("IDJOB")

                        If Not rs.EOF Then
                            strModePaiement = rs.Fields("PAYMODE").Value.ToString
                            If strModePaiement <> "PAYOR" AndAlso strModePaiement <> "PAYEE" AndAlso strModePaiement <> "APPLICANT" AndAlso strModePaiement <> "CENTRAL" Then
                                RaiseComException("UNKNOWN PAYMENT FACTORY MODE [" + strModePaiement + "]")
                            End If
                        Else
                            RaiseComException("UNKNOWN PAYMENT FACTORY MODE")
                        End If

                        rs.Close()
                        rs = Nothing

                        ' The mode picks the staging column that groups exits: PAYEUR for PAYOR,
                        ' PAYE for PAYEE, DONORDRE for APPLICANT. For CENTRAL the grouping is by
                        ' bank and profile only.
                        If strModePaiement = "PAYOR" Then

                            objAdoCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYEUR,DTSPAYPROFIL_PAY.PROFORMNAME FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY" & " WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString & " GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYEUR,DTSPAYPROFIL_PAY.PROFORMNAME"

                        ElseIf strModePaiement = "PAYEE" Then

                            objAdoCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYE,DTSPAYPROFIL_PAY.PROFORMNAME FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY" & " WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString & " GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYE,DTSPAYPROFIL_PAY.PROFORMNAME"

                        ElseIf strModePaiement = "APPLICANT" Then

                            objAdoCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.DONORDRE,DTSPAYPROFIL_PAY.PROFORMNAME FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY" & " WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString & " GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.DONORDRE,DTSPAYPROFIL_PAY.PROFORMNAME"

                        ElseIf strModePaiement = "CENTRAL" Then

                            objAdoCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYPROFIL_PAY.PROFORMNAME FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY" & " WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString & " GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYPROFIL_PAY.PROFORMNAME"

                        End If

                        rs = objAdoCommand.Execute()

                        ' One exit is registered per distinct bank, party and profile group.
                        ' CENTRAL passes "*" as the party name.
                        Do While Not rs.EOF

                            If strModePaiement = "PAYOR" Then

                                strNomFacteur = rs.Fields("PAYEUR").Value.ToString

                            ElseIf strModePaiement = "PAYEE" Then

                                strNomFacteur = rs.Fields("PAYE").Value.ToString

                            ElseIf strModePaiement = "APPLICANT" Then

                                strNomFacteur = rs.Fields("DONORDRE").Value.ToString

                            ElseIf strModePaiement = "CENTRAL" Then

                                strNomFacteur = "*"

                            End If

                            m_SetExitsPostGen(rs.Fields("BANKEMET").Value.ToString, strNomFacteur, rs.Fields("PROFORMNAME").Value.ToString)

                            rs.MoveNext()

                        Loop

                        rs.Close()
                        rs = Nothing

                    End If
                End If
                ' The commit comes after all batch-level updates and exit registration, so the
                ' staging rows and those updates become visible together.
                objCon.CommitTrans()

                'libere la memoire
                objAdoCommand = Nothing

                objCon.Close()
                objCon = Nothing
                ' Success and the inner Catch each release once, and only when brolock shows the
                ' semaphore was taken.
                If brolock Then g_Semaphore.Release()
            Catch ex As Exception
                If brolock Then g_Semaphore.Release()
                ' Rethrowing here sends control to the outer Catch, which frees the database
                ' context with nTransactionLevel.
                RaiseComException(ex.Message)
            End Try

            ' A file that produced no records reports batch id 0 to the caller.
            If p_iNbOfRecord = 0 Then p_lngIdBatch = 0

            Try
                ' The APRUN association runs only when the transition update touched rows. Any
                ' failure here is swallowed, so the import result already committed stands.
                If Not lngRecordsEffected Is Nothing AndAlso CLng(lngRecordsEffected) > 0 Then
                    'APRUN asso batch with AP
                    Dim CAPRUN As New APRUN
                    CAPRUN.DsnFi = Dsn_Fi
                    Dim erreur As Integer = 0
                    CAPRUN.AssoBatchWithAp(erreur)
                End If
            Catch ex As Exception
            End Try

            ' Leaves before the outer Catch; the Finally block still runs.
            Exit Sub

        Catch ex As Exception

            ' Frees the recordset, command and connection, passing the saved transaction level so
            ' the open transaction can be handled. The XML document is also closed, because the
            ' loop may have stopped part way.
            FreeDbContext(rs, objAdoCommand, objCon, nTransactionLevel)

            If Not objXmlFile Is Nothing Then
                objXmlFile.CloseDoc()
            End If

            ' WriteStackTrace is never reset here, so only the first failure carries the stack
            ' trace, inside an XML comment, and later failures carry just the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1000]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1000] " + ex.Message)
            End If

        Finally

            strModePaiement = Nothing
            strBuffer = Nothing
            objObject = Nothing
            objXmlFile = Nothing
            strNomFacteur = Nothing
            wfile = Nothing
            utf8 = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' The absolute "//" path collects every otheraccount under every beneficiary in the whole
    ''' document, regardless of the navigator's current position. Each node yields one
    ''' BenefOtherAccount with seven child values, appended to the caller's list, which is not
    ''' cleared first.
    ''' </summary>
    Private Sub m_SetBenefOtherAcct(ByRef p_oList As List(Of BenefOtherAccount), ByRef p_objXPathNav As XPath.XPathNavigator)

        Dim xPathNodeIter As XPath.XPathNodeIterator = Nothing

        xPathNodeIter = p_objXPathNav.Select("//beneficiary_list/beneficiary/beneficiary_otheraccount/otheraccount")

        While xPathNodeIter.MoveNext

            Dim oBalise As BenefOtherAccount = New BenefOtherAccount()

            oBalise.name = xPathNodeIter.Current.SelectSingleNode("name").Value
            oBalise.country = xPathNodeIter.Current.SelectSingleNode("country").Value
            oBalise.BIC = xPathNodeIter.Current.SelectSingleNode("BIC").Value
            oBalise.type = xPathNodeIter.Current.SelectSingleNode("type").Value
            oBalise.IBAN_key = xPathNodeIter.Current.SelectSingleNode("IBAN_key").Value
            oBalise.IBAN_country = xPathNodeIter.Current.SelectSingleNode("IBAN_country").Value
            oBalise.account = xPathNodeIter.Current.SelectSingleNode("account").Value

            p_oList.Add(oBalise)

        End While

        xPathNodeIter = Nothing

    End Sub
End Class

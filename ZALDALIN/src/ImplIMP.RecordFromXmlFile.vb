' Imports one XML payment file as a new payment batch. The file is opened through FastXmlFile, a
' batch is created, and each payment element is handed to m_RecordFromObject, all inside one ADODB
' transaction on the Dsn_Fi connection. A shared semaphore is held while the batch's rows are
' written and updated. When a job id is set, the batch's rows are grouped and each group is passed
' to m_SetExitsPostGen. In cloud-partner mode the groups come from a second database reached
' through a connection string taken from PayFlowMd; otherwise they come from the job's payment
' factory mode. m_EscapeSqlLiteral doubles quotes for every entity or user name placed in SQL
' text, and m_SetBenefOtherAcct collects a payment's other beneficiary accounts from an XPath
' navigator.
#Region "Option"
Option Strict On
Option Explicit On
#End Region

#Region "Imports"
Imports System.Threading
Imports System.IO
Imports System.Text.RegularExpressions
Imports ZALDALIN.SERVEROBRLib
Imports Microsoft.Win32
Imports SevenZip
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Data
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Text
Imports Sage.fcs.Client.Framework
Imports System.Collections.Generic
Imports System.Reflection
#End Region

Partial Public Class ImplIMP
    Inherits BASE

#Region "Fuctions"

    ''' <summary>
    ''' This function parses a xml payment file.
    ''' </summary>
    ''' <param name="p_strVirType">file type to process</param>
    ''' <param name="p_strLevel">batch level</param>
    ''' <param name="p_strXmlFile">xml file to process</param>
    ''' <param name="p_iNbOfRecord">number of treated record</param>
    ''' <param name="p_lngIdBatch">the id of the batch created</param>
    Public Sub ImplRecordFromXmlFile(ByVal p_strVirType As String, _
                                     ByVal p_strLevel As String, _
                                     ByVal p_strXmlFile As String, _
                                     ByRef p_iNbOfRecord As Integer, _
                                     ByRef p_lngIdBatch As Long)

        ' Holds one payment at a time, wrapped as a standalone document. It is emptied after each
        ' record so the next payment does not accumulate behind the previous one.
        Dim l_oStringBuilder As New System.Text.StringBuilder("", 8192)
        Dim l_objRecord As Object = Nothing
        Dim l_lngCount As Integer
        ' The file is walked with SetDoc, then GetNumberofXMLTag and FirstXMLValue, then
        ' NextXMLValue in a loop, and finally CloseDoc. CloseDoc runs either after the loop or in
        ' the outer Catch.
        Dim l_objXmlDom As SERVEROBRLib.FastXmlFile = Nothing
        Dim l_objConnection As New ADODB.Connection
        Dim l_objCommand As New ADODB.Command
        ' Used only for the payment factory queries at the end. It is passed to FreeDbContext on
        ' failure, so it must still be Nothing if no query ran.
        Dim l_objRecordSet As ADODB.Recordset = Nothing
        ' payment mode
        Dim l_strPayMode As String = Nothing
        Dim l_strSearchBy As String = Nothing
        Dim l_strPayParty As String = Nothing
        ' Set only by the AS_TRANSITION update and read again after the transaction to decide
        ' whether APRUN runs. It stays Nothing when that update is skipped.
        Dim l_objRecordsAffected As Object = Nothing
        Dim l_lngTrans As Integer = 0
        Dim l_objXPathNav As Xml.XPath.XPathNavigator = Nothing
        Dim l_objMemoryStream As MemoryStream = Nothing
        Dim l_objUTF8 As New UTF8Encoding
        ' These tables are created once per file and passed by reference to m_RecordFromObject for
        ' every payment. Whatever that routine stores in them while handling one payment is still
        ' there for the later payments of the same file.
        Dim l_objBenef As Hashtable = New Hashtable(20)
        Dim l_objBenefCpte As Hashtable = New Hashtable(20)
        Dim l_objBenefConso As Hashtable = New Hashtable(20)
        Dim l_objAcct As Hashtable = New Hashtable(20)
        Dim l_objDevise As Hashtable = New Hashtable(20)
        Dim l_objCodeOp As Hashtable = New Hashtable(20)
        Dim l_objAdress1 As Hashtable = New Hashtable(20)
        Dim l_objAdress2 As Hashtable = New Hashtable(20)
        Dim l_objAdress3 As Hashtable = New Hashtable(20)
        Dim l_objAdress4 As Hashtable = New Hashtable(20)
        Dim l_objAdress5 As Hashtable = New Hashtable(20)
        Dim l_objBIC As Hashtable = New Hashtable(20)
        Dim l_objIBAN As Hashtable = New Hashtable(20)
        Dim l_objAdditIdent As Hashtable = New Hashtable(20)
        Dim l_objIdentElec As Hashtable = New Hashtable(20)
        Dim l_objSSRCIT As Hashtable = New Hashtable(20)
        Dim l_objSRDIRCT As Hashtable = New Hashtable(20)
        Dim l_objIBANCT As Hashtable = New Hashtable(20)
        Dim l_objBICCT As Hashtable = New Hashtable(20)
        Dim l_objDateESCOMPTEORIG As Hashtable = New Hashtable(20)
        Dim l_objDateESCOMPTE As Hashtable = New Hashtable(20)
        Dim l_objIdentificationPorteur As Hashtable = New Hashtable(20)
        Dim l_objObjetFacture As Hashtable = New Hashtable(20)
        Dim l_objVendorNumber As Hashtable = New Hashtable(20)
        Dim l_objInvoiceNumber As Hashtable = New Hashtable(20)
        Dim l_objBankStatementReference As Hashtable = New Hashtable(20)
        Dim l_objCustomerReference As Hashtable = New Hashtable(20)
        Dim l_objMandateReference As Hashtable = New Hashtable(20)

        ' Any failure below reaches the outer Catch. That Catch rolls back through FreeDbContext,
        ' closes the XML document and raises again with a "[1000]" prefix.
        Try
            l_objXmlDom = New SERVEROBRLib.FastXmlFile()
            l_objXmlDom.SetDoc(p_strXmlFile)

            'charger les valeur
            ' ################# GET NUMBER OF PAYMENT TAG & EXIT IF xml file is void. #################
            l_lngCount = l_objXmlDom.GetNumberofXMLTag("payment")
            ' A count of -1 and a count of 0 both raise, so the record loop only starts when the
            ' file holds at least one payment element.
            If l_lngCount = -1 Then
                'raise an error because the xml file is empty
                RaiseComException(ERROR1)
            ElseIf l_lngCount = 0 Then
                RaiseComException(ERROR2)
            End If
            ' The payment mode is read from the file before the batch row is created, because
            ' m_CreateBatchId stores it with the batch.
            Me.m_GetXmlAttrib(l_objXmlDom, l_strPayMode)
            ' The first payment's content is taken as an object. The loop below stops as soon as
            ' this value's string form is empty.
            l_objRecord = l_objXmlDom.FirstXMLValue("payment")


            'define connection properties to batch processing nessecity (TEMP)
            InitCommand(l_objCommand, True)

            ' Cursor location and isolation level are set before Open. Read-uncommitted is used
            ' only when Dsn_FiType is 1, the same type the cloud-partner check requires.
            l_objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                'For performance purpose with a large number of transaction
                l_objConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If
            l_objConnection.Open(AddExtraParameters(Dsn_Fi))
            InitConnection(l_objConnection)

            ' BeginTrans returns the nesting level. It is kept so FreeDbContext can roll back the
            ' open transaction on failure.
            l_lngTrans = l_objConnection.BeginTrans

            l_objCommand.ActiveConnection = l_objConnection
            ' The command is bound to the transactional connection first, so the batch row is part
            ' of the same transaction. The new id comes back in p_lngIdBatch and filters every
            ' later statement.
            Call Me.m_CreateBatchId(l_objCommand, p_lngIdBatch, p_strXmlFile, l_strPayMode, p_strLevel, p_strVirType)

            'MORE PRECISION
            Dim bHaveLock As Boolean
            ' WaitOne returns False when TIMEOUT expires, and processing then continues without
            ' the lock. bHaveLock ensures Release is called only when the semaphore was really
            ' taken.
            bHaveLock = g_Semaphore.WaitOne(TIMEOUT, False)
            'End MORE PRECISION
            Try


                ' CLOUD PARTNER BEGIN

                Dim l_Partner As String = ""
                Dim l_Client As String = ""
                Dim l_SchemaClient As String = ""
                Dim l_SchemaPartner As String = ""
                Dim l_RestUrl As String = ""

                ' Cloud-partner values are resolved up front, before any record is written, so a
                ' bad configuration fails before rows are inserted.
                If (PayFlowMd.StartsWith("CLOUDPARTNER")) Then

                    ' Cloud-partner mode is refused unless Dsn_FiType is 1.
                    If Not Dsn_FiType = 1 Then
                        If (Debug) Then
                            Console.WriteLine("Cloud Partner only works with Sql Server")
                        End If
                        RaiseComException("Your environment do not support Cloud Partner.")
                    End If

                    ' The configured pattern is matched against the main connection's Initial
                    ' Catalog. Capture group 1 becomes the partner name and capture group 2 the
                    ' client name.
                    Dim l_pattern = New Regex(NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/db/base_scs_sxa").Value)
                    Dim l_result = l_pattern.Match(l_objConnection.Properties("Initial Catalog").Value.ToString())

                    If (l_result.Success) Then
                        l_Partner = l_result.Groups(1).Value
                        l_Client = l_result.Groups(2).Value
                        ' The partner schema name is a configured template in which %CP% is
                        ' replaced by the partner. For example, a template "S_%CP%" with partner
                        ' "P1" gives "S_P1".
                        l_SchemaPartner = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/db/base_sxbe").Value
                        l_SchemaPartner = l_SchemaPartner.Replace("%CP%", l_Partner)
                        ' The client connection string is everything after the first colon of
                        ' PayFlowMd. For "CLOUDPARTNER:abc" it is "abc". With no colon, IndexOf
                        ' gives -1, so Substring(0) returns the whole value.
                        l_SchemaClient = PayFlowMd.Substring(PayFlowMd.IndexOf(":") + 1)

                    Else

                        If (Debug) Then
                            Console.WriteLine("Your schema name Is Not correct [" & l_objConnection.Properties("Current Catalog").Value.ToString() & "].")
                        End If
                        RaiseComException("Your schema name Is Not correct.")
                    End If

                    ' The REST URL uses the same %CP% substitution. It is passed unchanged to
                    ' every m_SetExitsPostGen call in cloud-partner mode.
                    l_RestUrl = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/restsrvc/url").Value
                    l_RestUrl = l_RestUrl.Replace("%CP%", l_Partner)

                End If

                ' CLOUD PARTNER END


                While Not String.IsNullOrEmpty(l_objRecord.ToString)

                    ' Each payment is wrapped in an XML declaration and a payment_list root. This
                    ' turns it into a complete document that XPath queries can address from the
                    ' root.
                    l_oStringBuilder.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    l_oStringBuilder.Append("<payment_list>")
                    l_oStringBuilder.Append(l_objRecord.ToString)
                    l_oStringBuilder.Append("</payment_list>")


                    'RECUP DU RECORD 2P
                    l_objMemoryStream = New MemoryStream(l_objUTF8.GetBytes(l_oStringBuilder.ToString), True)
                    Dim l_objXPathDoc As New Xml.XPath.XPathDocument(l_objMemoryStream)
                    l_objXPathNav = l_objXPathDoc.CreateNavigator()

                    'création et remplissage de la table DTSPAYVIR_TMP avec les assignations
                    'super call to recordfromobject
                    m_RecordFromObject(p_strVirType, _
                                       p_strLevel, _
                                       l_objXPathNav, _
                                       p_lngIdBatch, _
                                       l_objCommand, _
                                       l_objBenef, _
                                       l_objBenefCpte, _
                                       l_objBenefConso, _
                                       l_objAcct, _
                                       l_objDevise, _
                                       l_objCodeOp, _
                                       l_objAdress1, _
                                       l_objAdress2, _
                                       l_objAdress3, _
                                       l_objAdress4, _
                                       l_objAdress5, _
                                       l_objBIC, l_objIBAN, _
                                       l_objAdditIdent, _
                                       l_objIdentElec, _
                                       l_objSSRCIT, _
                                       l_objSRDIRCT, _
                                       l_objIBANCT, _
                                       l_objBICCT, _
                                       l_objDateESCOMPTEORIG, _
                                       l_objDateESCOMPTE, _
                                       l_objIdentificationPorteur, _
                                       l_objObjetFacture, _
                                       l_objVendorNumber, _
                                       l_objInvoiceNumber, _
                                       l_objBankStatementReference, _
                                       l_objCustomerReference, _
                                       l_objMandateReference)


                    ' p_iNbOfRecord is ByRef and never reset here, so it adds one per payment to
                    ' whatever value the caller passed in.
                    p_iNbOfRecord = p_iNbOfRecord + 1

                    'Remove the last record in the String builder
                    l_oStringBuilder.Remove(0, l_oStringBuilder.Length)
                    l_objRecord = Nothing
                    ' The stream is disposed each iteration because a new one is built for every
                    ' payment.
                    l_objMemoryStream.Dispose()
                    l_objMemoryStream = Nothing
                    l_objXPathNav = Nothing


                    'RECUP DU RECORD SUIVANT 
                    l_objRecord = l_objXmlDom.NextXMLValue()
                End While

                ' The document is closed before the batch-level SQL runs, so a later SQL failure
                ' does not leave it open. The outer Catch only closes it again when needed.
                l_objXmlDom.CloseDoc()

                'Check if the last line must be disabled.
                If String.Compare(p_strLevel, "TRN") = 0 Then
                    ' The transition check applies only to TRN-level batches whose type is neither
                    ' "op" nor "vts".
                    If String.Compare(p_strVirType.ToString, "op") <> 0 _
                    AndAlso String.Compare(p_strVirType.ToString, "vts") <> 0 Then

                        'Check if some accounts are defined as AS_TRANSITION (bug 204924)
                        l_objCommand.CommandText = "UPDATE DTSPAYVIR_TMP Set STATUS = 12 " & _
                                                   "WHERE (BANKEMET = (Select VPNAME FROM DTSPAYPARTIES E WHERE E.VPNAME=DTSPAYVIR_TMP.BANKEMET And E.AS_TRANSITION = 1) Or " & _
                                                   "ACCT_FROM = (Select COMPTE FROM DTSPAYCPTE C WHERE C.COMPTE = DTSPAYVIR_TMP.ACCT_FROM And C.AS_TRANSITION_CPTE = 1)) " & _
                                                   "And VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString
                        ' Rows whose issuing bank or debit account is flagged as transition get
                        ' STATUS 12. The number of rows touched lands in l_objRecordsAffected.
                        l_objCommand.Execute(l_objRecordsAffected, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        ' When at least one row was flagged, the whole batch moves to status 6 and
                        ' a matching history row is inserted in the same transaction.
                        If CLng(l_objRecordsAffected) > 0 Then
                            l_objCommand.CommandText = "UPDATE DTSPAYPAYBATCH SET STATUS = 6 WHERE IDBATCH = " & p_lngIdBatch.ToString
                            l_objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            l_objCommand.CommandText = "INSERT INTO DTSPAYSTATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (" _
                                                & p_lngIdBatch.ToString & ",6,{fn now()},'" & m_EscapeSqlLiteral(User_Name) & "',N'" & FullUser_Name.Replace("'", "''") & "')"
                            l_objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        End If

                    End If

                End If

                ' For every type except "op", the original operation date is saved into
                ' OP_DATE_INIT.
                If String.Compare(p_strVirType.ToString, "op") <> 0 Then
                    l_objCommand.CommandText = "UPDATE DTSPAYVIR_TMP SET OP_DATE_INIT = OP_DATE WHERE VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString
                    l_objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                If String.Compare(p_strVirType.ToString, "op") <> 0 Then
                    ' A missing value date defaults to the operation date. A row with OP_DATE set
                    ' and VAL_DATE NULL ends with both equal, while rows that already have
                    ' VAL_DATE keep it.
                    l_objCommand.CommandText = "UPDATE DTSPAYVIR_TMP SET VAL_DATE = OP_DATE WHERE VAL_DATE IS NULL AND VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString
                    l_objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                End If

                ' ###########################################################################
                ' update mode RO doerted
                ' ###########################################################################
                If Not String.IsNullOrWhiteSpace(Id_Job) Then

                    ' CLOUD PARTNER BEGIN
                    If (PayFlowMd.StartsWith("CLOUDPARTNER")) Then

                        ' In cloud-partner mode the job's PAYMODE is forced to APPLICANT. This
                        ' matches the grouping by ordering party (DONORDRE) used below.
                        l_objCommand.CommandText = "UPDATE DTSPAYJOB SET PAYMODE = 'APPLICANT' WHERE IDJOB = ? AND VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "'"
                        l_objCommand.Parameters.Append(l_objCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, Id_Job))
                        l_objRecordSet = l_objCommand.Execute(Missing.Value, Missing.Value)
                        ' The IDJOB parameter is removed right after use because the same command
                        ' object runs the later unparameterised statements.
                        l_objCommand.Parameters.Delete("IDJOB")

                        ' The partner lookup uses a separate connection and transaction on the
                        ' client connection string. It is committed or released on its own,
                        ' independently of the main transaction.
                        Dim l_objConnectionPartner As New ADODB.Connection
                        Dim l_objCommandPartner As New ADODB.Command
                        Dim l_objRecordSetPartner As ADODB.Recordset = Nothing
                        Dim CPData As List(Of CloudPartnerData) = New List(Of CloudPartnerData)
                        Dim l_lngTransPartner As Integer = 0

                        Try

                            l_objConnectionPartner.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                            l_objConnectionPartner.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
                            l_objConnectionPartner.Open(l_SchemaClient)
                            l_lngTransPartner = l_objConnectionPartner.BeginTrans
                            l_objCommandPartner.ActiveConnection = l_objConnectionPartner

                            ' The query returns one row per distinct ordering party, bank, client,
                            ' service and protocol. It joins the batch's temporary rows with the
                            ' partner schema's tables through l_SchemaPartner.
                            l_objCommandPartner.CommandText = "SELECT T2.DONORDRE, T3.VCNAME, T3.VPNAME, T3.VXNAME, T3.PROTOCOLE" & _
                            " FROM " & _
                            " DTSPAYVIR_TMP T2, " & l_SchemaPartner & ".dbo.AUTACK_MD T3 " & _
                            " WHERE " & _
                            " T3.VPNAME = T2.BANKEMET " & _
                            " AND T3.VCNAME = (SELECT VPNAME FROM " & l_SchemaPartner & ".dbo.SIGN_ENT WHERE ENSEIGNE = T2.DONORDRE) " & _
                            " AND T2.IDBATCH = " & p_lngIdBatch.ToString & _
                            " GROUP BY T2.DONORDRE, T3.VCNAME, T3.VPNAME, T3.VXNAME, T3.PROTOCOLE "


                            l_objRecordSetPartner = l_objCommandPartner.Execute(Missing.Value, Missing.Value)

                            While Not l_objRecordSetPartner.EOF

                                Dim dtcp As New CloudPartnerData
                                dtcp.bank = l_objRecordSetPartner.Fields("VPNAME").Value.ToString.Trim
                                dtcp.client = l_objRecordSetPartner.Fields("VCNAME").Value.ToString.Trim
                                dtcp.donordre = l_objRecordSetPartner.Fields("DONORDRE").Value.ToString.Trim
                                ' The numeric protocol code is turned into a name. For example,
                                ' 128 gives "Ftp", and a code not listed, such as 3, is kept as
                                ' the text "3".
                                Dim l_lngProtocol As Long = CLng(l_objRecordSetPartner.Fields("PROTOCOLE").Value)

                                Select Case l_lngProtocol

                                    Case 2
                                        dtcp.protocol = "PeSITD"
                                    Case 4
                                        dtcp.protocol = "PeSITE"
                                    Case 32
                                        dtcp.protocol = "Etebac3"
                                    Case 128
                                        dtcp.protocol = "Ftp"
                                    Case 256
                                        dtcp.protocol = "Email"
                                    Case 131072
                                        dtcp.protocol = "Http"
                                    Case 262144
                                        dtcp.protocol = "X400"
                                    Case 524288
                                        dtcp.protocol = "Mom"
                                    Case 1048576
                                        dtcp.protocol = "External"
                                    Case 4194304
                                        dtcp.protocol = "CopyFile"
                                    Case 16777216
                                        dtcp.protocol = "OFtp"
                                    Case 33554432
                                        dtcp.protocol = "Soap"
                                    Case 67108864
                                        dtcp.protocol = "Swift"
                                    Case 134217728
                                        dtcp.protocol = "As2"
                                    Case 268435456
                                        dtcp.protocol = "Ebics"
                                    Case 536870912
                                        dtcp.protocol = "Sftp"
                                    Case 1073741824
                                        dtcp.protocol = "Padef"
                                    Case Else
                                        dtcp.protocol = l_objRecordSetPartner.Fields("PROTOCOLE").Value.ToString
                                End Select

                                dtcp.service = l_objRecordSetPartner.Fields("VXNAME").Value.ToString.Trim

                                ' The service name, with the client name removed, must match a
                                ' configured srvc entry. Rows that do not match are skipped and
                                ' only logged in debug mode, so they never reach CPData.
                                If (NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/srvcs/srvc[@n = '" & dtcp.service.Replace(l_Client, "") & "']") Is Nothing) Then
                                    If (Debug) Then
                                        Console.WriteLine($"CloudPartner Service Error For Partner [{l_Partner}] And Client [{l_Client}] : [{dtcp.service}]")
                                    End If

                                Else
                                    ' The configured format for that service becomes the payment
                                    ' profile. It is used both to find IDCAT and, trimmed, as a
                                    ' m_SetExitsPostGen argument.
                                    dtcp.profilpay = NavXmlModeConfigFile.SelectSingleNode("//rules/rule[@type = 'cloudpartner']/srvcs/srvc[@n = '" & dtcp.service.Replace(l_Client, "") & "']/format").Value
                                    CPData.Add(dtcp)
                                End If

                                l_objRecordSetPartner.MoveNext()

                            End While

                            l_objRecordSetPartner.Close()
                            l_objRecordSetPartner = Nothing

                            ' The commit runs only when BeginTrans reported a positive nesting
                            ' level.
                            If (l_lngTransPartner > 0) Then l_objConnectionPartner.CommitTrans

                            l_objConnectionPartner.Close()

                        Catch ex As Exception

                            ' Partner objects are released and rolled back here before raising.
                            ' The raised error then reaches the inner Catch of the main
                            ' transaction.
                            FreeDbContext(l_objRecordSetPartner, l_objCommandPartner, l_objConnectionPartner, l_lngTransPartner)
                            RaiseComException("CloudPartner Connection Error :" & ex.Message)

                        End Try

                        ' If no row survived the service check, the import fails, since no
                        ' post-generation call could be made.
                        If (CPData.Count = 0) Then
                            If (Debug) Then
                                Console.WriteLine($"CloudPartner Paramaters Error For Partner [{l_Partner}] And Client [{l_Client}] :")
                            End If
                            RaiseComException($"CloudPartner Paramaters Error For Partner [{l_Partner}] And Client [{l_Client}] :")

                        End If

                        For Each cpdt As CloudPartnerData In CPData

                            ' All rows of this ordering party and bank in the batch get the
                            ' category whose LIBELLE equals the profile for this entity.
                            l_objCommand.CommandText = "UPDATE DTSPAYVIR_TMP " &
                                                          "SET " &
                                                          "IDCAT = (SELECT IDCAT from DTSPAYCAT_TRANS_PAY WHERE LIBELLE = '" & m_EscapeSqlLiteral(cpdt.profilpay) & "' AND VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "') " &
                                                          "WHERE " &
                                                          "DONORDRE = '" & cpdt.donordre.Replace("'", "''") & "' " &
                                                          "AND BANKEMET = '" & m_EscapeSqlLiteral(cpdt.bank) & "' " &
                                                          "AND IDBATCH = " & p_lngIdBatch.ToString
                            l_objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            ' The profile name passed on is the text between the first character
                            ' and the first "]". For "[ABC]x", IndexOf gives 4 and Substring(1, 3)
                            ' yields "ABC". A profile with no "]" makes the length negative, and
                            ' Substring throws.
                            m_SetExitsPostGen(cpdt.bank, cpdt.donordre, cpdt.profilpay.Substring(1, cpdt.profilpay.IndexOf("]") - 1), cpdt.service, cpdt.protocol, cpdt.client, l_RestUrl)

                        Next

                        ' CLOUD PARTNER END

                    Else
                        'code to post PO
                        l_objCommand.CommandText = "SELECT PAYMODE FROM DTSPAYJOB WHERE IDJOB = ? AND VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "'"
                        l_objCommand.Parameters.Append(l_objCommand.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, Id_Job))
                        ' The job must exist and carry one of the four known modes. Otherwise the
                        ' import raises and the transaction is rolled back.
                        l_objRecordSet = l_objCommand.Execute(Missing.Value, Missing.Value)
                        l_objCommand.Parameters.Delete("IDJOB")
                        If Not l_objRecordSet.EOF Then
                            l_strSearchBy = l_objRecordSet.Fields("PAYMODE").Value.ToString
                            If String.Compare(l_strSearchBy, "PAYOR") <> 0 _
                            AndAlso String.Compare(l_strSearchBy, "PAYEE") <> 0 _
                            AndAlso String.Compare(l_strSearchBy, "APPLICANT") <> 0 _
                            AndAlso String.Compare(l_strSearchBy, "CENTRAL") <> 0 Then
                                RaiseComException("UNKNOWN PAYMENT FACTORY MODE [" & l_strSearchBy & "]")
                            End If
                        Else
                            RaiseComException("UNKNOWN PAYMENT FACTORY MODE")
                        End If

                        l_objRecordSet.Close()
                        l_objRecordSet = Nothing

                        ' The mode selects the column the rows are grouped by: PAYEUR, PAYE,
                        ' DONORDRE, or none for CENTRAL. Each group is paired with the form name
                        ' of its category's profile.
                        If String.Compare(l_strSearchBy, "PAYOR") = 0 Then
                            l_objCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYEUR,DTSPAYPROFIL_PAY.PROFORMNAME " & _
                                                       "FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY " & _
                                                       "WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString & " " & _
                                                       "GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYEUR,DTSPAYPROFIL_PAY.PROFORMNAME"
                        ElseIf String.Compare(l_strSearchBy, "PAYEE") = 0 Then
                            l_objCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYE,DTSPAYPROFIL_PAY.PROFORMNAME " & _
                                                       "FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY " & _
                                                       "WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString & " " & _
                                                       "GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.PAYE,DTSPAYPROFIL_PAY.PROFORMNAME"
                        ElseIf String.Compare(l_strSearchBy, "APPLICANT") = 0 Then
                            l_objCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.DONORDRE,DTSPAYPROFIL_PAY.PROFORMNAME " & _
                                                       "FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY " & _
                                                       "WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString & " " & _
                                                       "GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYVIR_TMP.DONORDRE,DTSPAYPROFIL_PAY.PROFORMNAME"
                        ElseIf String.Compare(l_strSearchBy, "CENTRAL") = 0 Then
                            l_objCommand.CommandText = "SELECT DTSPAYVIR_TMP.BANKEMET,DTSPAYPROFIL_PAY.PROFORMNAME " & _
                                                       "FROM DTSPAYVIR_TMP,DTSPAYPROFIL_PAY " & _
                                                       "WHERE DTSPAYVIR_TMP.IDCAT = DTSPAYPROFIL_PAY.CATEGORIE AND DTSPAYVIR_TMP.VPNAME = '" & m_EscapeSqlLiteral(Entity_Name) & "' AND IDBATCH = " & p_lngIdBatch.ToString & " " & _
                                                       "GROUP BY DTSPAYVIR_TMP.BANKEMET,DTSPAYPROFIL_PAY.PROFORMNAME"
                        End If
                        l_objRecordSet = l_objCommand.Execute(Missing.Value, Missing.Value)
                        ' One m_SetExitsPostGen call is made per group. In CENTRAL mode the party
                        ' is "*", so the call varies only by bank and form name.
                        While Not l_objRecordSet.EOF
                            If String.Compare(l_strSearchBy, "PAYOR") = 0 Then
                                l_strPayParty = l_objRecordSet.Fields("PAYEUR").Value.ToString
                            ElseIf String.Compare(l_strSearchBy, "PAYEE") = 0 Then
                                l_strPayParty = l_objRecordSet.Fields("PAYE").Value.ToString
                            ElseIf String.Compare(l_strSearchBy, "APPLICANT") = 0 Then
                                l_strPayParty = l_objRecordSet.Fields("DONORDRE").Value.ToString
                            ElseIf String.Compare(l_strSearchBy, "CENTRAL") = 0 Then
                                l_strPayParty = "*"
                            End If
                            ' Code Adapter
                            m_SetExitsPostGen(l_objRecordSet.Fields("BANKEMET").Value.ToString, l_strPayParty, l_objRecordSet.Fields("PROFORMNAME").Value.ToString)
                            l_objRecordSet.MoveNext()
                        End While
                        l_objRecordSet.Close()
                        l_objRecordSet = Nothing
                    End If
                    'Commit the creation of the records.

                End If
                ' The commit comes after all post-processing, so the batch rows, statuses and
                ' categories are all kept or all lost together. The semaphore is released only
                ' after the commit.
                l_objConnection.CommitTrans
                l_objCommand = Nothing
                l_objConnection.Close()
                l_objConnection = Nothing

                'More precision
                If bHaveLock = True Then
                    g_Semaphore.Release()
                End If
            Catch ex As Exception
                ' On failure the lock is released before raising again. The outer Catch then rolls
                ' back the main transaction.
                If bHaveLock = True Then
                    g_Semaphore.Release()
                End If
                RaiseComException(ex.Message)
            End Try


            ' When no payment was recorded, the caller receives batch id 0.
            If p_iNbOfRecord = 0 Then
                p_lngIdBatch = 0
            End If

            Try
                ' Batch-to-AP association runs only when the transition update flagged rows. Any
                ' error it raises is ignored, so it can never undo the import that was already
                ' committed.
                If Not l_objRecordsAffected Is Nothing AndAlso CLng(l_objRecordsAffected) > 0 Then
                    Dim oAp As New APRUN()
                    oAp.DsnFi = Dsn_Fi
                    oAp.AssoBatchWithAp(0)
                End If

            Catch ex As Exception

            End Try


        Catch ex As Exception

            'More precision

            FreeDbContext(l_objRecordSet, l_objCommand, l_objConnection, l_lngTrans)


            If Not l_objXmlDom Is Nothing Then
                l_objXmlDom.CloseDoc()
            End If
            'More precision
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1000] " & ex.Message)
            End If

        Finally

            ' The Finally only drops references. Connections and recordsets are closed on the
            ' success path or by FreeDbContext.
            l_strSearchBy = Nothing
            l_objRecord = Nothing
            l_oStringBuilder = Nothing
            l_objXmlDom = Nothing
            l_strPayParty = Nothing
            l_objUTF8 = Nothing
            l_objXPathNav = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This routine reads the other accounts of the beneficiaries.
    ''' </summary>
    Private Sub m_SetBenefOtherAcct(ByRef p_oList As List(Of BenefOtherAccount), ByRef p_objXPathNav As Xml.XPath.XPathNavigator)

        'declare local variables
        Dim l_objXPathIterator As System.Xml.XPath.XPathNodeIterator = Nothing

        ' The path starts with //, so it searches the whole document behind the navigator, not
        ' just the current node. Each otheraccount needs all seven child elements, because
        ' SelectSingleNode returns Nothing for a missing one and reading .Value then throws.
        l_objXPathIterator = p_objXPathNav.Select("//beneficiary_list/beneficiary/beneficiary_otheraccount/otheraccount")

        While l_objXPathIterator.MoveNext
            Dim l_item As New BenefOtherAccount
            l_item.name = l_objXPathIterator.Current.SelectSingleNode("name").Value
            l_item.country = l_objXPathIterator.Current.SelectSingleNode("country").Value
            l_item.BIC = l_objXPathIterator.Current.SelectSingleNode("BIC").Value
            l_item.type = l_objXPathIterator.Current.SelectSingleNode("type").Value
            l_item.IBAN_key = l_objXPathIterator.Current.SelectSingleNode("IBAN_key").Value
            l_item.IBAN_country = l_objXPathIterator.Current.SelectSingleNode("IBAN_country").Value
            l_item.account = l_objXPathIterator.Current.SelectSingleNode("account").Value
            ' Items are appended to the caller's list in document order, and existing entries are
            ' kept.
            p_oList.Add(l_item)
        End While

        l_objXPathIterator = Nothing
    End Sub

    ''' <summary>
    ''' This function doubles the quotes of a value written into a SQL literal.
    ''' </summary>
    Private Shared Function m_EscapeSqlLiteral(ByVal p_strValue As String) As String
        ' Nothing becomes an empty string, so a concatenated literal turns into '' instead of
        ' failing.
        If p_strValue Is Nothing Then
            Return String.Empty
        End If
        ' Each single quote is doubled, so "l'eau" becomes "l''eau" and stays one SQL string
        ' literal.
        Return p_strValue.Replace("'", "''")
    End Function

#End Region
End Class

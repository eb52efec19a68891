Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports ADODB

''' <summary>
''' Base of BASE (and so of every Impl class): the helpers the Impl classes share, and the COM
''' members of _TOOLS. Every setting a COM member needs is passed as an argument; the helpers
''' called from the Impl classes read the connection settings of the BASE they belong to.
''' The helpers the payment parts share (IsCountryCode, TxtToBase64, GetPagination, goAsyncMode,
''' GetLstNotif) come from DTSCOMMONPAY.TOOLS, its base.
''' </summary>
<Guid("6C0B7E5A-3F1D-4C2B-9A57-0D4E8B1F2A63")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ZALDALIN.TOOLS")> _
<ComVisible(True)> _
Partial Public Class TOOLS
    Inherits DTSCOMMONPAY.TOOLS
    Implements _TOOLS

#Region "Variables membres"
    ' Delai d'execution des requetes en millisecondes (BASE le calcule depuis Db_To).
    Public TIMEOUT As Integer = 600000

    ' Valeurs exposees par BASE (Entity_Type, Dsn_FiType, CP_Type):
    Protected m_iVpNameType As Short = -1
    Protected m_iDsnFiType As Short = 2
    Protected m_iCPType As Short = 0
#End Region

#Region "Constructeur"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Methodes COM (_TOOLS)"

    Public Function TextToBase64(ByVal p_strTxt As String) As String Implements _TOOLS.TextToBase64
        Return TxtToBase64(p_strTxt)
    End Function

    Public Function Base64ToText(ByVal p_strTxt As String) As String Implements _TOOLS.Base64ToText
        Return Base64ToTxt(p_strTxt)
    End Function

    Public Function GetWhereClauseForOp(ByVal p_strVirType As String, ByVal p_strTab As String, ByVal p_iCpType As Short, ByVal p_strCPEntityName As String, ByVal p_strEntityName As String) As String Implements _TOOLS.GetWhereClauseForOp
        Return GetCatTransPayClauseForOp(p_strVirType, p_strTab, p_iCpType, p_strCPEntityName, p_strEntityName)
    End Function

    ''' <summary>
    ''' Type and name of the central entity (CP) of p_strEntityName, read from the partners table
    ''' DTSPAYPARTIES (as APRUN reads IS_CP there): IS_CP gives the type (1 = the entity is the CP
    ''' itself), NAME_CP the name. An entity without a row leaves type 0 and an empty name.
    ''' </summary>
    Public Sub GetCpTypeAndCpName(ByRef p_iCpType As Short, ByRef p_strCpName As String, ByVal p_strDsn As String, ByVal p_strEntityName As String) Implements _TOOLS.GetCpTypeAndCpName
        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing

        p_iCpType = 0
        p_strCpName = ""

        Try
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(p_strDsn)
            l_oCmd.ActiveConnection = l_oConn
            l_oCmd.CommandText = "SELECT IS_CP, NAME_CP FROM DTSPAYPARTIES WHERE VPNAME = ?"
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strEntityName, "")))
            l_oRs = l_oCmd.Execute()
            If Not l_oRs.EOF Then
                If Not IsDBNull(l_oRs.Fields("IS_CP").Value) Then p_iCpType = CShort(l_oRs.Fields("IS_CP").Value)
                If Not IsDBNull(l_oRs.Fields("NAME_CP").Value) Then p_strCpName = l_oRs.Fields("NAME_CP").Value.ToString().Trim()
            End If
            l_oRs.Close()
            l_oRs = Nothing
            l_oConn.Close()
        Finally
            If l_oConn.State = ObjectStateEnum.adStateOpen Then l_oConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts base64 data with the private key of the certificate of subject CN p_strCn (store My
    ''' of the machine, then of the user).
    ''' </summary>
    Public Function RSADecrypt(ByVal p_strDataToDecrypt As String, ByVal p_strCn As String) As String Implements _TOOLS.RSADecrypt
        Dim l_oCert As X509Certificate2 = m_FindCertificateByCn(p_strCn)
        If l_oCert Is Nothing OrElse Not l_oCert.HasPrivateKey Then
            Throw New ApplicationException("Certificate [" & p_strCn & "] with private key not found.")
        End If
        Dim l_oRsa As RSA = l_oCert.GetRSAPrivateKey()
        Dim l_arrData As Byte() = l_oRsa.Decrypt(Convert.FromBase64String(p_strDataToDecrypt), RSAEncryptionPadding.Pkcs1)
        Return Encoding.UTF8.GetString(l_arrData)
    End Function

    ''' <summary>
    ''' Public key of the certificate of subject CN p_strCn, as the RSA key XML (modulus, exponent).
    ''' </summary>
    Public Function PublicKeyInfos(ByVal p_strCn As String) As String Implements _TOOLS.PublicKeyInfos
        Dim l_oCert As X509Certificate2 = m_FindCertificateByCn(p_strCn)
        If l_oCert Is Nothing Then
            Throw New ApplicationException("Certificate [" & p_strCn & "] not found.")
        End If
        Return l_oCert.GetRSAPublicKey().ToXmlString(False)
    End Function

    Public Function DeductBic(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String) As String Implements _TOOLS.DeductBic
        Return DeduireBic(p_strDsn, p_strCountryCode, p_strCpteIban, Nothing)
    End Function

    Public Function ValidIbanIdBank(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String) As Boolean Implements _TOOLS.ValidIbanIdBank
        Return ValIbanIdBank(p_strDsn, p_strCountryCode, p_strCpteIban, Nothing)
    End Function

    Public Function ValidCombiBicIban(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String, ByVal p_strBicCode As String) As Boolean Implements _TOOLS.ValidCombiBicIban
        Return ValCombiBicIban(p_strDsn, p_strCountryCode, p_strCpteIban, p_strBicCode, Nothing)
    End Function

    Public Function IsDomesticPay(ByVal p_strDbAcctCountry As String, ByVal p_strCrAcctCountry As String, ByVal p_strAcctRules As String) As Boolean Implements _TOOLS.IsDomesticPay
        Return IsDomesticPayment(p_strDbAcctCountry, p_strCrAcctCountry, p_strAcctRules)
    End Function

    ''' <summary>
    ''' IBAN check digits of an account. The country comes from p_strCountry, or from the BIC
    ''' (p_strBIC, then p_strBIC1) when it is empty.
    ''' </summary>
    Public Function IBANKey(ByVal p_strAccount As String, ByVal p_strCountry As String, ByVal p_strBIC As String, ByVal p_strBIC1 As String) As String Implements _TOOLS.IBANKey
        Return GetIBANKeyAccount(p_strAccount, p_strCountry, If(String.IsNullOrEmpty(p_strBIC), p_strBIC1, p_strBIC))
    End Function

    Public Function GetTemporaryFileName(ByVal p_strDirectory As String, ByVal p_strPrefix As String, ByVal p_strExt As String) As String Implements _TOOLS.GetTemporaryFileName
        Return Get_TempFileName(p_strDirectory, p_strPrefix, p_strExt)
    End Function

    ''' <summary>
    ''' Name of the final file that goes with an intermediary file: the last three characters
    ''' ("int") become "fin", as the generation names it. The DSN is not needed for that.
    ''' </summary>
    Public Function GetFinalFileNameFromIntermediaryFileName(ByVal p_strIntermediaryFileName As String, ByVal p_strDSNFI As String) As String Implements _TOOLS.GetFinalFileNameFromIntermediaryFileName
        Return p_strIntermediaryFileName.Substring(0, p_strIntermediaryFileName.Length - 3) & "fin"
    End Function

    ''' <summary>
    ''' Name of the link file of an intermediary file: the last three characters become "lin".
    ''' </summary>
    Public Function GetLinkFileNameFromIntermediaryFileName(ByVal p_strIntermediaryFileName As String) As String Implements _TOOLS.GetLinkFileNameFromIntermediaryFileName
        Return p_strIntermediaryFileName.Substring(0, p_strIntermediaryFileName.Length - 3) & "lin"
    End Function

    ''' <summary>
    ''' Date as the reports show it: the short date pattern of locale p_iLocale, followed by the
    ''' long time when p_blnTime is True.
    ''' </summary>
    Public Function GetDateForReport(ByVal p_dtDate As Date, ByVal p_iLocale As Integer, Optional ByVal p_blnTime As Boolean = False) As String Implements _TOOLS.GetDateForReport
        Dim l_oCulture As Globalization.CultureInfo
        Try
            l_oCulture = Globalization.CultureInfo.GetCultureInfo(p_iLocale)
        Catch ex As Exception
            l_oCulture = Globalization.CultureInfo.InvariantCulture
        End Try
        If p_blnTime Then
            Return p_dtDate.ToString(l_oCulture.DateTimeFormat.ShortDatePattern & " " & l_oCulture.DateTimeFormat.LongTimePattern, l_oCulture)
        End If
        Return p_dtDate.ToString(l_oCulture.DateTimeFormat.ShortDatePattern, l_oCulture)
    End Function

    ''' <summary>
    ''' GetIdToString and GetStringToId make a pair: an identifier string is carried as the
    ''' hexadecimal form of its UTF-8 bytes, so it can be used in an XML id or an URL as is.
    ''' </summary>
    Public Function GetIdToString(ByVal p_strId As String) As String Implements _TOOLS.GetIdToString
        Dim l_arrBytes As New List(Of Byte)
        If String.IsNullOrEmpty(p_strId) Then Return ""
        For l_iI As Integer = 0 To p_strId.Length - 2 Step 2
            l_arrBytes.Add(Convert.ToByte(p_strId.Substring(l_iI, 2), 16))
        Next
        Return Encoding.UTF8.GetString(l_arrBytes.ToArray())
    End Function

    Public Function GetStringToId(ByVal p_strW As String) As String Implements _TOOLS.GetStringToId
        Return GetStrToId(p_strW)
    End Function

    Public Function IsBicCodeMandatory(ByVal p_iValBicCtrl As Integer, ByVal p_strInter As String) As Boolean Implements _TOOLS.IsBicCodeMandatory
        Return IsBicMandatory(p_iValBicCtrl, p_strInter)
    End Function

    ''' <summary>
    ''' There is no mail server in this suite: the notification and the name of its attachment go to
    ''' the event log of the application (source DTSPAY).
    ''' </summary>
    Public Sub SendNotification(ByVal p_strNotifFile As String, ByVal p_strAttchFile As String) Implements _TOOLS.SendNotification
        Dim l_strText As String = ""
        If Not String.IsNullOrEmpty(p_strNotifFile) AndAlso File.Exists(p_strNotifFile) Then
            l_strText = File.ReadAllText(p_strNotifFile)
        End If
        WriteEventLog("DTSPAY", "Notification [" & p_strNotifFile & "] attachment [" & p_strAttchFile & "] : " & l_strText, EventLogEntryType.Information)
    End Sub

    Public Sub OptionViewLst(ByVal p_strSvc As String, ByVal p_strLst As String, ByVal p_strVpName As String, ByVal p_strDSNFI As String, ByRef p_blnDirtyRead As Boolean, ByRef p_blnOnlySearch As Boolean) Implements _TOOLS.OptionViewLst
        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Try
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(p_strDSNFI)
            l_oCmd.ActiveConnection = l_oConn
            OptionViewList(p_strSvc, p_strLst, p_strVpName, l_oCmd, p_blnDirtyRead, p_blnOnlySearch)
        Finally
            If l_oConn.State = ObjectStateEnum.adStateOpen Then l_oConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Asks the session service at p_strUrl whether the session is valid: a POST carrying the
    ''' SageAuth / SageUser / SageWkGrp headers; the answer body is returned as it comes.
    ''' </summary>
    Public Function VerifySession(ByVal p_strUrl As String, ByVal p_strSageAuth As String, ByVal p_strSageUsr As String, ByVal p_strSageWkGrp As String) As String Implements _TOOLS.VerifySession
        Dim l_oReq As HttpWebRequest = CType(WebRequest.Create(p_strUrl), HttpWebRequest)
        l_oReq.Method = "POST"
        l_oReq.ContentType = "application/json"
        l_oReq.Timeout = TIMEOUT
        l_oReq.Headers.Add("SageAuth", p_strSageAuth)
        l_oReq.Headers.Add("SageUser", Uri.EscapeDataString(If(p_strSageUsr, "")))
        l_oReq.Headers.Add("SageWkGrp", p_strSageWkGrp)
        l_oReq.ContentLength = 0
        Using l_oResp As HttpWebResponse = CType(l_oReq.GetResponse(), HttpWebResponse)
            Using l_oReader As New StreamReader(l_oResp.GetResponseStream(), Encoding.UTF8)
                Return l_oReader.ReadToEnd()
            End Using
        End Using
    End Function
#End Region

#Region "Methodes privees"
    Private Shared Function m_FindCertificateByCn(ByVal p_strCn As String) As X509Certificate2
        For Each l_eLocation As StoreLocation In New StoreLocation() {StoreLocation.LocalMachine, StoreLocation.CurrentUser}
            Dim l_oStore As New X509Store(StoreName.My, l_eLocation)
            Try
                l_oStore.Open(OpenFlags.ReadOnly)
                For Each l_oCert As X509Certificate2 In l_oStore.Certificates
                    If String.Compare(l_oCert.GetNameInfo(X509NameType.SimpleName, False), p_strCn, StringComparison.OrdinalIgnoreCase) = 0 Then
                        Return l_oCert
                    End If
                Next
            Catch ex As Exception
            Finally
                l_oStore.Close()
            End Try
        Next
        Return Nothing
    End Function
#End Region

End Class

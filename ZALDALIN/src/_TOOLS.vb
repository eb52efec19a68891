' Declares a late-bound COM contract of helpers with no properties, so every input, including data
' source names, arrives as a parameter on each call. The members cover Base64 text conversion,
' where-clause building, decryption and public key lookup by a name string, IBAN and BIC checks,
' file naming, report dates, ID and string conversion, notification and session verification.
Imports System.Runtime.InteropServices

<Guid("5BF4DB0C-D707-4533-B7B2-2FA04827AD31")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _TOOLS

#Region "Method"
    <DispId(1)> Function TextToBase64(ByVal p_strTxt As String) As String
    <DispId(2)> Function Base64ToText(ByVal p_strTxt As String) As String
    <DispId(3)> Function GetWhereClauseForOp(ByVal p_strVirType As String, ByVal p_strTab As String, ByVal p_iCpType As Short, ByVal p_strCPEntityName As String, ByVal p_strEntityName As String) As String
    ''' <summary>
    ''' Returns its two results through the ByRef parameters, so callers must pass variables rather
    ''' than literals to receive them.
    ''' </summary>
    <DispId(4)> Sub GetCpTypeAndCpName(ByRef p_iCpType As Short, ByRef p_strCpName As String, ByVal p_strDsn As String, ByVal p_strEntityName As String)
    <DispId(5)> Function RSADecrypt(ByVal p_strDataToDecrypt As String, ByVal p_strCn As String) As String
    <DispId(6)> Function PublicKeyInfos(ByVal p_strCn As String) As String
    ''' <summary>
    ''' The bank checks all take a DSN, a country code and an IBAN string. ValidCombiBicIban adds a
    ''' BIC, and DeductBic returns a string where the validators return Booleans.
    ''' </summary>
    <DispId(7)> Function DeductBic(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String) As String
    <DispId(8)> Function ValidIbanIdBank(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String) As Boolean
    <DispId(9)> Function ValidCombiBicIban(ByVal p_strDsn As String, ByVal p_strCountryCode As String, ByVal p_strCpteIban As String, ByVal p_strBicCode As String) As Boolean
    <DispId(10)> Function IsDomesticPay(ByVal p_strDbAcctCountry As String, ByVal p_strCrAcctCountry As String, ByVal p_strAcctRules As String) As Boolean
    <DispId(11)> Function IBANKey(ByVal p_strAccount As String, ByVal p_strCountry As String, ByVal p_strBIC As String, ByVal p_strBIC1 As String) As String
    <DispId(12)> Function GetTemporaryFileName(ByVal p_strDirectory As String, ByVal p_strPrefix As String, ByVal p_strExt As String) As String
    <DispId(13)> Function GetFinalFileNameFromIntermediaryFileName(ByVal p_strIntermediaryFileName As String, ByVal p_strDSNFI As String) As String
    <DispId(14)> Function GetLinkFileNameFromIntermediaryFileName(ByVal p_strIntermediaryFileName As String) As String
    ''' <summary>
    ''' p_blnTime is optional and defaults to False, so callers that omit it get the
    ''' implementation's False behaviour.
    ''' </summary>
    <DispId(15)> Function GetDateForReport(ByVal p_dtDate As Date, ByVal p_iLocale As Integer, Optional ByVal p_blnTime As Boolean = False) As String
    <DispId(16)> Function GetIdToString(ByVal p_strId As String) As String
    <DispId(17)> Function GetStringToId(ByVal p_strW As String) As String
    <DispId(18)> Function IsBicCodeMandatory(ByVal p_iValBicCtrl As Integer, ByVal p_strInter As String) As Boolean
    <DispId(19)> Sub SendNotification(ByVal p_strNotifFile As String, ByVal p_strAttchFile As String)
    ''' <summary>
    ''' A Sub that answers through its two ByRef Boolean flags; the values the caller passes in may
    ''' be overwritten.
    ''' </summary>
    <DispId(20)> Sub OptionViewLst(ByVal p_strSvc As String, ByVal p_strLst As String, ByVal p_strVpName As String, ByVal p_strDSNFI As String, ByRef p_blnDirtyRead As Boolean, ByRef p_blnOnlySearch As Boolean)
    <DispId(21)> Function VerifySession(ByVal p_strUrl As String, ByVal p_strSageAuth As String, ByVal p_strSageUsr As String, ByVal p_strSageWkGrp As String) As String
#End Region

End Interface

Imports System.Runtime.InteropServices

''' <summary>
''' COM wrapper for bank API calls. Each method hands its arguments unchanged to the matching
''' inherited Impl method and returns its result; the header object in GetOtpInfo is the only value
''' cast.
''' </summary>
<Guid("FF9B51CA-1E22-40FC-9DFB-A2E00BEFA3BD"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.BANKAPI")> Public Class BANKAPI
    Inherits ImplBANKAPI
    Implements _BANKAPI

    Public Function GetListBank() As String Implements _BANKAPI.GetListBank
        Return ImplGetListBank()
    End Function

    Public Function SendPayInitRequest(p_strBank As String, p_strCode As String, p_strTrnData As String, p_strRedirectUrlAddOn As String) As String Implements _BANKAPI.SendPayInitRequest
        Return ImplSendPayInitRequest(p_strBank, p_strCode, p_strTrnData, p_strRedirectUrlAddOn)
    End Function

    Public Sub GetOtpInfo(p_strBank As String, p_strData As String, ByRef p_strUrl As String, ByRef p_oHeaders As Object, p_strRedirectUrlAddOn As String) Implements _BANKAPI.GetOtpInfo
        ' p_strUrl is passed as the caller's variable, so a URL that ImplGetOtpInfo writes through
        ' a ByRef parameter returns to the caller. p_oHeaders becomes a REQUESTDATA temporary, so
        ' the caller sees only changes made to that object's contents. A non-REQUESTDATA argument
        ' raises InvalidCastException.
        ImplGetOtpInfo(p_strBank, p_strData, p_strUrl, CType(p_oHeaders, REQUESTDATA), p_strRedirectUrlAddOn)
    End Sub

    Public Function SendPayValidRequest(p_strBank As String, p_strAuth As String, p_strTrnData As String) As String Implements _BANKAPI.SendPayValidRequest
        Return ImplSendPayValidRequest(p_strBank, p_strAuth, p_strTrnData)
    End Function

    Public Function InitBankApiToken(p_strBank As String) As String Implements _BANKAPI.InitBankApiToken
        Return ImplInitBankApiToken(p_strBank)
    End Function

    ''' <summary>
    ''' Write-only: stored in the inherited Entity_Name field, just as each property below stores
    ''' into its own field.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements _BANKAPI.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property

    Public WriteOnly Property UserName As String Implements _BANKAPI.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    Public WriteOnly Property DsnFi As String Implements _BANKAPI.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _BANKAPI.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property
    Public WriteOnly Property DebugMode As Boolean Implements _BANKAPI.DebugMode
        Set(value As Boolean)
            Debug = value
        End Set
    End Property
End Class

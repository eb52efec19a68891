' Declares a dispatch-only COM interface. Late-bound clients find each member by its fixed DispId,
' pass strings in, and get a string or ByRef values back. Each of the five calls takes a string
' named for a bank as its first argument. The five write-only properties let the caller push
' settings in, but the interface gives no way to read them back and does not require them to be
' set before any call.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports DTSCOMMONPAY

''' <summary>
''' The Guid identifies this interface to COM. Changing it, or any DispId below, breaks clients
''' already bound to the old values. Functions use DispIds 1 to 5 and properties use 100 to 104, so
''' the two ranges cannot collide.
''' </summary>
<Guid("FCC1E369-FD65-43B1-BFD2-396FC39524E9")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _BANKAPI

#Region "+++ Interface Functions"
    <DispId(1)> _
    Function GetListBank() As String
    <DispId(2)> _
    Function SendPayInitRequest(ByVal p_strBank As String _
                              , ByVal p_strCode As String _
                              , ByVal p_strTrnData As String _
                              , ByVal p_strRedirectUrlAddOn As String _
                              ) As String
    ''' <summary>
    ''' GetOtpInfo is a Sub, so it can hand data back only through the ByRef p_strUrl and
    ''' p_oHeaders. Every other argument is ByVal and only goes in.
    ''' </summary>
    <DispId(3)> _
    Sub GetOtpInfo(ByVal p_strBank As String _
                              , ByVal p_strData As String _
                              , ByRef p_strUrl As String _
                              , ByRef p_oHeaders As Object _
                              , ByVal p_strRedirectUrlAddOn As String)
    <DispId(4)> _
    Function SendPayValidRequest(ByVal p_strBank As String _
                                 , ByVal p_strAuth As String _
                                 , ByVal p_strTrnData As String _
                                ) As String

    <DispId(5)> _
    Function InitBankApiToken(ByVal p_strBank As String) As String
#End Region
#Region "+++ Interface Properties"
    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property UserName() As String
    <DispId(102)> _
    WriteOnly Property DsnFi() As String
    <DispId(103)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(104)> _
    WriteOnly Property DebugMode() As Boolean
#End Region
End Interface

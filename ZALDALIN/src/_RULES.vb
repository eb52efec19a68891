' Declares a late-bound COM contract for lookups and checks keyed by type, function name or
' reference string, with six write-only settings for connection and identity context.
Imports System.Runtime.InteropServices

<Guid("F37336AF-6F7D-4058-BD03-82B4DB505C46")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RULES

#Region "Method"
    <DispId(1)> Function ExistSeries(ByVal p_strVirType As String) As Boolean
    <DispId(2)> Function GetVirTypeByFunc(ByVal p_strFunc As String) As String
    <DispId(3)> Function ExistRecur(ByVal p_strVirType As String) As Boolean
    ''' <summary>
    ''' Only CheckTrnRef receives an ADODB.Connection from the caller, by reference, so the caller
    ''' chooses the connection and the project must reference ADODB.
    ''' </summary>
    <DispId(4)> Function CheckTrnRef(ByVal p_strTrnRef As String, ByRef p_oConn As ADODB.Connection) As String
#End Region

#Region "Property"
    <DispId(104)> WriteOnly Property EntityName() As String
    <DispId(105)> WriteOnly Property UserName() As String
    <DispId(106)> WriteOnly Property DsnFi() As String
    <DispId(107)> WriteOnly Property DsnFiType() As Short
    <DispId(108)> WriteOnly Property DbTO() As Integer
    <DispId(109)> WriteOnly Property DbSessionInstructions() As String

#End Region
End Interface

' Declares a late-bound COM contract for listing, creating and deleting base URLs, with
' connection, entity and timeout context supplied through write-only properties.
Imports System.Runtime.InteropServices

<Guid("62F2DFE0-136D-4DA9-AF45-CA516672A9E0")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PARAM

#Region "Method"
    ''' <summary>
    ''' Paging values arrive as strings. Creation is a Sub, while deletion reports success as a
    ''' Boolean.
    ''' </summary>
    <DispId(1)> Function LstBaseUrl(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(2)> Sub CreaBaseUrl(ByRef p_oValues As Object)
    <DispId(3)> Function DelBaseUrl(ByRef p_oValues As Object) As Boolean
#End Region

#Region "Property"
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property DsnFi() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DbTO() As Integer
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> WriteOnly Property EntityType() As Short
    <DispId(106)> WriteOnly Property DsnFiType() As Short
    <DispId(107)> WriteOnly Property FullEntityName() As String

#End Region
End Interface

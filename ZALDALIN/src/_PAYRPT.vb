' Declares a late-bound COM contract with one chart-data query that returns a string, plus nine
' write-only settings for entity, user, connection, timeout and service context.
Imports System.Runtime.InteropServices

<Guid("2F2DB69C-DD24-42FC-BEB7-7781DA0D21F9")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PAYRPT

#Region "Method"
    ''' <summary>
    ''' Both arguments and the result are plain strings, so any parsing of type or reference values
    ''' happens in the implementing class.
    ''' </summary>
    <DispId(1)> Function GetChartData(ByVal p_strType As String, ByVal p_strDevRef As String) As String
#End Region

#Region "Property"
    <DispId(101)> WriteOnly Property EntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property DsnFiType() As Short
    <DispId(105)> WriteOnly Property DbTO() As Integer
    <DispId(106)> WriteOnly Property CPType() As Short
    <DispId(107)> WriteOnly Property FullUserName() As String
    <DispId(108)> WriteOnly Property DbSessionInstructions() As String
    <DispId(109)> WriteOnly Property ServiceName() As String

#End Region
End Interface

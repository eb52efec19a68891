' Declares a late-bound COM contract with seven write-only settings and two run methods. Each run
' method returns a Boolean and also passes a string result back to the caller.
Imports System.Runtime.InteropServices

<Guid("E6DFDA25-0E90-4ED8-8038-A6B7534133A2")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RPSchema

#Region "Property"
    <DispId(1)> WriteOnly Property EntityName() As String
    <DispId(2)> WriteOnly Property UserName() As String
    <DispId(3)> WriteOnly Property DsnFi() As String
    <DispId(4)> WriteOnly Property DsnFiType() As Short
    <DispId(5)> WriteOnly Property DbTO() As Integer
    <DispId(6)> WriteOnly Property FullUserName() As String
    <DispId(7)> WriteOnly Property DbSessionInstructions() As String
#End Region

#Region "Method"
    ''' <summary>
    ''' All three parameters are ByRef, so both the IDs and the returned string travel back through
    ''' the caller's variables. Typing the IDs as Object leaves their types open.
    ''' </summary>
    <DispId(100)> Function RunSimulations(ByRef p_arrIDSCH As Object, ByRef p_IDBATCH As Object, ByRef p_sXMLReturn As String) As Boolean
    <DispId(101)> Function RunSchema(ByRef p_IDSCH As Object, ByRef p_IDBATCH As Object, ByRef p_sXMLReturn As String) As Boolean
#End Region

End Interface

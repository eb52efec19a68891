' Declares a dictionary-like COM contract: Add stores an Object key and value, Keys returns the
' keys, and ContainsKey tests for one key.
Imports System.Runtime.InteropServices

<Guid("A7204371-C43E-49CB-8F4F-B4BAA63EBB60")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _REQUESTDATA

#Region "Method"
    <DispId(1)> Sub Add(ByVal p_Key As Object, ByVal p_Value As Object)
    <DispId(3)> ReadOnly Property Keys() As Object
    <DispId(4)> Function ContainsKey(ByVal p_Key As Object) As Boolean
#End Region

End Interface

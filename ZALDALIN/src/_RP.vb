' Declares a late-bound COM contract with two parameterless accessors that return untyped Objects.
Imports System.Runtime.InteropServices

<Guid("D0D7B56D-0794-42BF-9C6D-FF3F22536F10")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RP

#Region "Method"
    <DispId(1)> Function RPObjectif() As Object
    <DispId(2)> Function RPSchema() As Object
#End Region

End Interface

' Declares a small dispatch-only COM interface with one argument-less Integer-returning call and
' two write-only settings.
Imports System.Runtime.InteropServices

<Guid("71056547-D8E9-4046-B055-0D38342F6B13")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _CTRLPROC

#Region "+++ Interface Functions"
    <DispId(1)> _
    Function CountInactive() As Integer
#End Region

#Region "+++ Interface Properties"

    <DispId(106)> _
    WriteOnly Property DsnFi() As String
    <DispId(107)> _
    WriteOnly Property DsnFiType() As Int16

#End Region

End Interface

' Declares a COM interface exposed only through IDispatch, with four parameterless functions
' returning Object that late-bound clients call by name or dispatch id.
#Region " Imports "
Imports System.Runtime.InteropServices
#End Region 'Imports

#Region " _AP Interface "
<Guid("437B2455-364E-4861-AE75-9E7B9359C85A")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _AP

    <DispId(1)> Function APSERIES() As Object
    <DispId(2)> Function APPURGE() As Object
    <DispId(3)> Function APTASK() As Object
    <DispId(4)> Function APRUN() As Object
End Interface
#End Region '_AP Interface

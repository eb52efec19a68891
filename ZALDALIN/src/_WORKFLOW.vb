' Declares a late-bound COM contract with one counting function returning Integer and two
' write-only data source settings.
Imports System.Runtime.InteropServices

<Guid("038B8399-2DCC-4935-9ADD-6072095E1379")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _WORKFLOW

#Region "Method"
    <DispId(1)> Function CountInactive() As Integer
#End Region

#Region "Property"
    <DispId(106)> WriteOnly Property DsnFi() As String
    <DispId(107)> WriteOnly Property DsnFiType() As Short

#End Region
End Interface

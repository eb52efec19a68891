' Declares a late-bound COM contract with six write-only settings for connection and identity
' context. Its seven run methods each report success as a Boolean and cover a whole task, pools or
' quotas.
Imports System.Runtime.InteropServices

<Guid("AFDAA8A8-F292-41AF-8F56-AF2FD3FAB992")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RPObjectif

#Region "Property"
    <DispId(1)> WriteOnly Property EntityName() As String
    <DispId(2)> WriteOnly Property UserName() As String
    <DispId(3)> WriteOnly Property DsnFi() As String
    <DispId(4)> WriteOnly Property DsnFiType() As Short
    <DispId(5)> WriteOnly Property DbTO() As Integer
    <DispId(6)> WriteOnly Property DbSessionInstructions() As String
#End Region

#Region "Method"
    <DispId(201)> Function RunObjectifTask() As Boolean
    ''' <summary>
    ''' The First and single variants take a value object by reference, while RunAllPools and
    ''' RunAllQuotas take no arguments.
    ''' </summary>
    <DispId(202)> Function RunFirstPool(ByRef p_arrValues As Object) As Boolean
    <DispId(203)> Function RunPool(ByRef p_arrValues As Object) As Boolean
    <DispId(204)> Function RunAllPools() As Boolean
    <DispId(205)> Function RunFirstQuota(ByRef p_arrValues As Object) As Boolean
    <DispId(206)> Function RunQuota(ByRef p_arrValues As Object) As Boolean
    <DispId(207)> Function RunAllQuotas() As Boolean
#End Region

End Interface

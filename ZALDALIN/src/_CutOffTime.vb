' Declares a dispatch-only COM interface with seven write-only settings at DispIds 1 to 7 and
' eight Boolean functions at 100 to 107. This reverses the layout used in the other interfaces
' here. Since each function returns only a Boolean, any computed value can reach the caller only
' through the ByRef Object arguments.
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports System.Data.OleDb

<Guid("84F87D7F-35AC-4F87-91C9-18BAC872A0C6")> <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _CutOffTime

    <DispId(1)> WriteOnly Property EntityName() As String
    <DispId(2)> WriteOnly Property UserName() As String
    <DispId(3)> WriteOnly Property FullUserName() As String
    <DispId(4)> WriteOnly Property DsnFi() As String

    <DispId(5)> WriteOnly Property DsnFiType() As Int16
    <DispId(6)> WriteOnly Property DbTO() As Integer
    <DispId(7)> WriteOnly Property DbSessionInstructions() As String
    ''' <summary>
    ''' Every argument is ByRef, so the callee may write back into any of them.
    ''' </summary>
    <DispId(100)> Function CalculDateExecutionBatch(ByRef p_IDBATCH As Object) As Boolean
    <DispId(101)> Function CalculDateExecutionVir(ByRef p_IDVIR As Object) As Boolean
    ''' <summary>
    ''' CalculCutOffTimeFull takes CalculCutOffTime's arguments plus p_BANK_CAL after p_BANK and
    ''' p_DEVISE_CAL after p_DEVISE. Positional arguments from p_DEVISE onward therefore shift
    ''' between the two.
    ''' </summary>
    <DispId(102)> Function CalculCutOffTimeFull(ByRef p_VIR_TYPE As Object, ByRef p_IDCAT As Object, ByRef p_OP_DATE As Object, ByRef p_BANK As Object, ByRef p_BANK_CAL As Object, ByRef p_DEVISE As Object, ByRef p_DEVISE_CAL As Object) As Boolean
    <DispId(103)> Function CalculCutOffTime(ByRef p_VIR_TYPE As Object, ByRef p_IDCAT As Object, ByRef p_OP_DATE As Object, ByRef p_BANK As Object, ByRef p_DEVISE As Object) As Boolean
    ''' <summary>
    ''' These two take p_SQLWHERE in place of an id, typed as Object like every other argument here.
    ''' Any COM value can be passed, and nothing is type-checked at this boundary.
    ''' </summary>
    <DispId(104)> Function CalculDateExecutionVirByWhere(ByRef p_SQLWHERE As Object) As Boolean
    <DispId(105)> Function CalculDateExecutionVirTmpByWhere(ByRef p_SQLWHERE As Object) As Boolean
    <DispId(106)> Function CalculDateValeur(ByRef p_VAL_DATE As Object, ByRef p_IDCAT As Object, ByRef p_BANK As Object) As Boolean
    <DispId(107)> Function CalculDateValeurVir(ByRef p_IDVIR As Object) As Boolean
End Interface

' Declares a dispatch-only COM interface of three calls and twelve write-only settings.
' CreateRemise and AvailableRmForGen take the same first three arguments: a type string, a Long
' batch id and a report file name. They differ in what comes back: a Boolean plus a ByRef Integer
' counter, or a ByRef option object.
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports DTSTOOLSCLIENT
Imports System
Imports DTSCOMMONENTSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports ZALDALIN.DTSCOMMONPAY


<Guid("2BEE2169-4F26-49B4-9189-4C95863ADB12")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _CONSTITUTE

#Region "+++ Interface Functions"

    ''' <summary>
    ''' p_iCompteurRemise is ByRef, so the callee can set the caller's counter in addition to
    ''' returning its Boolean result.
    ''' </summary>
    <DispId(1)> _
    Function CreateRemise(ByVal p_strTypeVir As String _
     , ByVal p_lngIdbatch As Long _
     , ByVal p_strRptFileName As String _
     , ByRef p_iCompteurRemise As Integer) As Boolean


    <DispId(2)> _
    Sub AvailableRmForGen(ByVal p_strTypeVir As String _
        , ByVal p_lngIdbatch As Long _
        , ByVal p_strRptFileName As String _
        , ByRef p_objOption As Object)

    ''' <summary>
    ''' GeneratePayFile returns nothing and has no ByRef argument. A caller learns its outcome only
    ''' from a raised error or from effects outside this interface.
    ''' </summary>
    <DispId(3)> _
    Sub GeneratePayFile(ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String)


#End Region
#Region "+++ Interface Properties"

    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property UserName() As String
    <DispId(102)> _
    WriteOnly Property DsnFi() As String
    <DispId(103)> _
    WriteOnly Property FullUserName() As String
    <DispId(104)> _
    WriteOnly Property ServiceName() As String
    <DispId(105)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(106)> _
    WriteOnly Property DbTO() As Integer
    <DispId(107)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(108)> _
    WriteOnly Property Dsn() As String
    <DispId(109)> _
    WriteOnly Property GenRpt() As Boolean
    <DispId(110)> _
    WriteOnly Property DebugMode() As Boolean
    <DispId(111)> _
    WriteOnly Property Workgroup() As String

#End Region
End Interface

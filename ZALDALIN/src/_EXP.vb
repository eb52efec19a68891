' Declares a dispatch-only COM interface of six calls and fourteen write-only settings.
' GenIntermediateFile, GenXuPrevFile and GenMdteExternFile each take a file name and can hand data
' back through the ByRef p_oValues. The two model calls pair up: CreateModel returns an Integer
' and UpdateModel takes a string id. Both accept an optional default-model string that is empty
' when omitted.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports ZALDALIN.DTSSYNCDATA
Imports ZALDALIN.DTSCOMMONPAY
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

<Guid("4EAAE4CA-9F1A-4645-A61C-7DDC3C2B5901")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _EXP

#Region "+++ Interface Functions"
    <DispId(1)> _
    Sub GenIntermediateFile(ByVal p_strXmlFile As String, ByRef p_oValues As Object)
    ''' <summary>
    ''' p_strListSelected travels as a single String, so whatever set of selections it carries is
    ''' passed as text.
    ''' </summary>
    <DispId(2)> _
    Function CreateModel(ByVal p_strModelName As String, ByVal p_strDataType As String, ByVal p_strTransType As String _
    , ByVal p_strListSelected As String, Optional ByVal p_strDefaultModel As String = "") As Integer
    <DispId(3)> _
    Sub UpdateModel(ByVal p_strId As String, ByVal p_strListSelected As String, Optional ByVal p_strDefaultModel As String = "")
    <DispId(4)> _
    Sub GenXuPrevFile(ByVal p_strXuFile As String, ByRef p_oValues As Object)
    <DispId(5)> _
    Sub GenMdteExternFile(ByVal p_strExternFile As String, ByRef p_oValues As Object)

    ''' <summary>
    ''' The three file names are ByVal and the Boolean is the only output, so the call reports
    ''' success or failure but returns no data.
    ''' </summary>
    <DispId(6)> _
    Function XslTransformProcess(ByVal p_xsltFileName As String, ByVal p_xmlFileName As String, ByVal p_OutFileName As String) As Boolean
#End Region

#Region "+++ Interface Properties"

    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property UserName() As String
    <DispId(102)> _
    WriteOnly Property FunctionName() As String
    <DispId(103)> _
    WriteOnly Property DsnFi() As String
    <DispId(104)> _
    WriteOnly Property ExpModExpField() As String
    <DispId(105)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(106)> _
    WriteOnly Property FullUserName() As String
    <DispId(107)> _
    WriteOnly Property DbTO() As Integer
    ''' <summary>
    ''' CPType, DsnFiType and EntityType are Int16, so only values from -32768 to 32767 can be
    ''' assigned. A larger number from a client fails to convert.
    ''' </summary>
    <DispId(108)> _
    WriteOnly Property CPType() As Int16
    <DispId(109)> _
    WriteOnly Property CPName() As String
    <DispId(110)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(111)> _
    WriteOnly Property ServiceName() As String
    <DispId(112)> _
    WriteOnly Property Dsn() As String
    <DispId(113)> _
    WriteOnly Property EntityType() As Int16
#End Region
End Interface

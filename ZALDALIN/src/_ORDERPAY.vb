' Declares a late-bound COM contract that covers several kinds of work: paged listings, creating
' and deleting rules, managing category access, creating, displaying and modifying records
' alongside file data, and batch operations identified by a batch ID and a report file name.
' Clients supply connection and identity context through write-only properties, while two indexed
' read-only properties take an entity name and return a string. Because the interface is
' IDispatch-only, callers bind by name at run time, and each DispId fixes the number that name
' resolves to.
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsIDispatch exposes members only through IDispatch, so the Guid and every DispId must
''' stay stable for clients that cached them, and new members need unused numbers.
''' </summary>
<Guid("5649EB1C-11E0-42EA-B3A8-BACB1E835CBF")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _ORDERPAY

#Region "Method"
    <DispId(1)> Function LstApplicant(ByVal p_strCurPage As String, ByVal p_strPageSize As String) As String
    <DispId(2)> Function LstCat() As String
    ''' <summary>
    ''' The optional strings default to empty, so script callers may omit the trailing
    ''' reference-count arguments. LstCatAccess repeats the same paging tail.
    ''' </summary>
    <DispId(3)> Function LstDefCatRule(ByVal p_strCatName As String, ByVal p_strDefType As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    ''' <summary>
    ''' As a Sub, CreaDefRule reports back only through its ByRef value object or by raising an
    ''' exception.
    ''' </summary>
    <DispId(4)> Sub CreaDefRule(ByRef p_objValues As Object, ByVal p_strDefType As String)
    <DispId(5)> Function MdfValDefRule(ByRef p_objValues As Object, ByVal p_lngIdDef As Long) As Boolean
    <DispId(6)> Sub DelDefRule(ByRef p_objValues As Object)
    <DispId(7)> Function LstCatAccess(ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(8)> Sub SetCatAccess(ByVal p_strEntity As String, ByRef p_objValues As Object)
    <DispId(9)> Function GetSelectPage(ByRef p_objValues As Object) As String
    ''' <summary>
    ''' The three record members each take a file-data string alongside the values and return their
    ''' outcome as a string rather than a Boolean.
    ''' </summary>
    <DispId(10)> Function CreateOrderPay(ByRef p_objValues As Object, ByVal p_strFileData As String) As String
    <DispId(11)> Function DisplayOrderPay(ByVal p_strIdVir As String, ByVal p_strFileData As String) As String
    <DispId(12)> Function MdfOrderPay(ByRef p_objValues As Object, ByVal p_strFileData As String) As String
    ''' <summary>
    ''' These batch subs take a 64-bit Long batch ID and a report file name; TranslatOpToVir adds a
    ''' Short type selector.
    ''' </summary>
    <DispId(13)> Sub AvailableOpForCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String)
    <DispId(14)> Sub GetOpFromFiToCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String)
    <DispId(15)> Sub TranslatOpToVir(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String, ByVal p_iType As Short)
    <DispId(16)> Sub AvailOpManuCp(ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String)
#End Region

#Region "Property"
    <DispId(101)> WriteOnly Property EntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property DsnFiType() As Short
    <DispId(105)> WriteOnly Property FullUserName() As String
    <DispId(106)> WriteOnly Property ServiceName() As String
    ''' <summary>
    ''' Default makes this indexed property the type's default member in VB, so obj(entity) reads
    ''' it. It and CPFullEntityName are the only readable properties, and each requires an entity
    ''' argument.
    ''' </summary>
    <DispId(107)> Default ReadOnly Property CPEntityName(ByVal p_strEntity As String) As String
    <DispId(108)> WriteOnly Property FunctionName() As String
    <DispId(109)> WriteOnly Property CPType() As Short
    <DispId(110)> ReadOnly Property CPFullEntityName(ByVal p_strEntity As String) As String
    <DispId(111)> WriteOnly Property FullEntityName() As String
    <DispId(112)> WriteOnly Property CPName() As String
    <DispId(113)> WriteOnly Property DbTO() As Integer
    <DispId(114)> WriteOnly Property DbSessionInstructions() As String
    <DispId(115)> WriteOnly Property GenRpt() As Boolean

#End Region
End Interface

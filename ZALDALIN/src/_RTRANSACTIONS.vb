' Declares a late-bound COM contract for three parallel rule tables, each with list, view, create
' and delete-unit members. These are followed by paged listings, record-level actions, and two
' parameterless runs that return strings. Nine write-only settings carry connection, identity and
' service context.
Imports System.Runtime.InteropServices

<Guid("C062886A-8C19-4F62-A2E4-8D5D34B81CE2")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RTRANSACTIONS

#Region "Method"
    <DispId(1)> Function ListTypeInc(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(2)> Function ViewTypeInc(ByVal p_strCmd As String, ByRef p_oValues As Object) As String
    <DispId(3)> Sub CreaTypeInc(ByRef p_oValues As Object)
    ''' <summary>
    ''' The delete and modify members take REQUESTDATA rather than Object. The contract itself
    ''' therefore requires that class and the implementation needs no cast, unlike the Object-typed
    ''' create and view members.
    ''' </summary>
    <DispId(4)> Sub DelTypeIncUnit(ByRef p_oValues As REQUESTDATA)
    <DispId(5)> Function ModTypeInc(ByRef p_oValues As REQUESTDATA) As Boolean
    <DispId(6)> Function ListRegRetrait(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(7)> Function ViewRegRetrait(ByVal p_strCmd As String, ByRef p_oValues As Object) As String
    <DispId(8)> Sub CreaRegRetrait(ByRef p_oValues As Object)
    <DispId(9)> Sub DelRegRetraitUnit(ByRef p_oValues As REQUESTDATA)
    <DispId(10)> Function ListRegleRep(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(11)> Function ViewRegleRep(ByVal p_strCmd As String, ByRef p_oValues As Object) As String
    <DispId(12)> Sub CreaRegleRep(ByRef p_oValues As Object)
    <DispId(13)> Sub DelRegleRepUnit(ByRef p_oValues As REQUESTDATA)
    ''' <summary>
    ''' LstIncTrs, LstIncFile and LstIncRm share a paging tail whose optional reference arguments
    ''' default to empty strings; LstIncFile splits its filter into two where strings.
    ''' </summary>
    <DispId(14)> Function LstIncTrs(ByVal p_strType As String, ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(15)> Sub SignalInc(ByRef p_oValues As Object)
    ''' <summary>
    ''' RunTypageInc and RunRetraiteAuto take no input, so everything they act on comes from the
    ''' write-only settings or from the implementing class.
    ''' </summary>
    <DispId(16)> Function RunTypageInc() As String
    <DispId(17)> Sub RetraitInc(ByRef p_oValues As Object)
    <DispId(18)> Sub AnnulInc(ByRef p_oValues As Object)
    <DispId(19)> Function RunRetraiteAuto() As String
    <DispId(20)> Function LstIncFile(ByVal p_strType As String, ByVal p_strWhereRight As String, ByVal p_strWhereFile As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(21)> Function LstIncRm(ByVal p_strType As String, ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
#End Region

#Region "Property"
    <DispId(101)> WriteOnly Property EntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property DsnFiType() As Short
    <DispId(105)> WriteOnly Property DbTO() As Integer
    ''' <summary>
    ''' DispId 106 is not assigned among the properties, and the existing numbers must stay fixed
    ''' for clients already bound to them.
    ''' </summary>
    <DispId(107)> WriteOnly Property FullUserName() As String
    <DispId(108)> WriteOnly Property DbSessionInstructions() As String
    <DispId(109)> WriteOnly Property ServiceName() As String
    <DispId(110)> WriteOnly Property Dsn() As String

#End Region
End Interface

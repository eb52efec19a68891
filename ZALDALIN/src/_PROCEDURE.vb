' Declares a late-bound COM contract for searching exceptions and acting on batches and files by
' string ID. Three list functions return strings. The cancel, replay and status-change operations
' are subs that return nothing, so failures can surface only as exceptions.
Imports System.Runtime.InteropServices

<Guid("F2DA2766-588D-4FAF-9174-26B2DEFC21D1")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PROCEDURE

#Region "Method"
    ''' <summary>
    ''' All three list variants take the same pair of a search type and a search text; they differ
    ''' only in the member the client calls.
    ''' </summary>
    <DispId(1)> Function LstProcExcep(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String
    <DispId(2)> Function LstProcExcepBatch(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String
    <DispId(3)> Function LstProcExcepFile(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String
    ''' <summary>
    ''' IDs arrive as strings rather than numbers. ModifyFile also takes the new status as a string,
    ''' so any validation of either belongs to the implementing class.
    ''' </summary>
    <DispId(4)> Sub AnnulBatch(ByVal p_strIdBatch As String)
    <DispId(5)> Sub AnnulFile(ByVal p_strIdFile As String)
    <DispId(6)> Sub ReplayBatch(ByVal p_strIdBatch As String)
    <DispId(7)> Sub ModifyFile(ByVal p_strIdFile As String, ByVal p_strNewStatus As String)
#End Region

#Region "Property"
    <DispId(101)> WriteOnly Property EntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property DsnFiType() As Short
    <DispId(105)> WriteOnly Property FullUserName() As String
    <DispId(106)> WriteOnly Property ServiceName() As String
    <DispId(107)> WriteOnly Property AdministratingPrivilege() As Boolean
    <DispId(108)> WriteOnly Property DbTO() As Integer
    <DispId(109)> WriteOnly Property DbSessionInstructions() As String

#End Region
End Interface

' Declares the COM IDispatch contract for tasks belonging to an item identified by p_strIdAp. It
' covers paged listing, viewing, create, modify and delete on a value array, and reordering by
' position, with write-only connection settings.
#Region " Imports "
Imports System.Runtime.InteropServices

Imports system.threading

#End Region 'Imports

#Region " _APTASK Interface "
<Guid("28074486-5F91-430A-A89C-20178CB9392F")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _APTASK

    <DispID(1)> Function LstTasks(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdAp As String) As String
    ''' <summary>
    ''' Unlike the other view methods, which take an id string, this one receives its identifying
    ''' values through the ByRef array.
    ''' </summary>
    <DispID(2)> Function ViewTask(ByVal p_strCmd As String, ByRef p_arrValues As Object) As String
    <DispID(3)> Function DelTask(ByRef p_arrValues As Object) As Boolean
    <DispID(4)> Function CreateTask(ByRef p_arrValues As Object) As Integer
    ''' <summary>
    ''' The position and direction arrive as strings, and the Boolean result reports the outcome.
    ''' </summary>
    <DispID(5)> Function SortTask(ByVal p_strIdAp As String, ByVal p_strPos As String, ByVal p_strUpOrDown As String) As Boolean
    <DispID(6)> Function ModTask(ByRef p_arrValues As Object) As Boolean

    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DbTO() As Integer
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
End Interface
#End Region  '_APTASK Interface

' Declares the COM IDispatch contract for series records and their run history. It covers paged
' lists of series and of history entries, viewing, create, modify, delete and status changes on a
' value array, and immediate start and stop of tasks within a batch. Late-bound callers rely on
' the GUID and on dispatch ids 1 to 10 for methods and 100 to 107 for write-only settings, so
' renumbering breaks them.
#Region " Imports "
Imports ZALDALIN.substFunc
Imports PSDTSGENAPP2.STSTradFR


Imports System.Runtime.InteropServices

Imports System.Security.Cryptography
Imports system.threading

Imports System.Data.Odbc
Imports System.Web.HttpUtility

#End Region 'Imports

#Region " _APSERIES Interface "
<Guid("75526FAD-D09A-4E0C-B342-7FB289422BB1")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _APSERIES

    ''' <summary>
    ''' Paging values arrive as strings; the three trailing filters default to empty strings when
    ''' omitted.
    ''' </summary>
    <DispId(1)> Function LstSeries(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(2)> Function ViewSerie(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String
    <DispId(3)> Function CreateSerie(ByRef p_arrValues As Object) As Integer
    ''' <summary>
    ''' Unlike the other write methods, modify takes an extra Short flag, p_iAll, alongside the
    ''' value array.
    ''' </summary>
    <DispId(4)> Function ModSerie(ByRef p_arrValues As Object, ByVal p_iAll As Short) As Boolean
    <DispId(5)> Function DelSerie(ByRef p_arrValues As Object) As Boolean
    <DispId(6)> Function ChgStatusSerie(ByRef p_arrValues As Object, ByVal p_iStatus As Integer) As Boolean
    <DispId(7)> Function LstHstSeries(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    <DispId(8)> Function EditHstSeries(ByVal p_strIdSerie As String, ByVal p_strIdBatch As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
    ''' <summary>
    ''' Both immediate actions are Subs, so callers get no success result from them.
    ''' </summary>
    <DispId(9)> Sub StartTaskNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String, ByVal p_strIdTask As String)
    <DispId(10)> Sub StopSerieNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String)

    ''' <summary>
    ''' The settings are write-only, and CPType is a Short while the other settings are strings or
    ''' an integer.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property FullUserName() As String
    <DispId(104)> WriteOnly Property DbTO() As Integer
    <DispId(105)> WriteOnly Property CPType() As Short
    <DispId(106)> WriteOnly Property DbSessionInstructions() As String
    <DispId(107)> WriteOnly Property CPName() As String

End Interface
#End Region '_APSERIES Interface

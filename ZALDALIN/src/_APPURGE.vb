' Declares the COM IDispatch contract for purge-type records: paged listing, viewing by command
' and id, and create, modify, delete and status-change operations on a caller-supplied value
' array. Late-bound clients bind through the interface GUID and the dispatch ids, so both must
' stay fixed for existing callers to keep working.
#Region " Imports "
Imports ZALDALIN.substFunc
Imports PSDTSGENAPP2.STSTradFR

Imports System.Runtime.InteropServices

Imports System.Security.Cryptography
Imports system.threading

Imports System.Data.Odbc
Imports System.Web.HttpUtility

#End Region 'Imports

#Region " _APPURGE Interface "
<Guid("2CD67B48-821F-4A68-AC86-D8748B183B32")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _APPURGE

    ''' <summary>
    ''' The last three optional arguments default to empty strings, so a caller may pass only the
    ''' page number and page size.
    ''' </summary>
    <DispId(1)> Function LstPurge(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
    <DispId(2)> Function ViewPurge(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String
    <DispId(3)> Function CreatePurge(ByRef p_arrValues As Object) As Integer
    <DispId(4)> Function ModPurge(ByRef p_arrValues As Object) As Boolean
    <DispId(5)> Function DelPurge(ByRef p_arrValues As Object) As Boolean
    <DispId(6)> Function ChgStatusPurge(ByRef p_arrValues As Object, ByVal p_iStatus As Integer) As Boolean

    ''' <summary>
    ''' The connection and identity settings are write-only; the interface gives callers no way to
    ''' read them back.
    ''' </summary>
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property UserName() As String
    <DispId(102)> WriteOnly Property DsnFi() As String
    <DispId(103)> WriteOnly Property DbTO() As Integer
    <DispId(104)> WriteOnly Property DbSessionInstructions() As String
End Interface
#End Region '_APPURGE Interface

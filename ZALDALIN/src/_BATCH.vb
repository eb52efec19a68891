' Declares a dispatch-only COM interface with three string-returning list functions and five
' write-only settings. Every argument is a ByVal String, so page numbers and sizes travel as text.
' The returned string is each function's only output.
Imports System.Collections.Generic
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports DTSCOMMONPAY
<Guid("8AA2CEBB-A998-43BE-BFE8-49AC94A83D9D")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _BATCH

#Region "+++ Interface Functions"
    ''' <summary>
    ''' p_strSQL is passed to List as plain text along with a title, a help string and the paging
    ''' pair.
    ''' </summary>
    <DispId(1)> _
    Function List( _
        ByVal p_strTitle As String, _
        ByVal p_strHelp As String, _
        ByVal p_strSQL As String, _
        ByVal p_strCurrentPage As String, _
        ByVal p_strPageSize As String _
        ) As String

    ''' <summary>
    ''' The two Optional parameters default to empty strings, so a late-bound caller may pass only
    ''' the two paging arguments.
    ''' </summary>
    <DispId(2)> _
    Function HstList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String _
                    , Optional ByVal p_strType As String = "" _
                    , Optional ByVal p_strWhere As String = "") As String

    <DispId(3)> _
    Function HstViewList(ByVal p_strIdBatch As String) As String

#End Region
#Region "+++ Interface Properties"

    <DispId(100)> _
    WriteOnly Property DsnFi() As String
    <DispId(101)> _
    WriteOnly Property DbTO() As Integer
    <DispId(102)> _
    WriteOnly Property EntityName() As String
    <DispId(103)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(104)> _
    WriteOnly Property DsnFiType() As Int16

#End Region
End Interface

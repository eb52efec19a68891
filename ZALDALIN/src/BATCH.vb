Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports DTSCOMMONPAY

''' <summary>
''' COM wrapper for batch listings. The three list methods return strings produced by the inherited
''' Impl methods, and the write-only properties set inherited fields.
''' </summary>
<Guid("052DD375-CE32-4151-9042-2D70254CEA6A"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.BATCH")> Public Class BATCH
    Inherits ImplBATCH
    Implements _BATCH

    Public Function List(p_strTitle As String, p_strHelp As String, p_strSQL As String, p_strCurrentPage As String, p_strPageSize As String) As String Implements _BATCH.List
        ' All five strings, including p_strSQL, are passed on exactly as received.
        Return ImplList(p_strTitle, p_strHelp, p_strSQL, p_strCurrentPage, p_strPageSize)
    End Function

    Public Function HstList(p_strCurrentPage As String, p_strPageSize As String, Optional p_strType As String = "", Optional p_strWhere As String = "") As String Implements _BATCH.HstList
        ' When omitted, p_strType and p_strWhere reach ImplHstList as empty strings, so callers
        ' may pass only the paging pair.
        Return ImplHstList(p_strCurrentPage, p_strPageSize, p_strType, p_strWhere)
    End Function

    Public Function HstViewList(p_strIdBatch As String) As String Implements ZALDALIN._BATCH.HstViewList
        Return ImplHstViewList(p_strIdBatch)
    End Function

    ''' <summary>
    ''' Write-only setters: each copies its value into an inherited field with no validation or
    ''' conversion.
    ''' </summary>
    Public WriteOnly Property DsnFi As String Implements _BATCH.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _BATCH.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

    Public WriteOnly Property DbTO As Integer Implements _BATCH.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

    Public WriteOnly Property EntityName As String Implements _BATCH.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions As String Implements _BATCH.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property

End Class

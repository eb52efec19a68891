' Exposes history queries, status lookups and status-file processing to COM clients under a fixed
' GUID and ProgID. Every public function passes its arguments unchanged, in the same order, to the
' inherited Impl method of the same name and returns that result as is. The write-only properties
' store connection, identity and session settings into fields without checking them, and clients
' cannot read them back through this interface.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
''' <summary>
''' With ClassInterfaceType.None, COM callers see only the members of _HISTORY, so any new public
''' member must also be added there. Changing the GUID or ProgID breaks clients registered against
''' the current values.
''' </summary>
<Guid("3216C222-3477-438B-B748-30448CD946EA")> <ClassInterface(ClassInterfaceType.None)> <ProgId("ZALDALIN.HISTORY")> Public Class HISTORY
    Inherits ImplHISTORY
    Implements _HISTORY

    ''' <summary>
    ''' The WHERE fragment and the paging values arrive as raw strings and go to ImplLstHstRm
    ''' untouched, so any parsing of them happens there.
    ''' </summary>
    Public Function LstHstRm(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstRm
        LstHstRm = ImplLstHstRm(p_strType, p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function
    Public Function HstRmStatusList(ByVal p_strType As String, ByVal p_strIdRemise As String) As String Implements _HISTORY.HstRmStatusList
        HstRmStatusList = ImplHstRmStatusList(p_strType, p_strIdRemise)
    End Function
    Public Function LstHstTrs(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstTrs
        LstHstTrs = ImplLstHstTrs(p_strType, p_strSqlWhere, p_strCurrentPage, p_strPageSize)
    End Function
    ''' <summary>
    ''' The batch id comes first and the type second, the reverse of the status-list methods, and
    ''' this order is kept in the forwarded call.
    ''' </summary>
    Public Function ResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strType As String) As String Implements _HISTORY.ResumeHstBatch
        ResumeHstBatch = ImplResumeHstBatch(p_strIdBatch, p_strType)
    End Function
    Public Function ResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strType As String) As String Implements _HISTORY.ResumeHstRm
        ResumeHstRm = ImplResumeHstRm(p_strIdRemise, p_strType)
    End Function
    Public Function HstTrsStatusList(ByVal p_strType As String, ByVal p_strIdTrs As String) As String Implements _HISTORY.HstTrsStatusList
        HstTrsStatusList = ImplHstTrsStatusList(p_strType, p_strIdTrs)
    End Function
    ''' <summary>
    ''' The Boolean comes straight from ImplProcessStatusFile, with no extra handling here.
    ''' </summary>
    Public Function ProcessStatusFile(ByVal p_strFileName As String) As Boolean Implements _HISTORY.ProcessStatusFile
        ProcessStatusFile = ImplProcessStatusFile(p_strFileName)
    End Function
    Public Function ProcessStatusEbics(ByVal p_strFileName As String) As Boolean Implements _HISTORY.ProcessStatusEbics
        ProcessStatusEbics = ImplProcessStatusEbics(p_strFileName)
    End Function
    ''' <summary>
    ''' The Integer result is returned exactly as ImplHstUpdateStatus produces it.
    ''' </summary>
    Public Function HstUpdateStatus(ByVal p_strType As String, ByVal p_strStatus As String, ByVal p_strIdTrs As String) As Integer Implements _HISTORY.HstUpdateStatus
        HstUpdateStatus = ImplHstUpdateStatus(p_strType, p_strStatus, p_strIdTrs)
    End Function
    ''' <summary>
    ''' The rights filter and the file filter stay separate arguments and keep their order, so
    ''' swapping them changes which condition the implementation receives where.
    ''' </summary>
    Public Function LstHstFile(ByVal p_strType As String, ByVal p_strWhereRight As String, ByVal p_strWhereFile As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstFile
        LstHstFile = ImplLstHstFile(p_strType, p_strWhereRight, p_strWhereFile, p_strCurrentPage, p_strPageSize)
    End Function

    ''' <summary>
    ''' Each setter only assigns its field, so a value set later overwrites an earlier one.
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _HISTORY.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property
    Public WriteOnly Property EntityName() As String Implements _HISTORY.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    Public WriteOnly Property UserName() As String Implements _HISTORY.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public WriteOnly Property DsnFi() As String Implements _HISTORY.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    ''' <summary>
    ''' This setting and CPType are Short, so a COM caller must pass values within the 16-bit range.
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _HISTORY.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property
    Public WriteOnly Property DbTO() As Integer Implements _HISTORY.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property
    Public WriteOnly Property CPType() As Short Implements _HISTORY.CPType
        Set(ByVal Value As Short)
            CP_Type = Value
        End Set
    End Property
    Public WriteOnly Property FullUserName() As String Implements _HISTORY.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' The instructions string is stored exactly as given, with no trimming or checks.
    ''' </summary>
    Public WriteOnly Property DbSessionInstructions() As String Implements _HISTORY.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

End Class

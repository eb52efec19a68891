' Gives COM clients access to history queries over remittances, transactions, batches, files and
' payment jobs, and to status-file processing, by forwarding every call unchanged to an inherited
' Impl... method. List methods take filter text plus current-page and page-size strings and return
' the string produced by the base method. The Pay... methods instead take parameter objects,
' return typed lists and report a total record count through a ByRef integer. Write-only
' properties place service, entity, user, connection, timeout and workgroup settings in inherited
' fields.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Sage.Fcs.Client
Imports System.Security.Principal
Imports System.Threading

'************************************************************************************
'*'Classe public exposée aux clients
'************************************************************************************
<ProgId("ZALDALIN.HISTORY"),
    ClassInterface(ClassInterfaceType.None),
    Guid("3216C222-3477-438B-B748-30448CD946EA")>
Public Class HISTORY
    Inherits ImplHISTORY
    Implements _HISTORY

    ' History
    Public Function LstHstRm(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstRm
        ' Page number and page size are passed as strings without parsing, so their format is
        ' handled or rejected only by the base method.
        Return (ImplLstHstRm(p_strType, p_strSqlWhere, p_strCurrentPage, p_strPageSize))
    End Function
    ''' <summary>
    ''' Argument order differs from ResumeHstRm: here the type comes first and the remittance
    ''' identifier second.
    ''' </summary>
    Public Function HstRmStatusList(ByVal p_strType As String, ByVal p_strIdRemise As String) As String Implements _HISTORY.HstRmStatusList
        Return ImplHstRmStatusList(p_strType, p_strIdRemise)
    End Function
    Public Function LstHstTrs(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstTrs
        Return (ImplLstHstTrs(p_strType, p_strSqlWhere, p_strCurrentPage, p_strPageSize))
    End Function
    ''' <summary>
    ''' Identifier first, type second, the reverse of the ...StatusList methods. Because both are
    ''' strings, swapped arguments are not caught by the compiler.
    ''' </summary>
    Public Function ResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strType As String) As String Implements _HISTORY.ResumeHstBatch
        Return (ImplResumeHstBatch(p_strIdBatch, p_strType))
    End Function
    Public Function ResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strType As String) As String Implements _HISTORY.ResumeHstRm
        Return (ImplResumeHstRm(p_strIdRemise, p_strType))
    End Function
    Public Function HstTrsStatusList(ByVal p_strType As String, ByVal p_strIdTrs As String) As String Implements _HISTORY.HstTrsStatusList
        Return ImplHstTrsStatusList(p_strType, p_strIdTrs)
    End Function
    ''' <summary>
    ''' Status files have two entry points, this one and ProcessStatusEbics. Each forwards the file
    ''' name to its own base method and returns that method's Boolean.
    ''' </summary>
    Public Function ProcessStatusFile(ByVal p_strFileName As String) As Boolean Implements _HISTORY.ProcessStatusFile
        Return ImplProcessStatusFile(p_strFileName)
    End Function

    Public Function ProcessStatusEbics(ByVal p_strFileName As String) As Boolean Implements _HISTORY.ProcessStatusEbics
        Return ImplProcessStatusEbics(p_strFileName)
    End Function

    ''' <summary>
    ''' Returns the base method's Integer without interpretation.
    ''' </summary>
    Public Function HstUpdateStatus(ByVal p_strType As String, ByVal p_strStatus As String, ByVal p_strIdTrs As String) As Integer Implements _HISTORY.HstUpdateStatus
        Return ImplHstUpdateStatus(p_strType, p_strStatus, p_strIdTrs)
    End Function
    ''' <summary>
    ''' Takes two separate where fragments, one for rights and one for files, and forwards both
    ''' untouched along with the paging strings.
    ''' </summary>
    Public Function LstHstFile(ByVal p_strType As String, ByVal p_strWhereRight As String, ByVal p_strWhereFile As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _HISTORY.LstHstFile
        Return (ImplLstHstFile(p_strType, p_strWhereRight, p_strWhereFile, p_strCurrentPage, p_strPageSize))
    End Function

    ''' <summary>
    ''' p_itotalRecords is ByRef so the base method can report the total number of records alongside
    ''' the returned list.
    ''' </summary>
    Public Function PayJobList(p_oPayJobListParams As PayJobListParams, ByRef p_itotalRecords As Integer) As List(Of PayJob) Implements _HISTORY.PayJobList
        Return ImplPayJobList(p_oPayJobListParams, p_itotalRecords)
    End Function

    ''' <summary>
    ''' Same paging object and total-count output as PayJobList, with the job identifier passed
    ''' first.
    ''' </summary>
    Public Function PayTrnListByJob(p_strIdJob As String, p_oPayJobListParams As PayJobListParams, ByRef p_itotalRecords As Integer) As List(Of PayTrn) Implements _HISTORY.PayTrnListByJob
        Return ImplPayTrnListByJob(p_strIdJob, p_oPayJobListParams, p_itotalRecords)
    End Function

    ''' <summary>
    ''' Forwards the job and file identifiers together with the service start time. As a Sub it
    ''' returns no result value to the caller.
    ''' </summary>
    Public Sub RelaunchPayJob(p_strPayidjob As String, p_strPayidfic As String, p_dateDatetimeServiceStarted As Date) Implements _HISTORY.RelaunchPayJob
        ImplRelaunchPayJob(p_strPayidjob, p_strPayidfic, p_dateDatetimeServiceStarted)
    End Sub

    Public Function PaySecJobList(p_oPaySecJobListParams As PaySecJobListParams, ByRef p_itotalRecords As Integer) As List(Of PaySecJob) Implements _HISTORY.PaySecJobList
        Return ImplPaySecJobList(p_oPaySecJobListParams, p_itotalRecords)
    End Function

    ' Configuration fichiers
    Public WriteOnly Property ServiceName As String Implements _HISTORY.ServiceName
        Set(ByVal value As String)
            ' Like every setter in this class, this only assigns an inherited field; the class
            ' never reads these values itself.
            Service_Name = value
        End Set
    End Property
    Public WriteOnly Property EntityName As String Implements _HISTORY.EntityName
        Set(ByVal value As String)
            Entity_Name = value
        End Set
    End Property

    ' Security
    Public WriteOnly Property UserName As String Implements _HISTORY.UserName
        Set(ByVal value As String)
            User_Name = value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements _HISTORY.DsnFi
        Set(ByVal value As String)
            Dsn_Fi = value
        End Set
    End Property
    Public WriteOnly Property DsnFiType As Short Implements _HISTORY.DsnFiType
        Set(ByVal value As Short)
            Dsn_FiType = value
        End Set
    End Property
    ' ---  Timeout
    Public WriteOnly Property DbTO As Integer Implements _HISTORY.DbTO
        Set(ByVal value As Integer)
            Db_To = value
        End Set
    End Property
    ''' <summary>
    ''' CPType is a Short stored unchanged; this class makes no check on its value.
    ''' </summary>
    Public WriteOnly Property CPType As Short Implements _HISTORY.CPType
        Set(ByVal value As Short)
            CP_Type = value
        End Set
    End Property
    Public WriteOnly Property FullUserName As String Implements _HISTORY.FullUserName
        Set(ByVal value As String)
            FullUser_Name = value
        End Set
    End Property
    Public WriteOnly Property DbSessionInstructions As String Implements _HISTORY.DbSessionInstructions
        Set(ByVal value As String)
            DbSession_Instructions = value
        End Set
    End Property
    Public WriteOnly Property Workgroup As String Implements _HISTORY.Workgroup
        Set(ByVal value As String)
            Work_Group = value
        End Set
    End Property
End Class

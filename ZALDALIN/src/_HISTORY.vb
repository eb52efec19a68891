' Declares an interface of fourteen calls and ten write-only settings, marked for dispatch-only
' COM access. DispIds 1 to 10 take only string arguments and return a String, Boolean or Integer.
' DispIds 11, 12 and 14 take parameter objects and return List(Of ...). COM interop does not
' marshal generic types, so these three serve .NET callers. RelaunchPayJob returns nothing.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports System.Collections.Generic
Imports ZALDALIN.DTSCOMMONPAY

<Guid("270E3F07-F612-4DD1-8878-A4F3EF467D7C")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _HISTORY

#Region "+++ Interface Functions"

   ''' <summary>
   ''' The where text and type string are plain Strings, and the paging pair is text as in the
   ''' sibling interfaces.
   ''' </summary>
   <DispId(1)> _
   Function LstHstRm(ByVal p_strType As String _
                       , ByVal p_strSqlWhere As String _
                       , ByVal p_strCurrentPage As String _
                       , ByVal p_strPageSize As String) As String

   <DispId(2)> _
   Function HstRmStatusList(ByVal p_strType As String _
                            , ByVal p_strIdRemise As String) As String
   <DispId(3)> _
   Function LstHstTrs(ByVal p_strType As String _
                      , ByVal p_strSqlWhere As String _
                      , ByVal p_strCurrentPage As String _
                      , ByVal p_strPageSize As String) As String

   <DispId(4)> _
   Function ResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strType As String) As String

   <DispId(5)> _
   Function ResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strType As String) As String

   <DispId(6)> _
   Function HstTrsStatusList(ByVal p_strType As String, ByVal p_strIdTrs As String) As String
   ''' <summary>
   ''' ProcessStatusFile and ProcessStatusEbics share a one-argument Boolean signature, so only the
   ''' name or DispId picks which runs.
   ''' </summary>
   <DispId(7)> _
   Function ProcessStatusFile(ByVal p_strFileName As String) As Boolean
   ''' <summary>
   ''' HstUpdateStatus returns an Integer, unlike the string-returning history calls around it.
   ''' </summary>
   <DispId(8)> _
   Function HstUpdateStatus(ByVal p_strType As String, ByVal p_strStatus As String, ByVal p_strIdTrs As String) As Integer
   <DispId(9)> _
   Function ProcessStatusEbics(ByVal p_strFileName As String) As Boolean

   ''' <summary>
   ''' LstHstFile takes two separate where strings, p_strWhereRight and p_strWhereFile, before the
   ''' paging pair.
   ''' </summary>
   <DispId(10)> _
   Function LstHstFile(ByVal p_strType As String _
                   , ByVal p_strWhereRight As String _
                   , ByVal p_strWhereFile As String _
                   , ByVal p_strCurrentPage As String _
                   , ByVal p_strPageSize As String) As String

   ''' <summary>
   ''' The record count comes back through the ByRef p_itotalRecords, separate from the returned
   ''' list.
   ''' </summary>
   <DispId(11)> _
   Function PayJobList(ByVal p_oPayJobListParams As PayJobListParams _
                       , ByRef p_itotalRecords As Integer) As List(Of PayJob)

   <DispId(12)> _
   Function PaySecJobList(ByVal p_oPaySecJobListParams As PaySecJobListParams _
                       , ByRef p_itotalRecords As Integer) As List(Of PaySecJob)

   ''' <summary>
   ''' RelaunchPayJob is the only call here with a Date argument. The rest of its input is two id
   ''' strings.
   ''' </summary>
   <DispId(13)> _
   Sub RelaunchPayJob(ByVal p_strPayidjob As String _
                       , ByVal p_strPayidfic As String _
                       , ByVal p_dateDatetimeServiceStarted As Date)

   ''' <summary>
   ''' PayTrnListByJob reuses PayJobListParams from PayJobList, adding a job id in front. It returns
   ''' a count in the same ByRef way.
   ''' </summary>
   <DispId(14)> _
   Function PayTrnListByJob(ByVal p_strIdJob As String, ByVal p_oPayJobListParams As PayJobListParams _
                             , ByRef p_itotalRecords As Integer) As List(Of PayTrn)
#End Region

#Region "+++ Interface Properties"

   <DispId(101)> _
   WriteOnly Property EntityName() As String
   <DispId(102)> _
   WriteOnly Property UserName() As String
   <DispId(103)> _
   WriteOnly Property DsnFi() As String
   <DispId(104)> _
   WriteOnly Property DsnFiType() As Int16
   <DispId(105)> _
   WriteOnly Property DbTO() As Integer
   <DispId(106)> _
   WriteOnly Property CPType() As Int16
   <DispId(107)> _
   WriteOnly Property FullUserName() As String
   <DispId(108)> _
   WriteOnly Property DbSessionInstructions() As String
   <DispId(109)> _
   WriteOnly Property ServiceName() As String
   <DispId(110)> _
   WriteOnly Property Workgroup() As String
#End Region
End Interface

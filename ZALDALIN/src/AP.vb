' Gives an AP object sub-objects for its work areas, each built lazily. Each accessor creates its
' object on the first call, copies in the connection and session settings that AP holds, caches
' the object in a field and returns that same instance on every later call. AP inherits those
' settings from PAYMENT, and PAYMENT's AP accessor fills them in, so values flow from PAYMENT to
' AP to each child. Only the values present at a child's first request are copied.
Imports System.Runtime.InteropServices
<Guid("08F08A8F-7C07-4AA8-AF76-1F448F71B946"), _
ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.AP")> _
Public Class AP
    Inherits Payment
    Implements _AP

    'MEMBRES: Begin
    '///////////////////Membres
    Protected m_objApPurge As APPURGE = Nothing
    ''' <summary>
    ''' Each cache field stays Nothing until its accessor first runs; later changes to AP's settings
    ''' are not pushed into an object already stored here.
    ''' </summary>
    Protected m_objApTask As APTASK = Nothing
    Protected m_objApSeries As APSERIES = Nothing
    Protected m_objApRun As APRUN = Nothing
    '///////////////////Proprietes

    'Class Interface : Begin
    'Methodes: Begin
    '///////////////////////
    Public Function APPURGE() Implements _AP.APPURGE
        If m_objApPurge Is Nothing Then
            m_objApPurge = New APPURGE
            m_objApPurge.EntityName = EntityName
            m_objApPurge.UserName = UserName
            m_objApPurge.DsnFi = DsnFi
            m_objApPurge.DbTO = DbTO
            m_objApPurge.DbSessionInstructions = DbSessionInstructions
        End If
        APPURGE = m_objApPurge
    End Function
    Public Function APTASK() Implements _AP.APTASK
        If m_objApTask Is Nothing Then
            m_objApTask = New APTask
            m_objApTask.EntityName = EntityName
            m_objApTask.UserName = UserName
            m_objApTask.DsnFi = DsnFi
            m_objApTask.DbTO = DbTO
            m_objApTask.DbSessionInstructions = DbSessionInstructions
        End If
        APTASK = m_objApTask
    End Function

    ''' <summary>
    ''' Unlike the purge and task objects, the series object also receives FullUserName, CPType and
    ''' CPName.
    ''' </summary>
    Public Function APSERIES() Implements _AP.APSERIES
        If m_objApSeries Is Nothing Then
            m_objApSeries = New APSERIES
            m_objApSeries.EntityName = EntityName
            m_objApSeries.UserName = UserName
            m_objApSeries.DsnFi = DsnFi
            m_objApSeries.FullUserName = FullUserName
            m_objApSeries.DbTO = DbTO
            m_objApSeries.CPType = CPType
            m_objApSeries.CPName = CPName
            m_objApSeries.DbSessionInstructions = DbSessionInstructions
        End If
        APSERIES = m_objApSeries
    End Function
    ''' <summary>
    ''' The run object is the only one here that is given DsnFiType and Dsn.
    ''' </summary>
    Public Function APRUN() Implements _AP.APRUN
        If m_objApRun Is Nothing Then
            m_objApRun = New APRUN
            m_objApRun.EntityName = EntityName
            m_objApRun.UserName = UserName
            m_objApRun.DsnFi = DsnFi
            m_objApRun.DsnFiType = DsnFiType
            m_objApRun.DbTO = DbTO
            m_objApRun.Dsn = Dsn
            m_objApRun.DbSessionInstructions = DbSessionInstructions
        End If
        APRUN = m_objApRun
    End Function
    '///////////////////////
    'Methodes: End
    'Class Interface : End

End Class

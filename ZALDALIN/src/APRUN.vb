Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Xml.XPath

''' <summary>
''' COM-creatable wrapper: with ClassInterface None, clients reach only the _APRUN members. Each of
''' those hands its arguments to an Impl method inherited from ImplAPRUN, some after quoting schema
''' or user names first. The write-only properties store context values in fields inherited from the
''' same base.
''' </summary>
<Guid("68F75CF7-6F6C-43FF-BA38-CB941C9008C5"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.APRUN")> Public Class APRUN
    Inherits ImplAPRUN
    Implements _APRUN

    ''' <summary>
    ''' Omitted optional arguments reach ImplSplitXmlFile as "NNNN" and as an empty string.
    ''' </summary>
    Public Function SplitXmlFile(p_strXmlFilePath As String, p_strXmlFile As String, p_strIdJob As String, Optional ByVal p_strOption As String = "NNNN", Optional ByVal p_strVirType As String = "") As String Implements _APRUN.SplitXmlFile
        Return ImplSplitXmlFile(p_strXmlFilePath, p_strXmlFile, p_strIdJob, p_strOption, p_strVirType)
    End Function

    Public Function AssoBatchWithAp(ByRef p_iNbOfBatchAsso As Integer) As Boolean Implements _APRUN.AssoBatchWithAp
        Return ImplAssoBatchWithAp(p_iNbOfBatchAsso)
    End Function

    Public Function RunApSeries(ByVal p_strDomaineUrl As String, ByRef p_strWarning As String) As Boolean Implements _APRUN.RunApSeries
        ' Cleared first, so a reused caller variable carries no old warning unless ImplRunApSeries
        ' writes one.
        p_strWarning = ""
        Return ImplRunApSeries(p_strDomaineUrl, p_strWarning)
    End Function

    Public Function RunApPurges(ByVal p_strLevel As String) As Boolean Implements _APRUN.RunApPurges
        Return ImplRunApPurges(p_strLevel)
    End Function

    Public Sub GenIdBatch(p_strCpEntityName As String, p_strCpVuname As String, ByRef p_strIdBatch As String) Implements _APRUN.GenIdBatch
        ' Reset before generation, so no stale id survives if ImplGenIdBatch leaves it unset.
        p_strIdBatch = ""
        ImplGenIdBatch(p_strCpEntityName, p_strCpVuname, p_strIdBatch)
    End Sub

    Public Sub RunCloseMandat(p_iNumMonth As Integer, p_iDaysBefore As Integer, ByRef p_oNotif As Object) Implements _APRUN.RunCloseMandat
        ' The late-bound object must be a REQUESTDATA or Nothing, otherwise CType throws
        ' InvalidCastException. The cast yields a temporary, so the Impl method can change the
        ' object but cannot replace the caller's reference.
        ImplRunCloseMandat(p_iNumMonth, p_iDaysBefore, CType(p_oNotif, REQUESTDATA))
    End Sub

    Public Sub RunSyncData(p_strProductName As String, p_strSysSchema As String, p_strUniSchema As String, p_strHolding As String, p_strFilePath As String) Implements _APRUN.RunSyncData
        ImplRunSyncData(p_strProductName, FormatSchema(p_strSysSchema), FormatSchema(p_strUniSchema), p_strHolding, p_strFilePath)
    End Sub

    Public Sub RunMigrData(p_strProductName As String, p_strSysSchema As String, p_strSysGrantUser As String, p_strUniSchema As String, p_strUniGrantUser As String, p_strFilePath As String) Implements _APRUN.RunMigrData
        ' Both schemas go through FormatSchema and both grant users through FormatSqlUser before
        ' the Impl call.
        ImplRunMigrData(p_strProductName, FormatSchema(p_strSysSchema), FormatSqlUser(p_strSysGrantUser), FormatSchema(p_strUniSchema), FormatSqlUser(p_strUniGrantUser), p_strFilePath)
    End Sub

    Public Sub RunCleanSync(p_strProductName As String, p_strSysSchema As String, p_strUniSchema As String) Implements _APRUN.RunCleanSync
        ImplRunCleanSync(p_strProductName, FormatSchema(p_strSysSchema), FormatSchema(p_strUniSchema))
    End Sub

    Public Sub RunCleanMigr(p_strProductName As String, p_strSysSchema As String, p_strUniSchema As String) Implements _APRUN.RunCleanMigr
        ImplRunCleanMigr(p_strProductName, FormatSchema(p_strSysSchema), FormatSchema(p_strUniSchema))
    End Sub

    Public Sub RunCleanUpgrade(p_strProductName As String, p_strSysSchema As String, p_strUniSchema As String) Implements _APRUN.RunCleanUpgrade
        ImplRunCleanUpgrade(p_strProductName, FormatSchema(p_strSysSchema), FormatSchema(p_strUniSchema))
    End Sub

    Public Sub RunUpgradeData(p_strProductName As String, p_strSysSchema As String, p_strSysGrantUser As String, p_strUniSchema As String, p_strUniGrantUser As String, p_strFilePath As String) Implements _APRUN.RunUpgradeData
        ' Unlike RunMigrData, the grant user names are forwarded unquoted; only the schemas are
        ' formatted.
        ImplRunUpgradeData(p_strProductName, FormatSchema(p_strSysSchema), p_strSysGrantUser, FormatSchema(p_strUniSchema), p_strUniGrantUser, p_strFilePath)
    End Sub

    Public Sub RunJsonToXml(p_strIdJob As String, p_strJsonFile As String, ByRef p_strXmlFilePath As String, ByRef p_strXmlFile As String) Implements _APRUN.RunJsonToXml
        ' The ByRef strings are passed as the caller's own variables, so values ImplRunJsonToXml
        ' assigns through ByRef parameters come back to the caller.
        ImplRunJsonToXml(p_strIdJob, p_strJsonFile, p_strXmlFilePath, p_strXmlFile)
    End Sub

    ''' <summary>
    ''' Quotes the text before the first dot and keeps the rest, dot included: SYS.dbo becomes
    ''' "SYS".dbo, and A.B.C becomes "A".B.C. A name without a dot makes IndexOf return -1, and
    ''' Substring(0, -1) then throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function FormatSchema(p_strSchema As String) As String
        Return """" & p_strSchema.Substring(0, p_strSchema.IndexOf(".")) & """" & p_strSchema.Substring(p_strSchema.IndexOf("."))
    End Function
    ''' <summary>
    ''' Wraps the whole name, so admin becomes "admin"; Nothing concatenates as empty, giving just
    ''' the two quotes.
    ''' </summary>
    Private Function FormatSqlUser(p_strUser As String) As String
        Return """" & p_strUser & """"
    End Function
    ''' <summary>
    ''' Setter only: the value goes into the inherited Entity_Name field and cannot be read back
    ''' through COM, as with each property below.
    ''' </summary>
    Public WriteOnly Property EntityName As String Implements ZALDALIN._APRUN.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property UserName As String Implements ZALDALIN._APRUN.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements ZALDALIN._APRUN.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property
    Public WriteOnly Property DsnFiType As Short Implements ZALDALIN._APRUN.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property
    Public WriteOnly Property DbTO As Integer Implements ZALDALIN._APRUN.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property
    Public WriteOnly Property DbSessionInstructions As String Implements ZALDALIN._APRUN.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property
    Public WriteOnly Property Dsn As String Implements ZALDALIN._APRUN.Dsn
        Set(value As String)
            Dsn_App = value
        End Set
    End Property
    Public WriteOnly Property DebugMode As Boolean Implements ZALDALIN._APRUN.DebugMode
        Set(value As Boolean)
            Debug = value
        End Set
    End Property
End Class

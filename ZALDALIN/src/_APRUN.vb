' Declares the COM IDispatch contract for batch and maintenance runs. It covers splitting XML
' files, converting JSON to XML, associating batches, running series and purges, generating batch
' ids, closing mandates, and sync, migration, upgrade and clean runs per product and schema pair.
' Several members send results back through ByRef arguments instead of a return value. Write-only
' properties from dispatch id 104 carry entity, user, data source, timeout, session and debug
' settings.
#Region " Imports "
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.Web.HttpUtility
Imports Microsoft.Win32
Imports ZALDALIN.substFunc
Imports DTSCOMMONPAY
Imports PSDTSGENAPP2.STSTradFR
Imports System.Security.Cryptography
#End Region 'Imports

#Region " _APRUN Interface "
<Guid("0C608B34-E49E-41B5-8CA5-7167DF71A8DA")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _APRUN

    ''' <summary>
    ''' A caller that omits the last two arguments gets the four-character default for p_strOption
    ''' and an empty p_strVirType.
    ''' </summary>
    <DispID(1)> Function SplitXmlFile(ByVal p_strXmlFilePath As String, ByVal p_strXmlFile As String, _
                            ByVal p_strIdJob As String, Optional ByVal p_strOption As String = "NNNN", Optional ByVal p_strVirType As String = "") As String

    ''' <summary>
    ''' Besides the Boolean result, the ByRef integer lets the implementation hand a second value
    ''' back to the caller.
    ''' </summary>
    <DispID(2)> Function AssoBatchWithAp(ByRef p_iNbOfBatchAsso As Integer) As Boolean
    ''' <summary>
    ''' The ByRef string gives the implementation a channel for warning text alongside the Boolean
    ''' outcome.
    ''' </summary>
    <DispID(3)> Function RunApSeries(ByVal p_strDomaineUrl As String, ByRef p_strWarning As String) As Boolean
    <DispID(4)> Function RunApPurges(ByVal p_strLevel As String) As Boolean
    ''' <summary>
    ''' As a Sub, it returns its result only by writing into the ByRef p_lngIdBatch, which is typed
    ''' String.
    ''' </summary>
    <DispID(5)> Sub GenIdBatch(ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String, ByRef p_lngIdBatch As String)
    <DispID(6)> Sub RunCloseMandat(ByVal p_iNumMonth As Integer, ByVal p_iDaysBefore As Integer, ByRef p_oNotif As Object)
    ''' <summary>
    ''' The sync, migration, upgrade and clean members each take the product name first, then schema
    ''' names; the migration and upgrade runs also take grant users.
    ''' </summary>
    <DispID(7)> Sub RunSyncData(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String, ByVal p_strHolding As String, ByVal p_strFilePath As String)
    <DispID(8)> Sub RunMigrData(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strSysGrantUser As String, ByVal p_strUniSchema As String, ByVal p_strUniGrantUser As String, ByVal p_strFilePath As String)
    <DispID(9)> Sub RunCleanSync(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)
    <DispID(10)> Sub RunCleanMigr(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)
    <DispID(11)> Sub RunCleanUpgrade(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)
    <DispID(12)> Sub RunUpgradeData(ByVal p_strProductName As String, ByVal p_strSysSchema As String, ByVal p_strSysGrantUser As String, ByVal p_strUniSchema As String, ByVal p_strUniGrantUser As String, ByVal p_strFilePath As String)
    ''' <summary>
    ''' Both the XML path and the file name come back through ByRef arguments.
    ''' </summary>
    <DispID(13)> Sub RunJsonToXml(ByVal p_strIdJob As String, ByVal p_strJsonFile As String, ByRef p_strXmlFilePath As String, ByRef p_strXmlFile As String)

    ''' <summary>
    ''' Property dispatch ids start at 104 rather than 100 and do not collide with the method ids 1
    ''' to 13.
    ''' </summary>
    <DispId(104)> WriteOnly Property EntityName() As String
    <DispId(105)> WriteOnly Property UserName() As String
    <DispId(106)> WriteOnly Property DsnFi() As String
    <DispId(107)> WriteOnly Property DsnFiType() As Short
    <DispId(108)> WriteOnly Property DbTO() As Integer
    <DispId(109)> WriteOnly Property DbSessionInstructions() As String
    <DispId(110)> WriteOnly Property Dsn() As String
    <DispId(111)> WriteOnly Property DebugMode() As Boolean
End Interface
#End Region '_APRUN Interface

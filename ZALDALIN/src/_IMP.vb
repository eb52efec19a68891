' Declares a dispatch-only COM interface of six calls and twenty-two write-only settings. The
' calls take report or XML file names as ByVal strings and return Boolean or Integer.
' RecordFromXmlFile, Benef and BenefFromRCD also report counts through ByRef Integer arguments.
' Enrichment is the one call that can replace a file name the caller passed. The settings can be
' assigned but not read back, and nothing declared here forces them to be set before a call.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

<Guid("56349E2E-40E1-4AAD-9711-1829B9752858")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _IMP
#Region "+++ Interface Functions"
    ''' <summary>
    ''' RecordFromXmlFile returns an Integer and can also set the ByRef p_iNbOfRecord, so one call
    ''' yields two numbers.
    ''' </summary>
    <DispId(1)> _
    Function RecordFromXmlFile(ByVal p_strVirType As String _
                                , ByVal p_strLevel As String _
                                , ByVal p_strXmlFile As String _
                                , ByRef p_iNbOfRecord As Integer) As Integer

    ''' <summary>
    ''' Enrichment passes its four model options as Strings, so any flags among them travel as text.
    ''' Only p_strRptFileName is ByRef.
    ''' </summary>
    <DispId(2)> _
    Function Enrichment(ByVal p_strVirType As String _
                        , ByVal p_lngIdBatch As Long _
                        , ByVal p_strApplyModelForNocat As String _
                        , ByVal p_strModelForNocat As String _
                        , ByVal p_strForceModelValues As String _
                        , ByVal p_strApplyModel As String _
                        , ByRef p_strRptFileName As String) As Boolean

    ''' <summary>
    ''' Check takes the batch id as a 64-bit Long together with reject and success report names, a
    ''' level string and a separate XML reject file name. CheckErr at DispId 5 takes a single
    ''' argument with that same name.
    ''' </summary>
    <DispId(3)> _
    Function Check(ByVal p_strVirType As String _
                    , ByVal p_lngIdBatch As Long _
                    , ByVal p_strRptRejectFile As String _
                    , ByVal p_strRptSuccessFile As String _
                    , ByVal p_strLevel As String _
                    , ByVal p_strXmlRejectFile As String) As Boolean

    ''' <summary>
    ''' Benef's last three parameters are Optional. The two strings default to "N" and p_iIBANStrict
    ''' to 0, so callers that omit them get those values.
    ''' </summary>
    <DispId(4)> _
    Function Benef(ByVal p_strRptRejectFile As String _
                    , ByVal p_strRptSuccessFile As String _
                    , ByVal p_iConvRIB As Integer _
                    , ByRef p_iNbOfSucc As Integer _
                    , ByRef p_iNbOfMod As Integer _
                    , ByRef p_iNbOfRej As Integer _
                    , ByVal p_strXmlFile As String _
                    , Optional ByVal p_strDeductBic As String = "N" _
                    , Optional ByVal p_strReplace As String = "N" _
                    , Optional ByVal p_iIBANStrict As Int16 = 0) As Boolean

    <DispId(5)> _
    Function CheckErr(ByVal p_strXmlRejectFile As String) As Integer

    ''' <summary>
    ''' BenefFromRCD repeats Benef's report and XML arguments but has no success counter, no
    ''' p_iConvRIB and no optional parameters.
    ''' </summary>
    <DispId(6)> _
    Function BenefFromRCD(ByVal p_strRptRejectFile As String _
                        , ByVal p_strRptSuccessFile As String _
                        , ByRef p_iNbOfMod As Integer _
                        , ByRef p_iNbOfRej As Integer _
                        , ByVal p_strXmlFile As String) As Boolean

#End Region
#Region "+++ Interface Properties"


    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property UserName() As String
    <DispId(102)> _
    WriteOnly Property FullUserName() As String
    <DispId(103)> _
    WriteOnly Property DsnFi() As String
    <DispId(104)> _
    WriteOnly Property TypeImp() As String
    <DispId(105)> _
    WriteOnly Property ImpConfigFile() As String
    <DispId(106)> _
    WriteOnly Property ServiceName() As String
    <DispId(107)> _
    WriteOnly Property Dsn() As String
    ''' <summary>
    ''' SetCtrlLevel is a write-only Integer property despite its verb-like name. Callers assign it
    ''' rather than call it.
    ''' </summary>
    <DispId(108)> _
    WriteOnly Property SetCtrlLevel() As Integer
    <DispId(109)> _
    WriteOnly Property DbTO() As Integer
    <DispId(110)> _
    WriteOnly Property CPType() As Int16
    <DispId(111)> _
    WriteOnly Property CPName() As String
    <DispId(112)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(113)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(114)> _
    WriteOnly Property GenRpt() As Boolean
    <DispId(115)> _
    WriteOnly Property CtrlDateExec() As Boolean
    ''' <summary>
    ''' IdJob and the pay and mode settings that follow are plain Strings, set one at a time like
    ''' the others.
    ''' </summary>
    <DispId(116)> _
    WriteOnly Property IdJob() As String
    <DispId(117)> _
    WriteOnly Property DebugMode() As Boolean
    <DispId(118)> _
    WriteOnly Property PaySendFilePostGeneration() As String
    <DispId(119)> _
    WriteOnly Property PayFlowMode() As String

    <DispId(120)> _
    WriteOnly Property ModeConfigFile() As String
    <DispId(121)> _
    WriteOnly Property FileOriFormat() As String

#End Region
End Interface

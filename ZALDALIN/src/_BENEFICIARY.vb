' Declares a dispatch-only COM interface with calls grouped in ACCESS and BENEF regions, plus
' seven write-only settings. The list functions take paging as strings and return a string.
' CreateBenef, UpdateBenef and ImportBenef report three counts back through ByRef Integer
' arguments. Those three, plus DeleteBenef and MoveListBenef, also take a ByVal Boolean
' p_blnFourEyes. Settings can be assigned but not read back through this interface, and no order
' of calls is enforced here.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices


<Guid("A096D737-B777-4C6C-83F3-310856F4EA9F")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _BENEFICIARY

#Region "ACCESS"
    ''' <summary>
    ''' Only p_strEntity and the two paging strings are required. The four Optional strings default
    ''' to empty strings when a caller leaves them out.
    ''' </summary>
    <DispId(1)> _
    Function LstBenefAccess(ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String _
                            , Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "" _
                            , Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strGrp As String = "") As String
    ''' <summary>
    ''' p_objValues is ByRef Object, so the callee can replace the caller's variable as well as read
    ''' it. SetCreaBenefOption and SetBenefUsrAccess use the same pattern.
    ''' </summary>
    <DispId(2)> _
    Sub SetBenefAccess(ByVal p_strEntity As String, ByRef p_objValues As Object)


    <DispId(3)> _
    Sub SetCreaBenefOption(ByVal p_strEntity As String, ByRef p_objValues As Object)

    <DispId(4)> _
    Function LstUsrCreaBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String _
                              , Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "" _
                              , Optional ByVal p_NbRefAll As String = "") As String

    <DispId(5)> _
    Sub SetBenefUsrAccess(ByRef p_objValues As Object)
#End Region

#Region "BENEF"
    <DispId(6)> _
    Function LstElmntBenef(ByVal p_strElmntName As String, ByVal p_strElmntValStartBy As String _
                      , ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

    <DispId(7)> _
    Function LstBenefExclu(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String) As String
    <DispId(8)> _
    Function LstBenef(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strWhere As String, ByVal p_strOrderBy As String) As String
    <DispId(9)> _
    Sub CreateBenef(ByVal p_strXml As String _
    , ByRef p_iNbOfCrea As Integer _
    , ByRef p_iNbOfMod As Integer _
    , ByRef p_iNbOfRej As Integer _
    , ByVal p_blnFourEyes As Boolean _
    )
    <DispId(10)> _
    Sub DeleteBenef(ByVal p_strXml As String, ByVal p_blnFourEyes As Boolean)

    ''' <summary>
    ''' AllInfoBenef's parameter has no ByVal or ByRef keyword, which in VB.NET means ByVal.
    ''' </summary>
    <DispId(11)> _
    Function AllInfoBenef(p_strBenefCode As String) As String


    <DispId(12)> _
    Sub UpdateBenef(ByVal p_strXml As String _
    , ByRef p_iNbOfCrea As Integer _
    , ByRef p_iNbOfMod As Integer _
    , ByRef p_iNbOfRej As Integer _
    , ByVal p_blnFourEyes As Boolean)
    ''' <summary>
    ''' DispIds jump from 12 to 16 here. Bound clients call members by these numbers, not by
    ''' declaration order, so existing numbers must stay unchanged when members are added or moved.
    ''' </summary>
    <DispId(16)> _
    Sub MoveListBenef(ByVal p_strXml As String, ByVal p_strTypeList As String, ByVal p_blnFourEyes As Boolean)

    ''' <summary>
    ''' Unlike CreateBenef and UpdateBenef, ImportBenef puts the three ByRef counters first and the
    ''' file name after them. Positional callers must follow this order.
    ''' </summary>
    <DispId(17)> _
    Sub ImportBenef(ByRef p_iNbOfCrea As Integer _
    , ByRef p_iNbOfMod As Integer _
    , ByRef p_iNbOfRej As Integer _
    , ByVal p_strXmlFile As String, ByVal p_blnFourEyes As Boolean)
#End Region
#Region "+++ Interface Properties"
    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property DsnFi() As String
    <DispId(102)> _
    WriteOnly Property UserName() As String
    <DispId(103)> _
    WriteOnly Property DbTO() As Integer
    <DispId(104)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(105)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(106)> _
    WriteOnly Property FullUserName() As String
#End Region
End Interface

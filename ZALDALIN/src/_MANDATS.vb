' Declares a dispatch-only COM interface of twelve calls and ten write-only settings.
' CreateMandat, ModMandat, DelMandat and ChgStatusMandat take one ByRef values object that the
' callee can read and replace. The list calls take paging strings and optional filters that
' default to empty strings, and return a string. ImportMandate and MigrateMandate report three
' counts through ByRef Integers. MdfMasse has the async-flag shape of _CHANGE.MdfMasse without its
' type string.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices


<Guid("052F1747-3D39-47E9-ABC5-C7FDB7C85011")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _MANDATS
#Region "+++ Interface Functions"

    <DispId(1)> _
    Function LstMandats(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String _
                        , Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "" _
                        , Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strWhere As String = "") As String
    ''' <summary>
    ''' ViewMandat returns a string and can also write back into the ByRef p_oValues.
    ''' </summary>
    <DispId(2)> _
    Function ViewMandat(ByVal p_strCmd As String, ByVal p_strIdMandat As String, ByRef p_oValues As Object) As String
    <DispId(3)> _
    Sub CreateMandat(ByRef p_oValues As Object)
    <DispId(4)> _
    Function ModMandat(ByRef p_oValues As Object) As Boolean
    <DispId(5)> _
    Function DelMandat(ByRef p_oValues As Object) As Boolean
    ''' <summary>
    ''' p_iStatus is Int32, the same 32-bit type written as Integer elsewhere in these interfaces.
    ''' </summary>
    <DispId(6)> _
    Function ChgStatusMandat(ByRef p_oValues As Object, ByVal p_iStatus As Int32) As Boolean

    <DispId(7)> _
    Function HstMandats(ByVal p_strIdMandat As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String _
                        , Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "" _
                        , Optional ByVal p_NbRefAll As String = "") As String
    <DispId(8)> _
    Function ImportMandate(ByVal p_strRptRejectFile As String _
                    , ByVal p_strRptSuccessFile As String _
                    , ByRef p_iNbOfSucc As Integer _
                    , ByRef p_iNbOfMod As Integer _
                    , ByRef p_iNbOfRej As Integer _
                    , ByVal p_strXmlFile As String) As Boolean

    <DispId(9)> _
    Function MdfMasse(ByRef p_objValues As Object _
     , ByRef p_blnGoAsyncMode As Boolean _
     , ByRef p_lngNbMandatMdf As Long _
     , ByVal p_blnAsyncMode As Boolean) As String

    ''' <summary>
    ''' SuppMandat takes only an id by value, unlike DelMandat, which takes the ByRef values object.
    ''' </summary>
    <DispId(10)> _
    Sub SuppMandat(ByVal p_strIdMandat As String)

    <DispId(11)> _
    Function ListTrn(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdMdte As String) As String

    ''' <summary>
    ''' MigrateMandate has exactly ImportMandate's signature, so a late-bound caller tells them
    ''' apart only by name or DispId.
    ''' </summary>
    <DispId(12)> _
    Function MigrateMandate(ByVal p_strRptRejectFile As String _
                    , ByVal p_strRptSuccessFile As String _
                    , ByRef p_iNbOfSucc As Integer _
                    , ByRef p_iNbOfMod As Integer _
                    , ByRef p_iNbOfRej As Integer _
                    , ByVal p_strXmlFile As String) As Boolean


#End Region
#Region "+++ Interface Properties"

    <DispId(100)> _
    WriteOnly Property EntityName() As String
    <DispId(101)> _
    WriteOnly Property FullEntityName() As String
    <DispId(102)> _
    WriteOnly Property UserName() As String
    <DispId(103)> _
    WriteOnly Property DsnFi() As String
    <DispId(104)> _
    WriteOnly Property FullUserName() As String
    <DispId(105)> _
    WriteOnly Property DbTO() As Integer
    <DispId(106)> _
    WriteOnly Property DbSessionInstructions() As String
    ''' <summary>
    ''' ValidatingPrivilege and GenRpt are Booleans the caller sets. Nothing declared here lets the
    ''' callee report them back.
    ''' </summary>
    <DispId(107)> _
    WriteOnly Property ValidatingPrivilege() As Boolean
    <DispId(108)> _
    WriteOnly Property GenRpt() As Boolean
    <DispId(109)> _
    WriteOnly Property DsnFiType() As Int16

#End Region
End Interface

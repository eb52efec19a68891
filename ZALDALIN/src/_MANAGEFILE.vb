' Declares a dispatch-only COM interface of four calls and four write-only settings. The two
' listing subs take a parameter object ByVal and fill a ByRef count and a ByRef list object, so
' their results come back only through those two arguments.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices
Imports ZALDALIN.DTSCOMMONPAY

<Guid("805E19A6-08B9-416F-B80F-794A1BD476BC")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _MANAGEFILE


#Region "+++ Interface Functions"

    ''' <summary>
    ''' The parameter and result objects are typed Object, so any COM value can be passed and
    ''' nothing is type-checked at this boundary.
    ''' </summary>
    <DispId(1)> _
    Sub ParentLst(ByRef p_iCount As Integer, ByRef p_oListParentFile As Object, ByVal p_oParentFileParams As Object)
    <DispId(2)> _
    Sub ParentDataLst(ByRef p_iCount As Integer, ByRef p_oListParentFileData As Object, ByVal p_oParentFileDataParams As Object)
    <DispId(3)> _
    Function Edit(ByVal p_strFileId As String, ByVal p_strWorkGrp As String) As String
    <DispId(4)> _
    Sub Drop(ByVal p_strFileId As String, ByVal p_strCause As String)


#End Region
#Region "+++ Interface Properties"

    <DispId(101)> _
    WriteOnly Property DsnFi() As String
    <DispId(102)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(103)> _
    WriteOnly Property DebugMode() As Boolean
    <DispId(104)> _
    WriteOnly Property UserName() As String

#End Region

End Interface

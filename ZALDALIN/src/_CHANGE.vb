' Declares a dispatch-only COM interface of nine functions and eleven write-only settings.
' AnnulTrn, MdfMasse, ValTrn and AutTrn share one shape: a ByRef values object, a type string, a
' ByVal Boolean p_blnAsyncMode going in, and a ByRef Boolean p_blnGoAsyncMode plus a ByRef Long
' count that the callee can set, with a string result. The three ListPayTo functions share a
' second shape: a type string, a ByRef values object and a string result.
Imports DTSTOOLSCLIENT
Imports DTSCOMMONENTSLIBS
Imports DTSCOMMONENTSLIBS.DTSMGTSYSLIBS
Imports System.Runtime.InteropServices
Imports System.EnterpriseServices

<Guid("43A85CDF-3D18-474E-8AFB-1CA974DE6EA9")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _CHANGE
#Region "+++ Interface Functions"
    ''' <summary>
    ''' Long is the 64-bit VB.NET type, so through COM the count arrives as a 64-bit integer.
    ''' Integer elsewhere in these interfaces is 32-bit.
    ''' </summary>
    <DispId(1)> _
    Function AnnulTrn(ByRef p_objValues As Object _
        , ByVal p_strTypeTrans As String _
        , ByRef p_blnGoAsyncMode As Boolean _
        , ByRef p_lngNbTrnAnnu As Long _
        , ByVal p_blnAsyncMode As Boolean) As String

    <DispId(2)> _
    Function MdfMasse(ByRef p_objValues As Object _
        , ByVal p_strTypeTrans As String _
        , ByRef p_blnGoAsyncMode As Boolean _
        , ByRef p_lngNbTrnMdf As Long _
        , ByVal p_blnAsyncMode As Boolean) As String

    ''' <summary>
    ''' MdfMasseRm drops the async pair and the type string and takes a ByVal Long batch id instead.
    ''' Its outputs are only the ByRef count and the returned string.
    ''' </summary>
    <DispId(3)> _
    Function MdfMasseRm(ByRef p_objValues As Object _
           , ByVal p_lngIdBatch As Long _
           , ByRef p_lngNbTrnMdf As Long) As String

    ''' <summary>
    ''' MdfValTrn is the only function here that returns Boolean. When p_iTypeMod is omitted it
    ''' arrives as 0.
    ''' </summary>
    <DispId(4)> _
    Function MdfValTrn(ByRef p_objValues As Object, ByVal p_lngIdVir As Long, Optional ByVal p_iTypeMod As Int16 = 0) As Boolean

    <DispId(5)> _
    Function ListPayToBeMdf(ByVal p_strVirType As String, ByRef p_objValues As Object) As String
    <DispId(6)> _
    Function ListPayToBeVal(ByVal p_strVirType As String, ByRef p_objValues As Object) As String
    <DispId(7)> _
    Function ListPayToBeAut(ByVal p_strVirType As String, ByRef p_objValues As Object) As String

    <DispId(8)> _
    Function ValTrn(ByRef p_objValues As Object _
     , ByVal p_strTypeTrans As String _
     , ByRef p_blnGoAsyncMode As Boolean _
     , ByRef p_lngNbTrn As Long _
     , ByVal p_blnAsyncMode As Boolean) As String

    <DispId(9)> _
    Function AutTrn(ByRef p_objValues As Object _
     , ByVal p_strTypeTrans As String _
     , ByRef p_blnGoAsyncMode As Boolean _
     , ByRef p_lngNbTrn As Long _
     , ByVal p_blnAsyncMode As Boolean) As String
#End Region
#Region "+++ Interface Properties"

    ''' <summary>
    ''' Property DispIds start at 101 here while the functions use 1 to 9, so every member keeps a
    ''' distinct number.
    ''' </summary>
    <DispId(101)> _
    WriteOnly Property EntityName() As String
    <DispId(102)> _
    WriteOnly Property UserName() As String
    <DispId(103)> _
    WriteOnly Property DsnFi() As String
    <DispId(104)> _
    WriteOnly Property DsnFiType() As Int16
    <DispId(105)> _
    WriteOnly Property FullUserName() As String
    <DispId(106)> _
    WriteOnly Property ServiceName() As String
    <DispId(107)> _
    WriteOnly Property AdministratingPrivilege() As Boolean
    <DispId(108)> _
    WriteOnly Property DbTO() As Integer
    <DispId(109)> _
    WriteOnly Property Dsn() As String
    <DispId(110)> _
    WriteOnly Property DbSessionInstructions() As String
    <DispId(111)> _
    WriteOnly Property GenRpt() As Boolean

#End Region

End Interface

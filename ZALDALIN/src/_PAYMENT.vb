' Declares a late-bound COM root contract whose parameterless methods each hand back another
' object as an untyped Object. Read-write properties hold the session context, including entity,
' user, connection strings, timeout and privilege flags. Unlike the other interfaces here, whose
' settings are write-only, every property on this one has both a getter and a setter, so clients
' can read the context back after setting it.
Imports System.Runtime.InteropServices

<Guid("BFB8F963-EC22-4B40-B424-21B743B48940")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PAYMENT

#Region "Method"
    ''' <summary>
    ''' Each accessor returns Object, so callers must use late binding on the result; the concrete
    ''' types returned are decided by the implementing class.
    ''' </summary>
    <DispId(1)> Function AP() As Object
    <DispId(2)> Function RP() As Object
    <DispId(3)> Function IMPORTATION() As Object
    <DispId(4)> Function BATCH() As Object
    <DispId(5)> Function CRM() As Object
    <DispId(6)> Function CHANGE() As Object
    <DispId(7)> Function EXPORTATION() As Object
    ''' <summary>
    ''' DispId 8 is not assigned. Dispatch IDs need not be contiguous, and existing numbers must not
    ''' shift.
    ''' </summary>
    <DispId(9)> Function PROCEDURE() As Object
    <DispId(10)> Function ORDERPAY() As Object
    <DispId(11)> Function CUTOFFTIME() As Object
    <DispId(12)> Function HST() As Object
    <DispId(13)> Function THIRDPARTY() As Object
    <DispId(14)> Function MANDAT() As Object
    <DispId(15)> Function RECURRENCE() As Object
    <DispId(16)> Function RULES() As Object
    <DispId(17)> Function RTRN() As Object
    <DispId(18)> Function PARAMETERS() As Object
    <DispId(19)> Function REPORT() As Object
#End Region

#Region "Property"
    ''' <summary>
    ''' These properties are read-write, unlike the write-only settings on the other interfaces, so
    ''' a client can query the same context it configured.
    ''' </summary>
    <DispId(100)> Property EntityName() As String
    <DispId(101)> Property UserName() As String
    <DispId(102)> Property FunctionName() As String
    <DispId(103)> Property DsnFi() As String
    <DispId(104)> Property DsnFiType() As Short
    <DispId(105)> Property FullUserName() As String
    <DispId(106)> Property ServiceName() As String
    <DispId(107)> Property AdministratingPrivilege() As Boolean
    <DispId(108)> Property InstallPath() As String
    <DispId(109)> Property Dsn() As String
    <DispId(110)> Property DbTO() As Integer
    <DispId(111)> Property CPType() As Short
    <DispId(112)> Property FullEntityName() As String
    <DispId(113)> Property CPName() As String
    <DispId(114)> Property DbSessionInstructions() As String
    <DispId(115)> Property ValidatingPrivilege() As Boolean
    <DispId(116)> Property EntityType() As Short

#End Region
End Interface

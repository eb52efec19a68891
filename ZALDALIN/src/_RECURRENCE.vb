' Declares a late-bound COM contract that displays and modifies an entry by ID and type and runs a
' create call driven by a type and a day-count string. Seven write-only settings supply connection
' and identity context.
Imports System.Runtime.InteropServices

<Guid("A23D58B3-2200-4664-87A1-8BAF4E0BC105")> _
<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _RECURRENCE

#Region "Method"
    <DispId(1)> Function DisplayEcheancier(ByVal p_strIdRec As String, ByVal p_strVirType As String) As String
    <DispId(2)> Sub MdfVirRec(ByVal p_strIdRec As String, ByVal p_strVirType As String, ByRef p_oValues As Object)
    ''' <summary>
    ''' The day count arrives as a string, so conversion and range handling happen in the
    ''' implementing class.
    ''' </summary>
    <DispId(3)> Sub CreateVirFromRec(ByVal p_strVirType As String, ByVal p_strDayBeforeEchean As String)
#End Region

#Region "Property"
    <DispId(100)> WriteOnly Property EntityName() As String
    <DispId(101)> WriteOnly Property FullEntityName() As String
    <DispId(102)> WriteOnly Property UserName() As String
    <DispId(103)> WriteOnly Property DsnFi() As String
    <DispId(104)> WriteOnly Property FullUserName() As String
    <DispId(105)> WriteOnly Property DbTO() As Integer
    <DispId(106)> WriteOnly Property DsnFiType() As Short

#End Region
End Interface

Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None means members reach COM only through _RECURRENCE.
''' </summary>
<Guid("5EE7DF35-C673-4AFD-8BD7-CF152D8DA1D5")> _
<ProgId("ZALDALIN.RECURRENCE")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RECURRENCE
    Inherits ImplRECURRENCE
    Implements _RECURRENCE


#Region "Implementation of _RECURRENCE"
    Public Function DisplayEcheancier(ByVal p_strIdRec As String, ByVal p_strVirType As String) As String Implements _RECURRENCE.DisplayEcheancier
        DisplayEcheancier = ImplDisplayEcheancier(p_strIdRec, p_strVirType)
    End Function

    ''' <summary>
    ''' p_oValues is typed Object for COM. CType raises InvalidCastException unless it holds a
    ''' REQUESTDATA. It is never reassigned, so ByRef returns the same object.
    ''' </summary>
    Public Sub MdfVirRec(ByVal p_strIdRec As String, ByVal p_strVirType As String, ByRef p_oValues As Object) Implements _RECURRENCE.MdfVirRec
        ImplMdfVirRec(p_strIdRec, p_strVirType, CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ''' <summary>
    ''' The day string is passed on as received, with no parsing here.
    ''' </summary>
    Public Sub CreateVirFromRec(ByVal p_strVirType As String, ByVal p_strDayBeforeEchean As String) Implements _RECURRENCE.CreateVirFromRec
        ImplCreateVirFromRec(p_strVirType, p_strDayBeforeEchean)
    End Sub

    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 17/01/2002
    Public WriteOnly Property EntityName() As String Implements _RECURRENCE.EntityName
        Set(ByVal pValue As String)
            ' Each setter only stores the value in the inherited field. There is no getter and no
            ' check for empty or null input.
            Entity_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the FullEntityName property
    Public WriteOnly Property FullEntityName() As String Implements _RECURRENCE.FullEntityName
        Set(ByVal pValue As String)
            FullEntity_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the UserName property
    ' Inputs    : p_strUserName : Contains the user name credentials to use
    '             for connections to database, upon service invocations
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property UserName() As String Implements _RECURRENCE.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _RECURRENCE.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the FullUserName property
    ' Inputs    : p_strFullUserName : Contains the text of user credentials
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property FullUserName() As String Implements _RECURRENCE.FullUserName
        Set(ByVal pValue As String)
            FullUser_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _RECURRENCE.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFiType property
    ' Inputs    : p_iDsnFiType : Contains back office db connection type
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFiType() As Short Implements _RECURRENCE.DsnFiType
        Set(ByVal pValue As Short)
            Dsn_FiType = pValue
        End Set
    End Property
#End Region
End Class

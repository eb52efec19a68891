Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None exposes only _RPSchema.
''' </summary>
<Guid("7C9B495B-0F57-46E4-9B1F-11AC0B041797")> _
<ProgId("ZALDALIN.RPSchema")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RPSchema
    Inherits ImplRPSchema
    Implements _RPSchema

#Region "Implementation of _RPSchema"

    ' V4.2 : Save XML Simulation order pay in Session (see Page Orderpay and Schema Regulation any help)
    Public Function RunSimulations(ByRef p_arrIDSCH As Object, ByRef p_IDBATCH As Object, ByRef p_sXMLReturn As String) As Boolean Implements _RPSchema.RunSimulations
        ' The schema ids must arrive as one value convertible to String; an array raises
        ' InvalidCastException. p_sXMLReturn is passed through ByRef, so whatever the
        ' implementation assigns reaches the caller.
        Return ImpRunSimulations(CType(p_arrIDSCH, String), CType(p_IDBATCH, Integer), p_sXMLReturn)
    End Function


    Public Function RunSchema(ByRef p_IDSCH As Object, ByRef p_IDBATCH As Object, ByRef p_sXMLReturn As String) As Boolean Implements _RPSchema.RunSchema
        ' Both ids are converted to Integer. A batch id such as 3000000000 raises
        ' OverflowException, even though ImplIMP takes batch ids as Int64.
        Return ImplRunSchema(CType(p_IDSCH, Integer), CType(p_IDBATCH, Integer), p_sXMLReturn)
    End Function

    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property EntityName() As String Implements _RPSchema.EntityName
        Set(ByVal pValue As String)
            ' Each setter only stores the value in the inherited field, with no getter and no
            ' validation.
            Entity_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the UserName property
    ' Inputs    : p_strUserName : Contains the user name credentials to use
    '             for connections to database, upon service invocations
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property UserName() As String Implements _RPSchema.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _RPSchema.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFiType property
    ' Inputs    : p_iDsnFiType : Contains back office db connection type
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFiType() As Short Implements _RPSchema.DsnFiType
        Set(ByVal pValue As Short)
            Dsn_FiType = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _RPSchema.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the FullUserName property
    ' Inputs    : p_strFullUserName : Contains the text of user credentials
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property FullUserName() As String Implements _RPSchema.FullUserName
        Set(ByVal pValue As String)
            FullUser_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbSession_Instructions property
    ' Inputs    : p_strDbSessIns : Contains the databases session instructions
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbSessionInstructions() As String Implements _RPSchema.DbSessionInstructions
        Set(ByVal pValue As String)
            DbSession_Instructions = pValue
        End Set
    End Property

#End Region

End Class

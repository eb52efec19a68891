Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None exposes only _RPObjectif.
''' </summary>
<Guid("FB88D33B-4F7F-4B11-ACBB-CDB6E4BA96F9")> _
<ProgId("ZALDALIN.RPObjectif")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RPObjectif
    Inherits ImplRPObjectif
    Implements _RPObjectif

#Region "Implementation of _RPObjectif"

    Public Function RunObjectifTask() As Boolean Implements _RPObjectif.RunObjectifTask
        Return ImplRunObjectifTask()
    End Function

    Public Function RunFirstPool(ByRef p_iIDOBJ As Object) As Boolean Implements _RPObjectif.RunFirstPool
        ' CType accepts a boxed number or a numeric string. Nothing becomes 0. A fractional value
        ' rounds to even, so 2.5 gives 2 and 3.5 gives 4. Non-numeric text raises
        ' InvalidCastException. The ByRef argument is never written back.
        Return ImplRunFirstPool(CType(p_iIDOBJ, Integer))
    End Function

    Public Function RunPool(ByRef p_iIDOBJ As Object) As Boolean Implements _RPObjectif.RunPool
        Return ImplRunPool(CType(p_iIDOBJ, Integer))
    End Function

    Public Function RunAllPools() As Boolean Implements _RPObjectif.RunAllPools
        ' Takes no objective id, so the scope is left entirely to ImplRunAllPools.
        Return ImplRunAllPools()
    End Function

    Public Function RunFirstQuota(ByRef p_iIDOBJ As Object) As Boolean Implements _RPObjectif.RunFirstQuota
        Return ImplRunFirstQuota(CType(p_iIDOBJ, Integer))
    End Function

    Public Function RunQuota(ByRef p_iIDOBJ As Object) As Boolean Implements _RPObjectif.RunQuota
        Return ImplRunQuota(CType(p_iIDOBJ, Integer))
    End Function

    Public Function RunAllQuotas() As Boolean Implements _RPObjectif.RunAllQuotas
        Return ImplRunAllQuotas()
    End Function
    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property EntityName() As String Implements _RPObjectif.EntityName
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
    Public WriteOnly Property UserName() As String Implements _RPObjectif.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _RPObjectif.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFiType property
    ' Inputs    : p_iDsnFiType : Contains back office db connection type
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFiType() As Short Implements _RPObjectif.DsnFiType
        Set(ByVal pValue As Short)
            Dsn_FiType = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _RPObjectif.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbSession_Instructions property
    ' Inputs    : p_strDbSessIns : Contains the databases session instructions
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbSessionInstructions() As String Implements _RPObjectif.DbSessionInstructions
        Set(ByVal pValue As String)
            DbSession_Instructions = pValue
        End Set
    End Property

#End Region

End Class

Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None exposes only _RULES.
''' </summary>
<Guid("D80DF34A-88CC-4CD0-8CD1-FB0B009FCEAB")> _
<ProgId("ZALDALIN.RULES")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RULES
    Inherits ImplRULES
    Implements _RULES

#Region "Implementation of _RULES"
    ' Purpose   : Verifie s'il y a des series programmees
    ' Inputs    : p_strVirType : Contains the virement type
    ' Outputs   : Nothing
    ' Return    : Vrai ou faux
    ' Date      : 05/06/2004
    Public Function ExistSeries(ByVal p_strVirType As String) As Boolean Implements _RULES.ExistSeries
        ' The virement type string is forwarded unchanged, with no case folding.
        Return ImplExistSeries(p_strVirType)
    End Function

    ' Purpose   : Get Vir type related to this function
    ' Inputs    : p_strFunc : Contains the function code
    ' Outputs   : Nothing
    ' Return    : String
    ' Date      : 05/06/2004
    Public Function GetVirTypeByFunc(ByVal p_strFunc As String) As String Implements _RULES.GetVirTypeByFunc
        ' The function code is forwarded as received. The returned type string comes straight from
        ' ImplGetVirTypeByFunc.
        Return ImplGetVirTypeByFunc(p_strFunc)
    End Function

    ' Purpose   : Verifie s'il y a des virements recurrents
    ' Inputs    : p_strVirType : Contains the virement type
    ' Outputs   : Nothing
    ' Return    : Vrai ou faux
    ' Date      : 05/06/2004
    Public Function ExistRecur(ByVal p_strVirType As String) As Boolean Implements _RULES.ExistRecur
        Return ImplExistRecur(p_strVirType)
    End Function

    ' Purpose     :OBSOLETE - Check the existence of the ref in CASH (virement not confirmed yet)
    ' Inputs      : p_strTrnRef : Value of the transaction reference
    '               p_oConn : Contains the connection
    ' Outputs     : Nothing
    ' Return type : String.
    ' Date        : 11/07/2002
    Public Function CheckTrnRef(ByVal p_strTrnRef As String, ByRef p_oConn As ADODB.Connection) As String Implements _RULES.CheckTrnRef
        ' Works on a connection the caller owns and passes in. This wrapper neither opens nor
        ' closes it. The member is still part of _RULES, so removing it changes the COM interface.
        Return ImplCheckTrnRef(p_strTrnRef, p_oConn)
    End Function

    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 17/01/2002
    Public WriteOnly Property EntityName() As String Implements _RULES.EntityName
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
    Public WriteOnly Property UserName() As String Implements _RULES.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _RULES.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFiType property
    ' Inputs    : p_iDsnFiType : Contains back office db connection type
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFiType() As Short Implements _RULES.DsnFiType
        Set(ByVal pValue As Short)
            Dsn_FiType = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _RULES.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbSession_Instructions property
    ' Inputs    : p_strDbSessIns : Contains the databases session instructions
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbSessionInstructions() As String Implements _RULES.DbSessionInstructions
        Set(ByVal pValue As String)
            DbSession_Instructions = pValue
        End Set
    End Property

#End Region

End Class

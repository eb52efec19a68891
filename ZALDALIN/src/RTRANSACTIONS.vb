Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None exposes only _RTRANSACTIONS.
''' </summary>
<Guid("40101A33-F657-4C43-BC20-902BC4E8F2B9")> _
<ProgId("ZALDALIN.RTRANSACTIONS")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class RTRANSACTIONS
    Inherits ImplRTRANSACTIONS
    Implements _RTRANSACTIONS
#Region "Implementation of _RTRANSACTIONS"
    ' Purpose     : Lister instructions
    ' Inputs      : p_strCurrentPage  : The current page
    '               p_strPageSize : The page size
    Public Function ListTypeInc(ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String) As String Implements _RTRANSACTIONS.ListTypeInc
        Return ImplListTypeInc(p_strCurrentPage, p_strPageSize)
    End Function

    ' Purpose     : voir instructions
    Public Function ViewTypeInc(ByVal p_strCmd As String, ByRef p_oValues As Object) As String Implements _RTRANSACTIONS.ViewTypeInc
        ' p_oValues is typed Object for COM. CType raises InvalidCastException unless it holds a
        ' REQUESTDATA.
        Return ImplViewTypeInc(p_strCmd, CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Function

    ' Purpose   : creation instructions
    Public Sub CreaTypeInc(ByRef p_oValues As Object) Implements _RTRANSACTIONS.CreaTypeInc
        ImplCreaTypeInc(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : supression instructions
    Public Sub DelTypeIncUnit(ByRef p_oValues As ZALDALIN.REQUESTDATA) Implements _RTRANSACTIONS.DelTypeIncUnit
        ' The parameter is already REQUESTDATA, so this CType changes nothing. COM callers must
        ' pass that type directly, unlike CreaTypeInc.
        ImplDelTypeIncUnit(p_oValues)
    End Sub

    ' Purpose   : modification instructions
    Public Function ModTypeInc(ByRef p_oValues As ZALDALIN.REQUESTDATA) As Boolean Implements _RTRANSACTIONS.ModTypeInc
        ' Same typed parameter as DelTypeIncUnit. The Boolean result comes straight from
        ' ImplModTypeInc.
        Return ImplModTypeInc(p_oValues)
    End Function

    ' Purpose     : Lister RegRetrait
    ' Inputs      : p_strCurrentPage  : The current page
    '               p_strPageSize : The page size
    Public Function ListRegRetrait(ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String) As String Implements _RTRANSACTIONS.ListRegRetrait
        Return ImplListRegRetrait(p_strCurrentPage, p_strPageSize)
    End Function

    ' Purpose     : voir RegRetrait
    Public Function ViewRegRetrait(ByVal p_strCmd As String, ByRef p_oValues As Object) As String Implements _RTRANSACTIONS.ViewRegRetrait
        Return ImplViewRegRetrait(p_strCmd, CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Function

    ' Purpose   : creation RegRetrait
    Public Sub CreaRegRetrait(ByRef p_oValues As Object) Implements _RTRANSACTIONS.CreaRegRetrait
        ' CType raises InvalidCastException unless p_oValues holds a REQUESTDATA.
        ImplCreaRegRetrait(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : supression RegRetrait
    Public Sub DelRegRetraitUnit(ByRef p_oValues As ZALDALIN.REQUESTDATA) Implements _RTRANSACTIONS.DelRegRetraitUnit
        ImplDelRegRetraitUnit(p_oValues)
    End Sub

    ' Purpose     : Lister regle reponse
    ' Inputs      : p_strCurrentPage  : The current page
    '               p_strPageSize : The page size
    Public Function ListRegleRep(ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String) As String Implements _RTRANSACTIONS.ListRegleRep
        Return ImplListRegleRep(p_strCurrentPage, p_strPageSize)
    End Function

    ' Purpose     : regle rep : voir 
    Public Function ViewRegleRep(ByVal p_strCmd As String, ByRef p_oValues As Object) As String Implements _RTRANSACTIONS.ViewRegleRep
        Return ImplViewRegleRep(p_strCmd, CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Function

    ' Purpose   : regle rep : creation 
    Public Sub CreaRegleRep(ByRef p_oValues As Object) Implements _RTRANSACTIONS.CreaRegleRep
        ImplCreaRegleRep(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : REGLE REP SUPPRESSION D'une ligne
    Public Sub DelRegleRepUnit(ByRef p_oValues As ZALDALIN.REQUESTDATA) Implements _RTRANSACTIONS.DelRegleRepUnit
        ImplDelRegleRepUnit(p_oValues)
    End Sub

    ' Purpose   : VIEW TRS INCIDENTS
    Public Function LstIncTrs(ByVal p_strType As String, ByVal p_strWhere As String,
                         ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _RTRANSACTIONS.LstIncTrs
        ' p_strType and p_strWhere are passed through unchanged. The omitted reference filters
        ' default to empty strings.
        Return ImplLstIncTrs(p_strType, p_strWhere, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    ' Purpose   : Signaler
    Public Sub SignalInc(ByRef p_oValues As Object) Implements _RTRANSACTIONS.SignalInc
        ImplSignalInc(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : Typage
    Public Function RunTypageInc() As String Implements _RTRANSACTIONS.RunTypageInc
        ' Takes no arguments. The returned string comes straight from ImplRunTypageInc.
        Return ImplRunTypageInc()
    End Function

    ' Purpose   : Retraiter ( / corrige )
    Public Sub RetraitInc(ByRef p_oValues As Object) Implements _RTRANSACTIONS.RetraitInc
        ImplRetraitInc(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : ANNUL : (annuler : confirmer)
    Public Sub AnnulInc(ByRef p_oValues As Object) Implements _RTRANSACTIONS.AnnulInc
        ImplAnnulInc(CType(p_oValues, ZALDALIN.REQUESTDATA))
    End Sub

    ' Purpose   : Retraitement : (Dtssignal)
    Public Function RunRetraiteAuto() As String Implements _RTRANSACTIONS.RunRetraiteAuto
        Return ImplRunRetraiteAuto()
    End Function

    ' Purpose   : view fichier
    Public Function LstIncFile(ByVal p_strType As String, ByVal p_strWhereRight As String, ByVal p_strWhereFile As String,
                         ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _RTRANSACTIONS.LstIncFile
        ' The rights filter and the file filter travel as two separate strings, in this order.
        Return ImplLstIncFile(p_strType, p_strWhereRight, p_strWhereFile, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function


    ' Purpose   : VIEW Inc_RM
    Public Function LstIncRm(ByVal p_strType As String, ByVal p_strWhere As String, ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _RTRANSACTIONS.LstIncRm
        ' The argument order matches LstIncTrs, so both can be called the same way.
        Return ImplLstIncRm(p_strType, p_strWhere, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

#End Region

#Region "Properties"
    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property EntityName() As String Implements _RTRANSACTIONS.EntityName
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
    Public WriteOnly Property UserName() As String Implements _RTRANSACTIONS.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _RTRANSACTIONS.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFiType property
    ' Inputs    : p_iDsnFiType : Contains back office db connection type
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFiType() As Short Implements _RTRANSACTIONS.DsnFiType
        Set(ByVal pValue As Short)
            Dsn_FiType = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _RTRANSACTIONS.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the FullUserName property
    ' Inputs    : p_strFullUserName : Contains the text of user credentials
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property FullUserName() As String Implements _RTRANSACTIONS.FullUserName
        Set(ByVal pValue As String)
            FullUser_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbSession_Instructions property
    ' Inputs    : p_strDbSessIns : Contains the databases session instructions
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbSessionInstructions() As String Implements _RTRANSACTIONS.DbSessionInstructions
        Set(ByVal pValue As String)
            DbSession_Instructions = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the Dsn property
    ' Inputs    : p_strDSN: Contains the persistent data source name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 07/12/2001
    Public WriteOnly Property Dsn() As String Implements _RTRANSACTIONS.Dsn
        Set(ByVal pValue As String)
            ' Sets Dsn_App, a different field from Dsn_Fi. Dsn and DsnFi are not interchangeable.
            Dsn_App = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the ServiceName property
    Public WriteOnly Property ServiceName() As String Implements _RTRANSACTIONS.ServiceName
        Set(ByVal pValue As String)
            ' Stores the name only, with no getter and no validation.
            Service_Name = pValue
        End Set
    End Property

#End Region

End Class

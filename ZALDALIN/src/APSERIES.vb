Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId are the identity that registered COM clients bind to.
''' ClassInterfaceType.None exposes only the _APSERIES members.
''' </summary>
<Guid("EF86AD03-76AC-4BF4-AAA9-2860F667A7B5")> _
<ProgId("ZALDALIN.APSERIES")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class APSERIES
    Inherits ImplAPSERIES
    Implements _APSERIES


#Region "Implementation of _APSeries"
    ''' <summary>
    ''' CType raises InvalidCastException unless p_arrValues holds a REQUESTDATA. p_iStatus is
    ''' forwarded unchanged.
    ''' </summary>
    Public Function ChgStatusSerie(ByRef p_arrValues As Object, ByVal p_iStatus As Integer) As Boolean Implements _APSERIES.ChgStatusSerie
        Return ImplChgStatusSerie(CType(p_arrValues, ZALDALIN.REQUESTDATA), p_iStatus)
    End Function

    ' Purpose     : The purpose of this function is to get the result in xml
    '               format of a query that enables to generating the view of
    '               series of orderpay.
    ' Inputs      : p_strCurrentPage  : The current page
    '               p_strPageSize : The page size
    ' Outputs     : Nothing
    ' Return type : XML string
    ' Date        : 19/12/2001
    Public Function LstSeries(ByVal p_strCurrentPage As String,
                         ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _APSERIES.LstSeries
        ' Page numbers and sizes arrive as strings and are not converted here. The omitted
        ' reference filters default to empty strings.
        Return ImplLstSeries(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    ' Purpose     : This function enables to get infos about the selected
    '               serie
    ' Inputs      : p_strCmd : Contains the command
    '               p_strIdAp : Contains the id of the selected serie
    ' Outputs     : Nothing
    ' Return type : String
    ' Date        : 20/12/2001
    Public Function ViewSerie(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String Implements _APSERIES.ViewSerie
        Return ImplViewSerie(p_strCmd, p_strIdAp)
    End Function

    ' Purpose     : The purpose of this procedure is to store into database
    '               information of the series for a specific virement type.
    ' Inputs      : p_arrValues : Contains information about the series
    ' Outputs     : Nothing
    ' Return      : Integer
    ' Date        : 28/12/2001
    Public Function CreateSerie(ByRef p_arrValues As Object) As Integer Implements _APSERIES.CreateSerie
        ' The result is converted to Integer for the COM signature. A wider value outside Integer
        ' range raises OverflowException.
        Return CType(ImplCreateSerie(CType(p_arrValues, ZALDALIN.REQUESTDATA)), Integer)
    End Function

    ' Purpose     : The purpose of this function is to updating informations of a
    '               selected series
    ' Inputs      : p_arrValues : Contains new data to update
    '               p_iAll : Contains if we have to update all orderpays or not
    ' Outputs     : Nothing
    ' Return type : Boolean (False if update failed else True)
    ' Date        : 20/12/2001
    Public Function ModSerie(ByRef p_arrValues As Object, ByVal p_iAll As Short) As Boolean Implements _APSERIES.ModSerie
        ' p_iAll is forwarded unchanged as a Short.
        Return ImplModSerie(CType(p_arrValues, ZALDALIN.REQUESTDATA), p_iAll)
    End Function

    ' Purpose     : The purpose of this procedure is to delete informations
    '               of the selected series
    ' Inputs      : p_arrValues : Contains the id series to delete
    ' Outputs     : Nothing
    ' Return      : Boolean.   
    ' Date        : 2001/12/20
    Public Function DelSerie(ByRef p_arrValues As Object) As Boolean Implements _APSERIES.DelSerie
        ' CType raises InvalidCastException unless p_arrValues holds a REQUESTDATA.
        Return ImplDelSerie(CType(p_arrValues, ZALDALIN.REQUESTDATA))
    End Function

    Public Function LstHstSeries(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _APSERIES.LstHstSeries
        ' Paging strings are passed on without conversion.
        Return ImplLstHstSeries(p_strCurrentPage, p_strPageSize)
    End Function

    ' Purpose   : Returns the part of payment order related to the selected
    '             id serie
    ' Inputs    : p_strIdSerie : Contains the selected id
    '             p_strIdBatch : Contains the id batch
    '             p_strCurrentPage : Contains the current page index. If
    '             value is -1 then we get all orderpays
    '             p_strPageSize : Contains the page size
    ' Outputs   : Nothing
    ' Returns   : String
    ' Date      : 05/06/2004
    Public Function EditHstSeries(ByVal p_strIdSerie As String, ByVal p_strIdBatch As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _APSERIES.EditHstSeries
        Return ImplEditHstSeries(p_strIdSerie, p_strIdBatch, p_strCurrentPage, p_strPageSize)
    End Function

    ' Purpose   : Starts a task
    ' Inputs    : p_strIdAp : Contains the id of APSERIES table
    '             p_strIdBatch : Contains the id of orderpay batch
    '             p_strIdTask : Contains the id of the task
    ' Outputs   : Nothing
    ' Returns   : Nothing
    ' Date      : 05/06/2004
    Public Sub StartTaskNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String, ByVal p_strIdTask As String) Implements _APSERIES.StartTaskNow
        ' All three ids arrive as strings and are forwarded unchanged.
        ImplStartTaskNow(p_strIdAp, p_strIdBatch, p_strIdTask)
    End Sub

    ' Purpose   : Stops a running serie
    ' Inputs    : p_strIdAp : Contains the id of APSERIES table
    '             p_strIdBatch : Contains the id of orderpay batch
    ' Outputs   : Nothing
    ' Returns   : Nothing
    ' Date      : 05/06/2004
    Public Sub StopSerieNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String) Implements _APSERIES.StopSerieNow
        ImplStopSerieNow(p_strIdAp, p_strIdBatch)
    End Sub

    ' Purpose   : Enables to set the value of the EntityName property
    ' Inputs    : p_strEntityName : Contains the entity name
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property EntityName() As String Implements _APSERIES.EntityName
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
    Public WriteOnly Property UserName() As String Implements _APSERIES.UserName
        Set(ByVal pValue As String)
            User_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DsnFi property
    ' Inputs    : p_strDsnFi : Contains back office database connection string
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DsnFi() As String Implements _APSERIES.DsnFi
        Set(ByVal pValue As String)
            Dsn_Fi = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the FullUserName property
    ' Inputs    : p_strFullUserName : Contains the text of user credentials
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property FullUserName() As String Implements _APSERIES.FullUserName
        Set(ByVal pValue As String)
            FullUser_Name = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbTO property
    ' Inputs    : p_iDbTO : Contains the transaction time out
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbTO() As Integer Implements _APSERIES.DbTO
        Set(ByVal pValue As Integer)
            Db_To = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the CP_Type property
    ' Inputs    : Pvalue : Contains the type of payment service
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property CPType() As Short Implements _APSERIES.CPType
        Set(ByVal pValue As Short)
            ' Stored as a Short, so COM callers must pass a value in the Short range.
            CP_Type = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the DbSession_Instructions property
    ' Inputs    : p_strDbSessIns : Contains the databases session instructions
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property DbSessionInstructions() As String Implements _APSERIES.DbSessionInstructions
        Set(ByVal pValue As String)
            DbSession_Instructions = pValue
        End Set
    End Property

    ' Purpose   : Enables to set the value of the CP_Name property
    ' Inputs    : Pvalue : Contains the name of payment service
    ' Outputs   : Nothing
    ' Return    : Nothing
    ' Date      : 09/08/2001
    Public WriteOnly Property CPName() As String Implements _APSERIES.CPName
        Set(ByVal pValue As String)
            CP_Name = pValue
        End Set
    End Property
#End Region
End Class

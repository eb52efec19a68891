Imports Sage.fcs.client
Imports System.Runtime.InteropServices

''' <summary>
''' Classe de gestion de données des rapports de virements / OP
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<Guid("97C83C52-BB1E-4363-B050-5FEFC319E6D3")>
<ProgId("ZALDALIN.PAYRPT")>
Public Class PAYRPT
    Inherits ImplPAYRPT
    Implements _PAYRPT

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retourne les données pour la génération des graphiques JS
    ''' </summary>
    ''' <param name="p_strType">Type (D/S/C/B/F)</param>
    ''' <param name="p_strDevRef">Dev/ref dans throughput</param>
    ''' <returns>Data en Xml</returns>
    ''' -----------------------------------------------------------------------------
    Public Function GetChartData(ByVal p_strType As String, ByVal p_strDevRef As String) As String Implements _PAYRPT.GetChartData
        Return ImplGetChartData(p_strType, p_strDevRef)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET le nom du service appellant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property ServiceName() As String Implements _PAYRPT.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le nom de l'entité
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property EntityName() As String Implements _PAYRPT.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le username
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property UserName() As String Implements _PAYRPT.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DsnFi() As String Implements _PAYRPT.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le type de DB SQL
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DsnFiType() As Short Implements _PAYRPT.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET le time out utilise lors des acces à la database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbTO As Integer Implements _PAYRPT.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le type de la duration utilisé dans l'archivage
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property CPType() As Short Implements _PAYRPT.CPType
        Set(ByVal Value As Short)
            CP_Type = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le fullusername
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property FullUserName() As String Implements _PAYRPT.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbSessionInstructions() As String Implements _PAYRPT.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property
End Class

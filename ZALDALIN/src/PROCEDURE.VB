Imports Sage.fcs.client
Imports DTCOMMONPAY.COMMON
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports System.Xml.XPath
Imports ADODB
Imports System.Web
Imports System.Xml.Schema
Imports SevenZip

<ClassInterface(ClassInterfaceType.None)>
<Guid("E3B60BDE-BBB3-46C6-95FA-226E8E720C41")>
<ProgId("ZALDALIN.PROCEDURE")>
Public Class PROCEDURE
    Inherits ImplPROCEDURE
    Implements _PROCEDURE

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des exceptions depuis la table du dispatcher
    ''' </summary>
    ''' <param name="p_strTypeSearch">Type de la valeur à rechercher </param>
    ''' <param name="p_strTxtSearch">Valeur à rechercher </param>
    ''' -----------------------------------------------------------------------------
    Public Function LstProcExcep(p_strTypeSearch As String, p_strTxtSearch As String) As String Implements _PROCEDURE.LstProcExcep
        Return ImplLstProcExcep(p_strTypeSearch, p_strTxtSearch)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des exceptions "lot de vir" depuis la table du dispatcher
    ''' </summary>
    ''' <param name="p_strTypeSearch">Type de la valeur à rechercher </param>
    ''' <param name="p_strTxtSearch">Valeur à rechercher </param>
    ''' -----------------------------------------------------------------------------
    Public Function LstProcExcepBatch(p_strTypeSearch As String, p_strTxtSearch As String) As String Implements _PROCEDURE.LstProcExcepBatch
        Return ImplLstProcExcepBatch(p_strTypeSearch, p_strTxtSearch)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des exceptions "fichier" depuis la table du dispatcher
    ''' </summary>
    ''' <param name="p_strTypeSearch">Type de la valeur à rechercher </param>
    ''' <param name="p_strTxtSearch">Valeur à rechercher </param>
    ''' -----------------------------------------------------------------------------
    Public Function LstProcExcepFile(p_strTypeSearch As String, p_strTxtSearch As String) As String Implements _PROCEDURE.LstProcExcepFile
        Return ImplLstProcExcepFile(p_strTypeSearch, p_strTxtSearch)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Annulation des exceptions dans le dispatcher pour un lot de vir
    ''' </summary>
    ''' <param name="p_strIdBatch">ID du lot de vir</param>
    ''' -----------------------------------------------------------------------------
    Sub AnnulBatch(p_strIdBatch As String) Implements _PROCEDURE.AnnulBatch

        ImplAnnulBatch(p_strIdBatch)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Annulation des exceptions dans le dispatcher pour un fichier
    ''' </summary>
    ''' <param name="p_strIdFile">ID du fichier</param>
    ''' -----------------------------------------------------------------------------
    Sub AnnulFile(p_strIdFile As String) Implements _PROCEDURE.AnnulFile

        ImplAnnulFile(p_strIdFile)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Remet ON l'envoi du lot de vir dans le dispatcher
    ''' </summary>
    ''' <param name="p_strIdBatch">ID du lot de virement</param>
    ''' -----------------------------------------------------------------------------
    Sub ReplayBatch(p_strIdBatch As String) Implements _PROCEDURE.ReplayBatch

        ImplReplayBatch(p_strIdBatch)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Modifie le statut de l'exception dans le dispatcher. Le changement de status
    ''' dans le dispatcher est effectif, si l'entité de l'utilisateur correspond
    ''' à l'mit du dispatcher
    ''' </summary>
    ''' <param name="p_strIdFile">ID du fichier</param>
    ''' <param name="p_strNewStatus">Nouveau status à inserer</param>
    ''' -----------------------------------------------------------------------------
    Sub ModifyFile(p_strIdFile As String, p_strNewStatus As String) Implements _PROCEDURE.ModifyFile

        ImplModifyFile(p_strIdFile, p_strNewStatus)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET nom de l'entité départementale
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property EntityName As String Implements _PROCEDURE.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET username
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property UserName As String Implements _PROCEDURE.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET Droit administrateur
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property AdministratingPrivilege As Boolean Implements _PROCEDURE.AdministratingPrivilege
        Set(value As Boolean)
            Administrating_Privilege = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET datasource name
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DsnFi As String Implements _PROCEDURE.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET type de DB SQL
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DsnFiType As Short Implements _PROCEDURE.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET fullusername
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property FullUserName As String Implements _PROCEDURE.FullUserName
        Set(value As String)
            FullUser_Name = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET nom du service appellant
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property ServiceName As String Implements _PROCEDURE.ServiceName
        Set(value As String)
            Service_Name = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session 
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbSessionInstructions() As String Implements _PROCEDURE.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET le time out utilise lors des acces à la database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbTO As Integer Implements _PROCEDURE.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

End Class

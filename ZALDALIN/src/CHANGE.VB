Option Explicit On

Imports Sage.fcs.client
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
<Guid("E718A98D-0138-4689-966F-5CC69001B510")>
<ProgId("ZALDALIN.CHANGE")>
Public Class CHANGE
    Inherits ImplCHANGE
    Implements _CHANGE
    Private m_strVpName As String = Nothing
    Private m_strDSN As String = Nothing

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Annulation des virements pour une sélection (méthode synchrone/asynchrone)
    ''' </summary>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour
    ''' en entrée : Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    ''' <param name="p_strTypeTrans">Type de transaction SCT / TRGT</param>
    ''' <param name="p_blnGoAsyncMode">Flag indiquant que l'on passe en mode asynchrone</param>
    ''' <param name="p_lngNbTrnAnnu">Nombre de virements annulés</param>
    ''' <param name="p_blnAsyncMode">Flag de lancement de mode asynchrone</param>
    ''' -----------------------------------------------------------------------------
    Public Function AnnulTrn(ByRef p_objValues As Object, ByVal p_strTypeTrans As String, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbTrnAnnu As Long, ByVal p_blnAsyncMode As Boolean) As String Implements _CHANGE.AnnulTrn
        Return ImplAnnulTrn(CType(p_objValues, REQUESTDATA), p_strTypeTrans, p_blnGoAsyncMode, p_lngNbTrnAnnu, p_blnAsyncMode)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Modification de masse des virements pour une sélection
    ''' </summary>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour
    ''' en entrée : Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    ''' <param name="p_strTypeTrans">Type de transaction SCT / TRGT</param>
    ''' <param name="p_blnGoAsyncMode">Flag indiquant que l'on passe en mode asynchrone</param>
    ''' <param name="p_lngNbTrnMdf">Nombre de virements modifiés</param>
    ''' <param name="p_blnAsyncMode">Flag de lancement du mode des Templates asynchrone</param>
    ''' -----------------------------------------------------------------------------
    Function MdfMasse(ByRef p_objValues As Object, ByVal p_strTypeTrans As String, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbTrnMdf As Long, ByVal p_blnAsyncMode As Boolean) As String Implements _CHANGE.MdfMasse
        Return ImplMdfMasse(CType(p_objValues, REQUESTDATA), p_strTypeTrans, p_blnGoAsyncMode, p_lngNbTrnMdf, p_blnAsyncMode)

    End Function

    Function MdfMasseRm(ByRef p_objValues As Object, ByVal p_lngIdBatch As Long, ByRef p_lngNbTrnMdf As Long) As String Implements _CHANGE.MdfMasseRm
        Return ImplMdfMasseRm(CType(p_objValues, REQUESTDATA), p_lngIdBatch, p_lngNbTrnMdf)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Validation d'un virement modifié suite à rejet
    ''' </summary>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour</param>
    ''' <param name="p_lngIdVir">ID du virement à valider</param>
    ''' <param name="p_iTypeMod">Type de modification totale ou partielle</param>
    Public Function MdfValTrn(ByRef p_objValues As Object, ByVal p_lngIdVir As Long, Optional ByVal p_iTypeMod As Short = 0) As Boolean Implements _CHANGE.MdfValTrn
        Return ImplMdfValTrn(CType(p_objValues, REQUESTDATA), p_lngIdVir, p_iTypeMod)

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des ordres de paie à modifier ou annuler
    ''' </summary>
    ''' <param name="p_strVirType">Type de virement {SCT /TARGET2}</param>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour
    ''' Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    Public Function ListPayToBeMdf(ByVal p_strVirType As String, ByRef p_objValues As Object) As String Implements _CHANGE.ListPayToBeMdf

        Return ImplListPayToBeMdf(p_strVirType, CType(p_objValues, REQUESTDATA))

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des ordres de paie à valider
    ''' </summary>
    ''' <param name="p_strVirType">Type de virement {SCT /TARGET2}</param>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour
    ''' Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    Public Function ListPayToBeVal(ByVal p_strVirType As String, ByRef p_objValues As Object) As String Implements _CHANGE.ListPayToBeVal

        Return ImplListPayToBeVal(p_strVirType, CType(p_objValues, REQUESTDATA))

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Liste des ordres de paie à autoriser
    ''' </summary>
    ''' <param name="p_strVirType">Type de virement {SCT /TARGET2}</param>
    ''' <param name="p_objValues">Objet portant les valeurs en entrée / retour
    ''' Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    Public Function ListPayToBeAut(ByVal p_strVirType As String, ByRef p_objValues As Object) As String Implements _CHANGE.ListPayToBeAut

        Return ImplListPayToBeAut(p_strVirType, CType(p_objValues, REQUESTDATA))

    End Function

    Public Function ValTrn(ByRef p_objValues As Object, ByVal p_strTypeTrans As String, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbTrn As Long, ByVal p_blnAsyncMode As Boolean) As String Implements _CHANGE.ValTrn

        Return ImplValTrn(CType(p_objValues, REQUESTDATA), p_strTypeTrans, p_blnGoAsyncMode, p_lngNbTrn, p_blnAsyncMode)


    End Function
    ''' <summary>
    ''' Autorisation des virements pour une sélection (méthode synchrone/asynchrone)
    ''' </summary>
    ''' <param name="p_objValues">Toutes les valeurs de sélection ainsi que l'entityname, le fullusername et l'acces a la base de données
    ''' </param>
    ''' <param name="p_strTypeTrans">Type de transaction SCT / TRGT</param>
    ''' <param name="p_blnGoAsyncMode">Flag indiquant que l'on passe en mode asynchrone</param>
    ''' <param name="p_lngNbTrn">Nombre de virements validés</param>
    ''' <param name="p_blnAsyncMode">Flag de lancement du mode des Templates asynchrone</param>
    Public Function AutTrn(ByRef p_objValues As Object, ByVal p_strTypeTrans As String, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbTrn As Long, ByVal p_blnAsyncMode As Boolean) As String Implements _CHANGE.AutTrn

        Return ImplAutTrn(CType(p_objValues, REQUESTDATA), p_strTypeTrans, p_blnGoAsyncMode, p_lngNbTrn, p_blnAsyncMode)

    End Function

    ''' <summary>
    ''' Set le nom de l'entity
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _CHANGE.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le username
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _CHANGE.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set le Privilege administrateur
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property AdministratingPrivilege() As Boolean Implements _CHANGE.AdministratingPrivilege
        Set(ByVal Value As Boolean)
            Administrating_Privilege = Value
        End Set
    End Property

    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _CHANGE.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le type de database SQL
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _CHANGE.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le full userame
    ''' </summary>
    Public WriteOnly Property FullUserName() As String Implements _CHANGE.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le nom du service appellant
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _CHANGE.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le time out
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _CHANGE.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    ''' <summary>
    ''' Set la dsn de l'appli
    ''' </summary>
    Public WriteOnly Property Dsn As String Implements _CHANGE.Dsn
        Set(ByVal value As String)
            Dsn_App = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbSessionInstructions() As String Implements _CHANGE.DbSessionInstructions
        Set(ByVal value As String)
            DbSession_Instructions = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Activer la génération du rapport
    ''' </summary>
    Public WriteOnly Property GenRpt() As Boolean Implements _CHANGE.GenRpt
        Set(ByVal Value As Boolean)
            Gen_Rpt = Value
        End Set
    End Property

End Class

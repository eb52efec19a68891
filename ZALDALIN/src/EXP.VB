Option Explicit On

Imports Sage.fcs.client
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
<Guid("EAF4CA07-AB76-43F6-92D2-C1031CA5E164")>
<ProgId("ZALDALIN.EXP")>
Public Class EXP
    Inherits ImplEXP
    Implements _EXP

    ''' <summary>
    '''  Génération du fichier intermédiaire avant exportation 
    ''' </summary>
    Public Sub GenIntermediateFile(ByVal p_strXmlFile As String, ByRef p_oValues As Object) Implements _EXP.GenIntermediateFile
        Call ImplGenIntermediateFile(p_strXmlFile, CType(p_oValues, REQUESTDATA))
    End Sub

    ''' <summary>
    ''' Création du modèle d'exportation
    ''' </summary>
    ''' <param name="p_strModelName">Nom du modèle d'exportation</param>
    ''' <param name="p_strDataType">Type du modèle d'exportation DF / FIL </param>
    ''' <param name="p_strTransType">Type de virement</param>
    ''' <param name="p_strListSelected">Liste des champs sélectionnés</param>
    ''' <param name="p_strDefaultModel">Modèle par défaut Y/N</param>
    Public Function CreateModel(ByVal p_strModelName As String, ByVal p_strDataType As String, ByVal p_strTransType As String, ByVal p_strListSelected As String, Optional ByVal p_strDefaultModel As String = "") As Integer Implements _EXP.CreateModel
        Return ImplCreateModel(p_strModelName, p_strDataType, p_strTransType, p_strListSelected, p_strDefaultModel)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Modification du modèle d'exportation
    ''' </summary>
    ''' <param name="p_strId">Identifiant du modèle à modifié</param>
    ''' <param name="p_strListSelected">Liste des champs sélectionnées</param>
    ''' <param name="p_strDefaultModel">Modèle par défaut Y/N</param>
    ''' -----------------------------------------------------------------------------
    Public Sub UpdateModel(ByVal p_strId As String, ByVal p_strListSelected As String, Optional ByVal p_strDefaultModel As String = "") Implements _EXP.UpdateModel
        Call ImplUpdateModel(p_strId, p_strListSelected, p_strDefaultModel)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Création du Xu - prev
    ''' </summary>
    ''' <param name="p_strXuFile">Nom du fichier Xu</param>
    ''' <param name="p_oValues">Valeurs suplémentaire à passer dans le fichier Xu</param>
    ''' -----------------------------------------------------------------------------
    Public Sub GenXuPrevFile(ByVal p_strXuFile As String, ByRef p_oValues As Object) Implements _EXP.GenXuPrevFile
        Call ImplGenXuPrevFile(p_strXuFile, CType(p_oValues, REQUESTDATA))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Transformation XSLT du fichier intermédiaire vers le fichier définitif d'export
    ''' </summary>
    ''' <param name="p_xsltFileName">Nom du fichier xslt</param>
    ''' <param name="p_xmlFileName">Nom du fichier Xml</param>
    ''' <param name="p_OutFileName">Nom du fichier de sortie</param>
    Public Function XslTransformProcess(ByVal p_xsltFileName As String, ByVal p_xmlFileName As String, ByVal p_OutFileName As String) As Boolean Implements _EXP.XslTransformProcess
        Return MyBase.XslCompiledTransformProcess(p_xsltFileName, p_xmlFileName, p_OutFileName)
    End Function

    ''' <summary>
    ''' Generation du fichier extern definitif pour les mandats domestiques
    ''' </summary>
    ''' <param name="p_strExternFile">Nom du fichier extern</param>
    ''' <param name="p_oValues">Valeurs suplémentaire à passer dans le fichier Xu</param>
    Public Sub GenMdteExternFile(ByVal p_strExternFile As String, ByRef p_oValues As Object) Implements _EXP.GenMdteExternFile
        Call ImplGenMdteExternFile(p_strExternFile, CType(p_oValues, REQUESTDATA))
    End Sub

    ''' <summary>
    ''' Set le nom de l'entity
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _EXP.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le username
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _EXP.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le full userame
    ''' </summary>
    Public WriteOnly Property FullUserName() As String Implements _EXP.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _EXP.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    Public WriteOnly Property Dsn() As String Implements _EXP.Dsn
        Set(ByVal Value As String)
            Dsn_App = Value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le nom de la function appellante
    ''' </summary>
    Public WriteOnly Property FunctionName() As String Implements _EXP.FunctionName
        Set(ByVal Value As String)
            Function_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le type de la database
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _EXP.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le time out utilise lors des acces à la database
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _EXP.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le type de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPType() As Short Implements _EXP.CPType
        Set(ByVal Value As Short)
            CP_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le nom de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPName() As String Implements _EXP.CPName
        Set(ByVal Value As String)
            CP_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbSessionInstructions() As String Implements _EXP.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le Exp_ModExpField de l'export
    ''' </summary>
    Public WriteOnly Property ExpModExpField() As String Implements _EXP.ExpModExpField
        Set(ByVal Value As String)
            Exp_ModExpField = Value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le nom du service appellant
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _EXP.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Type de l'entité (agence or départment)
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property EntityType As Short Implements _EXP.EntityType
        Set(value As Short)
            Entity_Type = value
        End Set
    End Property
End Class

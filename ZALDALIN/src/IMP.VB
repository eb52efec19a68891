Option Explicit On
Option Strict On

Imports Sage.fcs.client
Imports System.Runtime.InteropServices

''' <summary>
''' Classe de lecture et de contrôle des imports dans les containers d'imports Paymt
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
<Guid("A3AE0ED3-52C8-40DC-99C9-0935FAE32941")>
<ProgId("ZALDALIN.IMP")>
Public Class IMP
    Inherits ImplIMP
    Implements _IMP

    ''' <summary>
    ''' Transfert des enregistrements du fichier d'import XML dans la table des enregistrements importés
    ''' </summary>
    ''' <param name="p_strVirType">type de virement {VIR SCT, VIR TARGET2}</param>
    ''' <param name="p_strLevel">Comportement d'import {DEMANDEUR, PAYS}</param>
    ''' <param name="p_strXmlFile">Nom du fichier contenant les enregistrements importés</param>
    ''' <param name="p_iNbOfRecord">Nb d'enregistrements importés</param>
    Function RecordFromXmlFile(ByVal p_strVirType As String, ByVal p_strLevel As String, ByVal p_strXmlFile As String, ByRef p_iNbOfRecord As Integer) As Integer Implements _IMP.RecordFromXmlFile
        p_iNbOfRecord = 0
        Dim l_lngIdBatch As Long
        Call ImplRecordFromXmlFile(p_strVirType, p_strLevel, p_strXmlFile, p_iNbOfRecord, l_lngIdBatch)
        Return CInt(l_lngIdBatch)
    End Function

    ''' <summary>
    ''' Enrichissement des enregistrements d'un lot virement
    ''' </summary>
    ''' <param name="p_strVirType">type de virement {VIR SCT, VIR TARGET2}</param>
    ''' <param name="p_lngIdBatch">Id du lot de virements à enrichir</param>
    ''' <param name="p_strRptFileName">Nom du fichier rapport généré</param>
    Function Enrichment(ByVal p_strVirType As String, ByVal p_lngIdBatch As Long, ByVal p_strApplyModelForNocat As String, ByVal p_strModelForNocat As String, ByVal p_strForceModelValues As String, ByVal p_strApplyModel As String, ByRef p_strRptFileName As String) As Boolean Implements _IMP.Enrichment
        Return ImplEnrichment(p_strVirType, p_lngIdBatch, p_strApplyModelForNocat, p_strModelForNocat, p_strForceModelValues, p_strApplyModel, p_strRptFileName)
    End Function
    ''' <summary>
    ''' Contrôle des enregistrements pour un lot de virements et Annulation des virements rejetés  
    ''' </summary>
    ''' <param name="p_strVirType">Type de virement</param>
    ''' <param name="p_lngIdBatch">Id du lot de virement à controler</param>
    ''' <param name="p_strRptRejectFile">Nom du rapport de rejets généré</param>
    ''' <param name="p_strRptSuccessFile">Nom du rapport de succès généré</param>
    ''' <param name="p_strLevel">Ke niveau de contrôle {DEMANDEUR, PAYS, GLOBALE}</param>
    Function Check(ByVal p_strVirType As String, ByVal p_lngIdBatch As Long, ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByVal p_strLevel As String, ByVal p_strXmlRejectFile As String) As Boolean Implements _IMP.Check
        Return ImplCheck(p_strVirType, p_lngIdBatch, p_strRptRejectFile, p_strRptSuccessFile, p_strLevel, p_strXmlRejectFile)
    End Function

    ''' <summary>
    ''' Enrichissement et ouverture des listes pour les importés non enrichis
    ''' </summary>
    ''' <param name="p_strRptRejectFile">Nom du rapport de rejets généré</param>
    ''' <param name="p_strRptSuccessFile">Nom du rapport de succès généré</param>
    ''' <param name="p_strXmlFile">Nom du fichier contenant les enregistrements importés</param>
    Function Benef(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByVal p_iConvRIB As Integer, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String, Optional ByVal p_strDeductBic As String = "N", Optional ByVal p_strReplace As String = "N", Optional ByVal p_iIBANStrict As Short = 0) As Boolean Implements _IMP.Benef
        Return ImplBenef(p_strRptRejectFile, p_strRptSuccessFile, p_iConvRIB, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, p_strDeductBic, p_strReplace, p_iIBANStrict)
    End Function

    ''' <summary>
    ''' Mise à jour des bénéficiaires non enrichis à partir des informations du répertoire central 
    ''' </summary>
    ''' <param name="p_strRptRejectFile">Nom du rapport de rejets généré</param>
    ''' <param name="p_strRptSuccessFile">Nom du rapport de succès généré</param>
    ''' <param name="p_iNbOfMod">Nb de virements dont les bénéficiaires ont été mis à jour</param>
    ''' <param name="p_iNbOfRej">Nb de virements dont les bénéficiaires n'ont pas été mis à jour</param>
    ''' <param name="p_strXmlFile">Nom du fichier contenante les enregistrements importés</param>
    Function BenefFromRCD(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String) As Boolean Implements _IMP.BenefFromRCD
        Return ImplBenefFromRCD(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfMod, p_iNbOfRej, p_strXmlFile)
    End Function

    ''' <summary>
    ''' Extraction des erreurs
    ''' </summary>
    ''' <returns>Nombre de rejets</returns>
    ''' <remarks>Appelee par le Workflow</remarks>
    Function CheckErr(ByVal p_strXmlRejectFile As String) As Integer Implements _IMP.CheckErr
        Return ImplCheckErr(p_strXmlRejectFile)
    End Function

    ''' <summary>
    ''' Nom de l'entité
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _IMP.EntityName
        Set(ByVal value As String)
            Entity_Name = value
        End Set
    End Property

    ''' <summary>
    ''' SET Id du job  (Identifiant du Workflow appellant)
    ''' </summary>
    Public WriteOnly Property IdJob() As String Implements _IMP.IdJob
        Set(ByVal value As String)
            Id_Job = value
        End Set
    End Property

    ''' <summary>
    '''  Active la trace 
    ''' </summary>
    Public WriteOnly Property DebugMode() As Boolean Implements _IMP.DebugMode
        Set(ByVal value As Boolean)
            Debug = value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le UniqueName 
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _IMP.UserName
        Set(ByVal value As String)
            User_Name = value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le FullUserName 
    ''' </summary>
    Public WriteOnly Property FullUserName() As String Implements _IMP.FullUserName
        Set(ByVal value As String)
            FullUser_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe Le niveau de contrôle de vérification de la conformité des champs
    ''' </summary>
    Public WriteOnly Property SetCtrlLevel() As Integer Implements _IMP.SetCtrlLevel
        Set(ByVal value As Integer)
            If value = 1 Then SetStrictCtrl = True Else SetStrictCtrl = False
        End Set
    End Property


    ''' <summary>
    '''  Fixe la connexion à la Database fichiers
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _IMP.DsnFi
        Set(ByVal value As String)
            Dsn_Fi = value
        End Set
    End Property


    ''' <summary>
    ''' Fixe La connexion de l'Application à la database
    ''' </summary>
    Public WriteOnly Property Dsn() As String Implements _IMP.Dsn
        Set(ByVal value As String)
            Dsn_App = value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le ServiceName
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _IMP.ServiceName
        Set(ByVal value As String)
            Service_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe si le fichier de pay est généré immédiate après la constitution des lots à la suite d'un enrichissement bénéficiaire 
    ''' </summary>
    Public WriteOnly Property PaySendFilePostGeneration() As String Implements _IMP.PaySendFilePostGeneration
        Set(ByVal value As String)
            PaySendFilePostGen = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe le sens du flux traité {IN, OUT}
    ''' </summary>
    Public WriteOnly Property PayFlowMode() As String Implements _IMP.PayFlowMode
        Set(ByVal value As String)
            PayFlowMd = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe le Nom du module métier appellant {VIR SCT, VIR TARGET2}
    ''' </summary>
    Public WriteOnly Property TypeImp() As String Implements _IMP.TypeImp
        Set(ByVal value As String)
            Type_Imp = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe le fichier de de configuration d'import {VIR SCT, VIR TARGET2}
    ''' </summary>
    Public WriteOnly Property ImpConfigFile() As String Implements _IMP.ImpConfigFile
        Set(ByVal value As String)
            Imp_ConfigFile = value
        End Set
    End Property

    ''' <summary>
    ''' Fixe le ficihier de configuration de modes de paiement
    ''' </summary>
    Public WriteOnly Property ModeConfigFile() As String Implements _IMP.ModeConfigFile
        Set(ByVal value As String)
            Mode_ConfigFile = value
        End Set
    End Property

    ''' <summary>
    ''' SET le time out utilise lors des acces à la database
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _IMP.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le type de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPType() As Short Implements _IMP.CPType
        Set(ByVal Value As Short)
            CP_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le nom de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPName() As String Implements _IMP.CPName
        Set(ByVal Value As String)
            CP_Name = Value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le type de la database
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _IMP.DsnFiType
        Set(ByVal value As Short)
            Dsn_FiType = value
        End Set
    End Property

    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session database
    ''' </summary>
    Public WriteOnly Property DbSessionInstructions() As String Implements _IMP.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' <summary>
    ''' Activer la génération du rapport
    ''' </summary>
    Public WriteOnly Property GenRpt() As Boolean Implements _IMP.GenRpt
        Set(ByVal Value As Boolean)
            Gen_Rpt = Value
        End Set
    End Property

    ''' <summary>
    ''' Une fois True VGS vérifie la date de la première exécution dans la loop sinon non
    ''' </summary>
    Public WriteOnly Property CtrlDateExec As Boolean Implements _IMP.CtrlDateExec
        Set(Value As Boolean)
            SetCtrlDateExec = Value
        End Set
    End Property
    ''' <summary>
    ''' Format de fichier xml d'origine
    ''' </summary>
    Public WriteOnly Property FileOriFormat As String Implements _IMP.FileOriFormat
        Set(Value As String)
            SetFileOriFormat = Value
        End Set
    End Property

End Class

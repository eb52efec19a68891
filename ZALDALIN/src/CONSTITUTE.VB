Imports Sage.fcs.client
Imports System.Runtime.InteropServices

<Guid("732C6CFD-9684-43A4-A840-20DCFB0A135E")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("ZALDALIN.CONSTITUTE")>
Public Class CONSTITUTE
    Inherits ImplCONSTITUTE
    Implements _CONSTITUTE


    ''' <summary>
    '''  Creer une remise
    ''' </summary>
    ''' <param name="p_strTypeVir">Type : VIR SEPA/ VIR TARGET2</param>
    ''' <param name="p_lngIdbatch">ID du lot de remise</param>
    ''' <param name="p_strRptFileName">Nom du fichier de rapport de génération</param>
    ''' <returns>Etat de la creation du lot de remise</returns>
    ''' <remarks>Constitution pour virement : VIR SEPA,VIR TARGET2</remarks>
    Public Function CreateRemise(ByVal p_strTypeVir As String, ByVal p_lngIdbatch As Long, ByVal p_strRptFileName As String, ByRef p_iCompteurRemise As Integer) As Boolean Implements _CONSTITUTE.CreateRemise

        Return ImplCreateRemise(p_strTypeVir, p_lngIdbatch, p_strRptFileName, p_iCompteurRemise)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Définir la liste des remise pour la génération du fichier de pay 
    ''' </summary>
    ''' <param name="p_strTypeVir">Type : VIR SEPA/ VIR TARGET2</param>
    ''' <param name="p_lngIdbatch">ID du lot de remise</param>
    ''' <param name="p_strRptFileName">Nom du fichier de rapport de génération</param>
    ''' <param name="p_objOption">Objet portant les valeurs d'entrée suivantes:EntityName,UserName</param>
    ''' <remarks>Constitution pour virement : VIR SEPA,VIR TARGET2</remarks>
    ''' -----------------------------------------------------------------------------
    Sub AvailableRmForGen(ByVal p_strTypeVir As String, ByVal p_lngIdbatch As Long, ByVal p_strRptFileName As String, ByRef p_objOption As Object) Implements _CONSTITUTE.AvailableRmForGen
        Call ImplAvailableRmForGen(p_strTypeVir, p_lngIdbatch, p_strRptFileName, CType(p_objOption, REQUESTDATA))
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Générer le fichier pay et ranger le fichier pay dans un rép local 
    ''' </summary>
    ''' <param name="p_strTypeVir">Type : VIR SEPA/ VIR TARGET2</param>
    ''' <param name="p_blnCossBatch">Valeur pour INDIQUANT SI C'EST UN LOT COSS OU VIR</param>
    ''' <remarks>Constitution pour virement : VIR SEPA,VIR TARGET2</remarks>
    ''' -----------------------------------------------------------------------------
    Sub GeneratePayFile(ByVal p_strTypeVir As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String) Implements _CONSTITUTE.GeneratePayFile

        Call ImplGeneratePayFile(p_strTypeVir, p_blnCossBatch, p_strIdJob)

    End Sub

    ''' <summary>
    '''  Active la trace 
    ''' </summary>

    Public WriteOnly Property DebugMode() As Boolean Implements _CONSTITUTE.DebugMode
        Set(ByVal value As Boolean)
            Debug = value
        End Set
    End Property
    ''' <summary>
    '''  Fixe le EntityName
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _CONSTITUTE.EntityName
        Set(ByVal value As String)
            Entity_Name = value
        End Set
    End Property
    ''' <summary>
    '''  Fixe le UniqueName 
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _CONSTITUTE.UserName
        Set(ByVal value As String)
            User_Name = value
        End Set
    End Property
    ''' <summary>
    '''  Fixe le DsnFi
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _CONSTITUTE.DsnFi
        Set(ByVal value As String)
            Dsn_Fi = value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le FullUserName
    ''' </summary>
    Public WriteOnly Property FullUserName() As String Implements _CONSTITUTE.FullUserName
        Set(ByVal value As String)
            FullUser_Name = value
        End Set
    End Property

    ''' <summary>
    '''  Fixe le ServiceName
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _CONSTITUTE.ServiceName
        Set(ByVal value As String)
            Service_Name = value
        End Set
    End Property
    ''' <summary>
    '''  Fixe le DbType
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _CONSTITUTE.DsnFiType
        Set(ByVal value As Short)
            Dsn_FiType = value
        End Set
    End Property
    ''' <summary>
    '''  Fixe le time out utilisé lors des accès à la database
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _CONSTITUTE.DbTO
        Set(ByVal value As Integer)
            Db_To = value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session database
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public WriteOnly Property DbSessionInstructions() As String Implements _CONSTITUTE.DbSessionInstructions
        Set(ByVal value As String)
            DbSession_Instructions = value
        End Set
    End Property


    ''' <summary>
    '''  Fixe la database
    ''' </summary>
    Public WriteOnly Property Dsn() As String Implements _CONSTITUTE.Dsn
        Set(ByVal Value As String)
            Dsn_App = Value
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Activer la génération du rapport de génération des lot et massme
    ''' </summary>
    Public WriteOnly Property GenRpt() As Boolean Implements _CONSTITUTE.GenRpt
        Set(ByVal Value As Boolean)
            Gen_Rpt = Value
        End Set
    End Property

    Public WriteOnly Property Workgroup() As String Implements _CONSTITUTE.Workgroup
        Set(ByVal Value As String)
            Work_Group = Value
        End Set
    End Property
End Class

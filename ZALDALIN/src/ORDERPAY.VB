Option Explicit On

Imports Sage.fcs.client
Imports ADODB
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
<Guid("1A3D4E97-3C3B-4407-9AEF-561345D295BB")>
<ProgId("ZALDALIN.ORDERPAY")>
Public Class ORDERPAY
    Inherits ImplORDERPAY
    Implements _ORDERPAY


    ''' <summary>
    ''' Retourne la liste des ordres de pay non Vir d'un demandeur
    ''' </summary>
    Function LstApplicant(ByVal p_strCurPage As String, ByVal p_strPageSize As String) As String Implements _ORDERPAY.LstApplicant
        Return ImplLstApplicant(p_strCurPage, p_strPageSize, Nothing)
    End Function

    ''' <summary>
    ''' Retourne la liste des categories
    ''' </summary>
    Function LstCat() As String Implements _ORDERPAY.LstCat
        Return ImplLstCat()
    End Function

    Public Function LstDefCatRule(ByVal p_strCatName As String, ByVal p_strDefType As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _ORDERPAY.LstDefCatRule
        Return ImplLstDefCatRule(p_strCatName, p_strDefType, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    Public Sub CreaDefRule(ByRef p_objValues As Object, ByVal p_strDefType As String) Implements _ORDERPAY.CreaDefRule
        Call ImplCreaDefRule(CType(p_objValues, REQUESTDATA), p_strDefType)
    End Sub

    Public Function MdfValDefRule(ByRef p_objValues As Object, ByVal p_lngIdDef As Long) As Boolean Implements _ORDERPAY.MdfValDefRule
        Return ImplMdfValDefRule(CType(p_objValues, REQUESTDATA), p_lngIdDef)
    End Function

    Public Sub DelDefRule(ByRef p_objValues As Object) Implements _ORDERPAY.DelDefRule
        Call ImplDelDefRule(CType(p_objValues, REQUESTDATA))
    End Sub

    Function LstCatAccess(ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _ORDERPAY.LstCatAccess
        Return ImplLstCatAccess(p_strEntity, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    Sub SetCatAccess(ByVal p_strEntity As String, ByRef p_objValues As Object) Implements _ORDERPAY.SetCatAccess
        Call ImplSetCatAccess(p_strEntity, CType(p_objValues, REQUESTDATA))
    End Sub

    Public Function GetSelectPage(ByRef p_objValues As Object) As String Implements _ORDERPAY.GetSelectPage
        Return ImplGetSelectPage(CType(p_objValues, REQUESTDATA))
    End Function

    Public Function CreateOrderPay(ByRef p_objValues As Object, ByVal p_strFileData As String) As String Implements _ORDERPAY.CreateOrderPay
        Return ImplCreateOrderPay(CType(p_objValues, REQUESTDATA), p_strFileData)
    End Function

    Public Function DisplayOrderPay(ByVal p_strIdVir As String, ByVal p_strFileData As String) As String Implements _ORDERPAY.DisplayOrderPay
        Return ImplDisplayOrderPay(p_strIdVir, p_strFileData)
    End Function

    Public Function MdfOrderPay(ByRef p_objValues As Object, ByVal p_strFileData As String) As String Implements _ORDERPAY.MdfOrderPay
        Return ImplMdfOrderPay(CType(p_objValues, REQUESTDATA), p_strFileData)

    End Function

    Public Sub AvailableOpForCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String) Implements _ORDERPAY.AvailableOpForCp
        Call ImplAvailableOpForCp(p_lngIdBatch, p_strRptFileName)
    End Sub

    Public Sub GetOpFromFiToCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String) Implements _ORDERPAY.GetOpFromFiToCp
        Call ImplGetOpFromFiToCp(p_lngIdBatch, p_strRptFileName)
    End Sub

    Public Sub TranslatOpToVir(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String, ByVal p_iType As Short) Implements _ORDERPAY.TranslatOpToVir
        Call ImplTranslatOpToVir(p_lngIdBatch, p_strRptFileName, p_iType)
    End Sub

    Public Sub AvailOpManuCp(ByVal p_strCpEntityName As String, ByVal p_strCpVuname As String) Implements _ORDERPAY.AvailOpManuCp
        Call ImplAvailOpManuCp(p_strCpEntityName, p_strCpVuname)
    End Sub

    ''' <summary>
    ''' Set le nom de l'entity
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _ORDERPAY.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Set le username
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _ORDERPAY.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _ORDERPAY.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    ''' <summary>
    ''' Set le type de database SQL
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _ORDERPAY.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property
    ''' <summary>
    ''' Set le full userame
    ''' </summary>
    Public WriteOnly Property FullUserName() As String Implements _ORDERPAY.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le full nom de l'entity
    ''' </summary>
    Public WriteOnly Property FullEntityName() As String Implements _ORDERPAY.FullEntityName
        Set(ByVal Value As String)
            FullEntity_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Set le nom du service appellant
    ''' </summary>
    Public WriteOnly Property ServiceName() As String Implements _ORDERPAY.ServiceName
        Set(ByVal Value As String)
            Service_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Retourne le nom du département
    ''' </summary>
    Public ReadOnly Property CPEntityName(ByVal p_strEntity As String) As String Implements _ORDERPAY.CPEntityName
        Get
            Return ImplCPEntityName(p_strEntity, Nothing)
        End Get
    End Property
    ''' <summary>
    ''' Retourne le nom complet du département
    ''' </summary>
    Public ReadOnly Property CPFullEntityName(ByVal p_strEntity As String) As String Implements _ORDERPAY.CPFullEntityName
        Get
            Return ImplCPFullEntityName(p_strEntity, Nothing)
        End Get
    End Property
    ''' <summary>
    ''' SET le nom de la function webService appellante
    ''' </summary>
    Public WriteOnly Property FunctionName() As String Implements _ORDERPAY.FunctionName
        Set(ByVal Value As String)
            Function_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le type de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPType() As Short Implements _ORDERPAY.CPType
        Set(ByVal Value As Short)
            CP_Type = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le nom de la duree utilisee dans l'archivage
    ''' </summary>
    Public WriteOnly Property CPName() As String Implements _ORDERPAY.CPName
        Set(ByVal Value As String)
            CP_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' SET les instructions utilisees lors d'une ouverture de session database
    ''' </summary>
    Public WriteOnly Property DbSessionInstructions() As String Implements _ORDERPAY.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    ''' <summary>
    ''' SET le time out utilisé lors des accès à la database
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _ORDERPAY.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    ''' <summary>
    ''' Active le mode generation de rapport
    ''' </summary>
    Public WriteOnly Property GenRpt() As Boolean Implements _ORDERPAY.GenRpt
        Set(ByVal Value As Boolean)
            Gen_Rpt = Value
        End Set
    End Property

End Class

Option Explicit On

Imports Sage.fcs.client
Imports ADODB
Imports System.EnterpriseServices
Imports System.Runtime.InteropServices
Imports DTCOMMONPAY.COMMON
Imports DTCOMMONPAY.MESSAGE
Imports SevenZip

<ClassInterface(ClassInterfaceType.None)>
<Guid("1BBD4165-AF8B-48B0-80BB-F2C0AEB6B60A")>
<ProgId("ZALDALIN.PARAMETERS")>
Public Class PARAM
    Inherits ImplPARAM
    Implements _PARAM

    Public Function LstBaseUrl(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String Implements _PARAM.LstBaseUrl
        Return ImplLstBaseUrl(p_strCurrentPage, p_strPageSize)
    End Function

    Public Sub CreaBaseUrl(ByRef p_oValues As Object) Implements _PARAM.CreaBaseUrl
        Call ImplCreaBaseUrl(CType(p_oValues, REQUESTDATA))
    End Sub

    Public Function DelBaseUrl(ByRef p_oValues As Object) As Boolean Implements _PARAM.DelBaseUrl
        Return ImplDelBaseUrl(CType(p_oValues, REQUESTDATA))
    End Function

    Public WriteOnly Property DbTO() As Integer Implements _PARAM.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions() As String Implements _PARAM.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property

    Public WriteOnly Property EntityType() As Short Implements _PARAM.EntityType
        Set(ByVal value As Short)
            Entity_Type = value
        End Set
    End Property
    ''' <summary>
    ''' Type de la base SQL
    ''' </summary>
    Public WriteOnly Property DsnFiType() As Short Implements _PARAM.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property
    ''' <summary>
    ''' Set le full nom de l'entity
    ''' </summary>
    Public WriteOnly Property FullEntityName() As String Implements _PARAM.FullEntityName
        Set(ByVal Value As String)
            FullEntity_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le nom de l'entity
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _PARAM.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property
    ''' <summary>
    ''' Set la datasource name
    ''' </summary>
    Public WriteOnly Property DsnFi() As String Implements _PARAM.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    ''' <summary>
    ''' Set le username
    ''' </summary>
    Public WriteOnly Property UserName() As String Implements _PARAM.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

End Class

' Exposes purge operations to COM clients as a thin facade: each public method forwards its
' arguments to the matching Impl method inherited from ImplAPPURGE and returns that result,
' unchanged or converted. Callers configure the object through write-only properties that store
' values into inherited fields, where the inherited code can reach them on later calls to the same
' instance. Methods that receive an Object cast it to REQUESTDATA first, so passing any other
' object type fails before any forwarding happens.
Imports SC = Sage.fcs.client
Imports ADODB
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed Guid is the COM class ID and the ProgId is the name used for late-bound creation, so
''' changing either breaks registered clients. ClassInterfaceType.None means no class interface is
''' generated, and COM clients reach members only through the implemented interfaces such as
''' _APPURGE.
''' </summary>
<Guid("867C2E1E-F421-4D01-8574-4D8C12344ECD")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ZALDALIN.APPURGE")> _
Public Class APPURGE
    Inherits ImplAPPURGE
    Implements _APPURGE

#Region "Declaration des variables"


#End Region

#Region "Methode Public"
    ''' <summary>
    ''' DirectCast throws InvalidCastException unless p_arrValues is a REQUESTDATA or derived
    ''' instance. A Nothing argument passes the cast and reaches ImplChgStatusPurge as Nothing.
    ''' ByRef comes from the COM signature, and the reference is never reassigned here.
    ''' </summary>
    Public Function ChgStatusPurge(ByRef p_arrValues As Object, ByVal p_iStatus As Integer) As Boolean Implements _APPURGE.ChgStatusPurge
        Dim l_objVal As REQUESTDATA
        l_objVal = DirectCast(p_arrValues, REQUESTDATA)
        Return (ImplChgStatusPurge(l_objVal, p_iStatus))
    End Function

    ''' <summary>
    ''' Paging and reference-count arguments arrive as strings and are forwarded untouched; omitted
    ''' optional arguments reach the Impl method as empty strings.
    ''' </summary>
    Public Function LstPurge(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _APPURGE.LstPurge
        Return (ImplLstPurge(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll))
    End Function

    Public Function ViewPurge(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String Implements _APPURGE.ViewPurge
        Return (ImplViewPurge(p_strCmd, p_strIdAp))
    End Function


    Public Function CreatePurge(ByRef p_arrValues As Object) As Integer Implements _APPURGE.CreatePurge
        Dim l_objVal As REQUESTDATA
        l_objVal = DirectCast(p_arrValues, REQUESTDATA)
        ' CInt converts whatever ImplCreatePurge returns to Integer, so a value that cannot
        ' convert or lies outside Integer range throws rather than being truncated.
        Return (CInt(ImplCreatePurge(l_objVal)))
    End Function

    Public Function ModPurge(ByRef p_arrValues As Object) As Boolean Implements _APPURGE.ModPurge
        Dim l_objVal As REQUESTDATA
        l_objVal = DirectCast(p_arrValues, REQUESTDATA)
        ' For a numeric result, CBool maps zero to False and any other value to True.
        Return (CBool(ImplModPurge(l_objVal)))
    End Function

    Public Function DelPurge(ByRef p_arrValues As Object) As Boolean Implements _APPURGE.DelPurge
        Dim l_objVal As REQUESTDATA
        l_objVal = DirectCast(p_arrValues, REQUESTDATA)
        Return (CBool(ImplDelPurge(l_objVal)))
    End Function

#End Region

#Region "Property Public"
    ''' <summary>
    ''' Write-only as declared in _APPURGE: clients can set these values but never read them back.
    ''' Each setter stores into an inherited field without validation.
    ''' </summary>
    Public WriteOnly Property EntityName() As String Implements _APPURGE.EntityName
        Set(ByVal Value As String)
            Entity_Name = Value
        End Set
    End Property

    Public WriteOnly Property UserName() As String Implements _APPURGE.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property

    Public WriteOnly Property DsnFi() As String Implements _APPURGE.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored unchanged in Db_To, so zero or negative values are passed on exactly as given.
    ''' </summary>
    Public WriteOnly Property DbTO() As Integer Implements _APPURGE.DbTO
        Set(ByVal Value As Integer)
            Db_To = Value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions() As String Implements _APPURGE.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property


#End Region

End Class

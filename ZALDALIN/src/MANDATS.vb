' Exposes mandate management to COM clients: listing, history, viewing, creating, changing,
' deleting, status changes, bulk modification, import and migration. Methods that take a request
' object receive it as Object and cast it to REQUESTDATA before forwarding to the inherited
' Impl... method, so a value of another type fails with InvalidCastException here. Import and
' migration share one base method and differ only in the Boolean flag passed last. Write-only
' properties store entity, user, connection, timeout, privilege and report settings in inherited
' fields.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

'************************************************************************************
'*'Classe public exposée aux clients
'************************************************************************************
<ProgId("ZALDALIN.MANDATS"),
ClassInterface(ClassInterfaceType.None),
Guid("40549EE0-707C-470E-ACEF-A38955E359E9")>
Public Class MANDATS
    Inherits ImplMANDATS
    Implements _MANDATS

    ' Liste de mandats
    Public Function LstMandats(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "", Optional ByVal p_strWhere As String = "") As String Implements _MANDATS.LstMandats
        ' The three reference-count strings and the where text are optional, default to empty
        ' strings and are passed on as such. How empty values are treated is decided by the base
        ' method.
        Return ImplLstMandats(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strWhere)
    End Function
    ' Historique d'un mandat
    Public Function HstMandats(ByVal p_strIdMandat As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String Implements _MANDATS.HstMandats
        ' Takes the same optional reference-count strings as LstMandats but no where filter, with
        ' the mandate identifier passed first.
        Return ImplHstMandats(p_strIdMandat, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function
    ' Consulter un mandat
    Public Function ViewMandat(ByVal p_strCmd As String, ByVal p_strIdMandat As String, ByRef p_oValues As Object) As String Implements _MANDATS.ViewMandat
        ' CType on Nothing yields Nothing, so a missing request object reaches the base method as
        ' Nothing rather than failing here; an object of another type throws.
        Return ImplViewMandat(p_strCmd, p_strIdMandat, CType(p_oValues, REQUESTDATA))
    End Function
    ' Créer un mandat
    Public Sub CreateMandat(ByRef p_oValues As Object) Implements _MANDATS.CreateMandat
        ImplCreateMandat(CType(p_oValues, REQUESTDATA))
    End Sub

    ' Modifier un mandat
    Public Function ModMandat(ByRef p_oValues As Object) As Boolean Implements _MANDATS.ModMandat
        ' Returns the base method's Boolean; p_oValues is declared ByRef but is not reassigned
        ' here.
        Return ImplModMandat(CType(p_oValues, REQUESTDATA))
    End Function
    ' Supprimer un mandat
    Public Function DelMandat(ByRef p_oValues As Object) As Boolean Implements _MANDATS.DelMandat
        Return ImplDelMandat(CType(p_oValues, REQUESTDATA))
    End Function
    ' Change de status d'un mandat
    Public Function ChgStatusMandat(ByRef p_oValues As Object, ByVal p_iStatus As Integer) As Boolean Implements _MANDATS.ChgStatusMandat
        ' The new status is passed on as an Integer unchanged; which values are accepted is
        ' decided by the base method.
        Return ImplChgStatusMandat(CType(p_oValues, REQUESTDATA), p_iStatus)
    End Function

    ' Importation des mandats
    Public Function ImportMandate(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String) As Boolean Implements _MANDATS.ImportMandate
        ' False as the last argument selects the import path of ImplImportMandate, while
        ' MigrateMandate calls the same method with True. The three counters are ByRef so the base
        ' method can hand success, modified and rejected counts back to the caller.
        Return ImplImportMandate(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, False)
    End Function
    ''' <summary>
    ''' p_blnGoAsyncMode and p_lngNbMandatMdf are ByRef, so the base method may update them for the
    ''' caller, while p_blnAsyncMode is a plain input. The returned string comes straight from
    ''' ImplMdfMasse.
    ''' </summary>
    Public Function MdfMasse(ByRef p_objValues As Object, ByRef p_blnGoAsyncMode As Boolean, ByRef p_lngNbMandatMdf As Long, ByVal p_blnAsyncMode As Boolean) As String Implements _MANDATS.MdfMasse
        Return ImplMdfMasse(CType(p_objValues, REQUESTDATA), p_blnGoAsyncMode, p_lngNbMandatMdf, p_blnAsyncMode)
    End Function
    ' Supprimer un mandat 
    Public Sub SuppMandat(ByVal p_strIdMandat As String) Implements _MANDATS.SuppMandat
        ' Takes only the identifier string, unlike DelMandat, which takes a request object and
        ' returns a Boolean. This Sub reports nothing back.
        ImplSuppMandat(p_strIdMandat)
    End Sub
    ' Lister les transactions d'un mandat
    Public Function ListTrn(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdMdte As String) As String Implements _MANDATS.ListTrn
        ' The paging values and the mandate identifier are forwarded as strings without parsing.
        Return ImplListTrn(p_strCurrentPage, p_strPageSize, p_strIdMdte)
    End Function
    ' Migration des mandats vers le nouveau modèle d'échanges
    Public Function MigrateMandate(ByVal p_strRptRejectFile As String, ByVal p_strRptSuccessFile As String, ByRef p_iNbOfSucc As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, ByVal p_strXmlFile As String) As Boolean Implements _MANDATS.MigrateMandate
        ' Same call as ImportMandate except for the final True, which is the only thing separating
        ' migration from import at this level.
        Return ImplImportMandate(p_strRptRejectFile, p_strRptSuccessFile, p_iNbOfSucc, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, True)
    End Function

    ' Messagerie
    Public WriteOnly Property EntityName As String Implements _MANDATS.EntityName
        Set(ByVal value As String)
            Entity_Name = value
        End Set
    End Property
    Public WriteOnly Property FullEntityName As String Implements _MANDATS.FullEntityName
        Set(ByVal value As String)
            FullEntity_Name = value
        End Set
    End Property

    ' Security

    Public WriteOnly Property UserName As String Implements _MANDATS.UserName
        Set(ByVal value As String)
            User_Name = value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements _MANDATS.DsnFi
        Set(ByVal value As String)
            Dsn_Fi = value
        End Set
    End Property
    Public WriteOnly Property FullUserName As String Implements _MANDATS.FullUserName
        Set(ByVal value As String)
            FullUser_Name = value
        End Set
    End Property
    ' --- Timeout
    Public WriteOnly Property DbTO As Integer Implements _MANDATS.DbTO
        Set(ByVal value As Integer)
            Db_To = value
        End Set
    End Property
    Public WriteOnly Property DbSessionInstructions As String Implements _MANDATS.DbSessionInstructions
        Set(ByVal value As String)
            DbSession_Instructions = value
        End Set
    End Property
    ''' <summary>
    ''' Boolean settings such as the validating privilege and report generation are stored as given.
    ''' This class sets no default, so an unset one keeps whatever the inherited field holds.
    ''' </summary>
    Public WriteOnly Property ValidatingPrivilege As Boolean Implements _MANDATS.ValidatingPrivilege
        Set(ByVal value As Boolean)
            Validating_Privilege = value
        End Set
    End Property
    Public WriteOnly Property DsnFiType As Short Implements _MANDATS.DsnFiType
        Set(ByVal value As Short)
            Dsn_FiType = value
        End Set
    End Property
    Public WriteOnly Property GenRpt As Boolean Implements _MANDATS.GenRpt
        Set(ByVal value As Boolean)
            Gen_Rpt = value
        End Set
    End Property

End Class

Imports System.Runtime.InteropServices

''' <summary>
''' COM wrapper over ImplBeneficiary. Only LstBenef checks its arguments before forwarding; every
''' other method passes its arguments straight to the inherited Impl method, with Object values cast
''' to REQUESTDATA.
''' </summary>
<Guid("24D2A2B3-B326-46C6-8E77-3737D620F1BF"), ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.BENEFICIARY")> Public Class BENEFICIARY
    Inherits ImplBeneficiary
    Implements _BENEFICIARY

    Public Function LstBenefAccess(p_strEntity As String, p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "", Optional p_NbRefAll As String = "", Optional p_strGrp As String = "") As String Implements _BENEFICIARY.LstBenefAccess
        ' The four optional filters default to empty strings and are forwarded in the order they
        ' are declared.
        Return ImplLstBenefAccess(p_strEntity, p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll, p_strGrp)
    End Function

    Public Sub SetBenefAccess(p_strEntity As String, ByRef p_objValues As Object) Implements _BENEFICIARY.SetBenefAccess
        ' p_objValues must be a REQUESTDATA or Nothing, otherwise the cast throws
        ' InvalidCastException; the same holds in SetCreaBenefOption and SetBenefUsrAccess.
        ImplSetBenefAccess(p_strEntity, CType(p_objValues, REQUESTDATA))
    End Sub

    Public Sub SetCreaBenefOption(p_strEntity As String, ByRef p_objValues As Object) Implements _BENEFICIARY.SetCreaBenefOption
        ImplSetCreaBenefOption(p_strEntity, CType(p_objValues, REQUESTDATA))
    End Sub

    Public Function LstUsrCreaBenef(p_strCurrentPage As String, p_strPageSize As String, Optional p_strNbRef As String = "", Optional p_strNbRefRmv As String = "", Optional p_NbRefAll As String = "") As String Implements _BENEFICIARY.LstUsrCreaBenef
        Return ImplLstUsrCreaBenef(p_strCurrentPage, p_strPageSize, p_strNbRef, p_strNbRefRmv, p_NbRefAll)
    End Function

    Public Sub SetBenefUsrAccess(ByRef p_objValues As Object) Implements _BENEFICIARY.SetBenefUsrAccess
        ImplSetBenefUsrAccess(CType(p_objValues, REQUESTDATA))
    End Sub

    Public Function LstElmntBenef(p_strElmntName As String, p_strElmntValStartBy As String, p_strCurrentPage As String, p_strPageSize As String) As String Implements ZALDALIN._BENEFICIARY.LstElmntBenef
        Return ImplLstElmntBenef(p_strElmntName, p_strElmntValStartBy, p_strCurrentPage, p_strPageSize)
    End Function

    Public Function LstBenefExclu(p_strCurrentPage As String, p_strPageSize As String, p_strWhere As String) As String Implements _BENEFICIARY.LstBenefExclu
        Return ImplLstBenefExclu(p_strCurrentPage, p_strPageSize, p_strWhere)
    End Function

    Public Function LstBenef(p_strCurrentPage As String, p_strPageSize As String, p_strWhere As String, p_strOrderBy As String) As String Implements _BENEFICIARY.LstBenef
        ' The page number must be all digits or empty: 12 and "" fit the pattern, while -1 and "
        ' 3" do not. What happens on a mismatch is decided by CtrlParam.
        Me.CtrlParam(p_strCurrentPage, "^[\d]+$|^$")
        Me.CtrlParam(p_strPageSize, "^[\d]+$|^$")
        ' Nothing is turned into "" only for the check, where the ^$ branch accepts it; the
        ' original value, possibly Nothing, still goes to ImplLstBenef. Any non-empty clause
        ' containing a semicolon, such as a=1;b=2, fails the pattern.
        Me.CtrlParam(If((p_strWhere Is Nothing), "", p_strWhere), "^[^;]+$|^$")
        ' Accepts an empty string, or one run of word characters followed by a single space and
        ' lowercase desc or asc, such as NAME desc. Under default case-sensitive matching, NAME
        ' DESC, NAME  asc and NAME desc, ID asc do not match.
        Me.CtrlParam(p_strOrderBy, "^[\w]+ desc$|^[\w]+ asc$|^$")

        Return ImplLstBenef(p_strCurrentPage, p_strPageSize, p_strWhere, p_strOrderBy)
    End Function
    Public Sub CreateBenef(p_strXml As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_blnFourEyes As Boolean) Implements _BENEFICIARY.CreateBenef
        ' The three counters are passed as the caller's variables, so counts that ImplCreateBenef
        ' sets through ByRef parameters come back to the caller. p_blnFourEyes is forwarded
        ' unchanged; UpdateBenef and ImportBenef follow the same pattern.
        ImplCreateBenef(p_strXml, p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_blnFourEyes)
    End Sub
    Public Sub UpdateBenef(p_strXml As String, ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_blnFourEyes As Boolean) Implements _BENEFICIARY.UpdateBenef
        ImplUpdateBenef(p_strXml, p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_blnFourEyes)
    End Sub
    Public Sub DeleteBenef(p_strXml As String, p_blnFourEyes As Boolean) Implements _BENEFICIARY.DeleteBenef
        ImplDeleteBenef(p_strXml, p_blnFourEyes)
    End Sub
    Public Function AllInfoBenef(p_strBenefCode As String) As String Implements _BENEFICIARY.AllInfoBenef
        Return ImplAllInfoBenef(p_strBenefCode)
    End Function
    Public Sub MoveListBenef(p_strXml As String, p_strTypeList As String, p_blnFourEyes As Boolean) Implements _BENEFICIARY.MoveListBenef
        ImplMoveListBenef(p_strXml, p_strTypeList, p_blnFourEyes)
    End Sub
    Public Sub ImportBenef(ByRef p_iNbOfCrea As Integer, ByRef p_iNbOfMod As Integer, ByRef p_iNbOfRej As Integer, p_strXmlFile As String, p_blnFourEyes As Boolean) Implements ZALDALIN._BENEFICIARY.ImportBenef
        ' The argument order differs from CreateBenef: here the counters come before the file
        ' argument.
        ImplImportBenef(p_iNbOfCrea, p_iNbOfMod, p_iNbOfRej, p_strXmlFile, p_blnFourEyes)
    End Sub

    Public WriteOnly Property EntityName As String Implements _BENEFICIARY.EntityName
        Set(value As String)
            Entity_Name = value
        End Set
    End Property

    Public WriteOnly Property DsnFi As String Implements _BENEFICIARY.DsnFi
        Set(value As String)
            Dsn_Fi = value
        End Set
    End Property

    Public WriteOnly Property UserName As String Implements _BENEFICIARY.UserName
        Set(value As String)
            User_Name = value
        End Set
    End Property

    Public WriteOnly Property DbTO As Integer Implements _BENEFICIARY.DbTO
        Set(value As Integer)
            Db_To = value
        End Set
    End Property

    Public WriteOnly Property DbSessionInstructions As String Implements _BENEFICIARY.DbSessionInstructions
        Set(value As String)
            DbSession_Instructions = value
        End Set
    End Property

    Public WriteOnly Property DsnFiType As Short Implements _BENEFICIARY.DsnFiType
        Set(value As Short)
            Dsn_FiType = value
        End Set
    End Property

    ''' <summary>
    ''' FullUser_Name is set only through this write-only property; as with the others, clients
    ''' cannot read it back.
    ''' </summary>
    Public WriteOnly Property FullUserName As String Implements _BENEFICIARY.FullUserName
        Set(value As String)
            FullUser_Name = value
        End Set
    End Property
End Class

' Holds the settings for an import run and reads the beneficiary rejection mode from the database.
' The constructor clears the batch and format strings, creates ten empty hashtables, sets both
' beneficiary-ask modes to 2 and records the creation time. Callers then adjust options through
' write-only properties, which only store their value in fields of the base class. m_GetModeRej
' uses a command supplied by the caller to read MODREJBENEF for this entity from OPT_IMPORT1.
Option Strict Off
Option Explicit On
Imports DTSCOMMONPAY
Imports System.Data.SqlClient
Imports System.Linq
Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

    Public Sub New()
        m_strBatchAppOri = ""
        m_strBatchDesc = ""
        m_strFileOriFormat = ""
        ' Each hashtable starts empty with an initial capacity of 10 and grows as entries are
        ' added.
        m_HashTrnCat = New System.Collections.Hashtable(10)
        m_HashRmCat = New System.Collections.Hashtable(10)
        m_HashIsCtrlCat = New System.Collections.Hashtable(10)
        m_HashIsCtrlBk = New System.Collections.Hashtable(10)
        m_HashIsCtrlProf = New System.Collections.Hashtable(10)
        m_HashIsCtrlDon = New System.Collections.Hashtable(10)
        m_HashIsCtrlPayeRes = New System.Collections.Hashtable(10)
        m_HashIsCtrlPaye = New System.Collections.Hashtable(10)
        m_HashIsCtrlAg = New System.Collections.Hashtable(10)
        m_HashIsCtrlCreaMajBenef = New System.Collections.Hashtable(10)
        m_IsAskedBenefModeStrict = 2
        m_IsAskedBenefModeGest = 2
        m_objDateTime = Nothing
        ' The instance keeps the moment it was constructed.
        m_objDateTime = Now
    End Sub

    Public WriteOnly Property SetIsAskedBenefModeGest() As Short
        Set(value As Short)
            m_IsAskedBenefModeGest = value
        End Set
    End Property

    Public WriteOnly Property SetUpdateBenefFromWhiteList() As Short
        Set(value As Short)
            m_iUpdateBenefFromWhiteList = value
        End Set
    End Property

    Public WriteOnly Property SetUpdateBenefFromMdtheque() As Short
        Set(value As Short)
            m_iCanUpdateBenefFromMdtheque = value
        End Set
    End Property


    Public WriteOnly Property SetCreateBenefValidFromMdtheque() As Short
        Set(value As Short)
            m_iCreateBenefValidFromMdtheque = value
        End Set
    End Property

    Public WriteOnly Property SetCreateBenefFromMdtheque() As Short
        Set(value As Short)
            m_iCanCreateBenefFromMdtheque = value
        End Set
    End Property

    Public WriteOnly Property SetCtrlDateExec() As Boolean
        Set(value As Boolean)
            m_blnCtrlDateExec = value
        End Set
    End Property

    Public WriteOnly Property SetStrictCtrl() As Boolean
        Set(value As Boolean)
            m_blnStrictCtrl = value
        End Set
    End Property

    Public WriteOnly Property SetDeductBic() As Short
        Set(value As Short)
            m_iDeductBic = value
        End Set
    End Property

    Public WriteOnly Property SetCtrlDublicateTrn() As Boolean
        Set(value As Boolean)
            m_blnCtrlDublicateTrn = value
        End Set
    End Property

    Public WriteOnly Property SetFileOriFormat() As String
        Set(value As String)
            m_strFileOriFormat = value
        End Set
    End Property
  
    ''' <summary>
    ''' Returns the MODREJBENEF of the first OPT_IMPORT1 row whose VPNAME equals Entity_Name, or 0
    ''' if no row matches.
    ''' </summary>
    Private Function m_GetModeRej(ByRef p_oCmd As ADODB.Command) As Integer
        Dim iResult As Integer
        Dim oRs As ADODB.Recordset = Nothing
        Dim m_Sql As New System.Text.StringBuilder("", 256)
        Try

            m_Sql.Append("SELECT MODREJBENEF from OPT_IMPORT1 where VPNAME = '")
            ' Single quotes are doubled so a quote in the entity name stays inside the SQL string
            ' literal.
            m_Sql.Append(Replace(Me.Entity_Name, "'", "''"))
            m_Sql.Append("'")
            p_oCmd.CommandText = m_Sql.ToString()
            oRs = p_oCmd.Execute(m_Sql.ToString)

            If (Not (oRs.EOF)) Then
                ' CInt on a DBNull value throws, so a NULL column ends up in the error path below
                ' rather than returning 0.
                iResult = CInt(oRs.Fields.Item("MODREJBENEF").Value)

            Else
                iResult = 0

            End If
            oRs.Close()
            oRs = Nothing
        Catch oExcep As Exception
            m_Sql = Nothing
            FreeDbContext(oRs, Nothing, Nothing, 0)
            ' Only the first failure attaches the stack trace, wrapped in an HTML comment. The
            ' WriteStackTrace flag then stays set, so later failures report only code 14002 and
            ' the message.
            If (Not WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[14002]" & oExcep.Message & "<!--" & oExcep.StackTrace & "-->")
            Else
                RaiseComException("[14002]" & oExcep.Message)
            End If
        End Try
        Return iResult
    End Function

End Class
'--- End of File -------------------------------------------------------------

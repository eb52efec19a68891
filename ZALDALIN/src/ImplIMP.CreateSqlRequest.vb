Imports System.Text

Partial Public Class ImplIMP

#Region "Variables membres"
    ' Lot en cours d'import:
    Private m_strBatchAppOri As String
    Private m_strBatchDesc As String
    Private m_strFileOriFormat As String

    ' Caches des controles (cle : code controle, valeur : resultat):
    Private m_HashTrnCat As Hashtable
    Private m_HashRmCat As Hashtable
    Private m_HashIsCtrlCat As Hashtable
    Private m_HashIsCtrlBk As Hashtable
    Private m_HashIsCtrlProf As Hashtable
    Private m_HashIsCtrlDon As Hashtable
    Private m_HashIsCtrlPayeRes As Hashtable
    Private m_HashIsCtrlPaye As Hashtable
    Private m_HashIsCtrlAg As Hashtable
    Private m_HashIsCtrlCreaMajBenef As Hashtable

    ' Regles de gestion des tiers (2 = pas encore lues en base):
    Private m_IsAskedBenefModeStrict As Integer
    Private m_IsAskedBenefModeGest As Integer
    Private m_iUpdateBenefFromWhiteList As Short
    Private m_iCanUpdateBenefFromMdtheque As Short
    Private m_iCanCreateBenefFromMdtheque As Short
    Private m_iCreateBenefValidFromMdtheque As Short
    Private m_iCanUpdateBenefFromRCD As Short

    ' Options de controle:
    Private m_blnCtrlDateExec As Boolean
    Private m_blnStrictCtrl As Boolean
    Private m_iDeductBic As Short
    Private m_blnCtrlDublicateTrn As Boolean
    Private m_iBicCtrl As Short
    Private m_iCtrlCombiBicIban As Short
    Private m_iCtrlIdBankCpteBenef As Short
    Private m_iIBANStrict As Short
    Private m_iImpBenefReplaceMode As Short
    Private m_IsCheckRmLevel As Boolean

    ' Horodatage des lignes creees (une seconde de plus par ligne):
    Private m_objDateTime As Date
#End Region

#Region "Methodes privees"
    ''' <summary>
    ''' Builds the column part of a referential row from p_oHashValue (types in p_oHashType,
    ''' STRING when absent). For "UPDATE", p_strSQLKeys receives "COL=value,..." without the
    ''' columns listed in p_strExcluded (",COL1,COL2,") and without empty values, so that a file
    ''' does not blank out what the referential holds; otherwise p_strSQLKeys receives the column
    ''' list and p_strSQLValues the value list of an INSERT, every column included.
    ''' </summary>
    Private Sub m_CreateSqlRequest(ByRef p_oHashValue As Hashtable, ByRef p_oHashType As Hashtable, ByRef p_strSQLKeys As StringBuilder, ByRef p_strSQLValues As StringBuilder, ByVal p_strStatus As String, ByVal p_strExcluded As String)
        Dim l_blnUpdate As Boolean = (String.Compare(p_strStatus, "UPDATE") = 0)
        Dim l_strValue As String
        Dim l_strType As String

        p_strSQLKeys.Remove(0, p_strSQLKeys.Length)
        p_strSQLValues.Remove(0, p_strSQLValues.Length)

        For Each l_objEntry As DictionaryEntry In p_oHashValue
            Dim l_strKey As String = l_objEntry.Key.ToString()
            l_strValue = If(l_objEntry.Value Is Nothing OrElse IsDBNull(l_objEntry.Value), "", l_objEntry.Value.ToString())
            l_strType = If(p_oHashType IsNot Nothing AndAlso p_oHashType.ContainsKey(l_strKey), p_oHashType(l_strKey).ToString(), "STRING")

            If l_blnUpdate Then
                If (Not String.IsNullOrEmpty(p_strExcluded) AndAlso p_strExcluded.Contains("," & l_strKey & ",")) OrElse String.IsNullOrEmpty(l_strValue) Then
                    Continue For
                End If
                FormatValue(l_strValue, l_strType)
                If p_strSQLKeys.Length > 0 Then p_strSQLKeys.Append(",")
                p_strSQLKeys.Append(l_strKey) : p_strSQLKeys.Append("=") : p_strSQLKeys.Append(l_strValue)
            Else
                If String.IsNullOrEmpty(l_strValue) AndAlso String.Compare(l_strType, "STRING") <> 0 Then
                    l_strValue = "NULL"
                Else
                    FormatValue(l_strValue, l_strType)
                End If
                If p_strSQLKeys.Length > 0 Then
                    p_strSQLKeys.Append(",")
                    p_strSQLValues.Append(",")
                End If
                p_strSQLKeys.Append(l_strKey)
                p_strSQLValues.Append(l_strValue)
            End If
        Next
    End Sub
#End Region

End Class

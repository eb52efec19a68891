''' <summary>
''' Messages of the errors the import and the procedures raise, and the answers of the
''' beneficiary management rules (DTSPAYGESTION_REGLE).
''' </summary>
Public Module Constantes

#Region "Messages d'erreur"
    Public Const ERROR1 As String = "[ERROR1] There is no data to process."
    Public Const ERROR2 As String = "[ERROR2] There is no payment to process."
    Public Const ERROR3 As String = "[ERROR3] This field cannot be given at remittance level."
    Public Const ERROR5 As String = "[ERROR5] The local account cannot be read from the IBAN, code "
    Public Const ERROR6 As String = "[ERROR6] The message identifier or the account number is missing."
    Public Const ERROR1_RM_LEVEL As String = "[ERROR1_RM_LEVEL] The transaction category does not exist."
    Public Const ERROR2_RM_LEVEL As String = "[ERROR2_RM_LEVEL] Invalid value at remittance level."
    Public Const ERROR1_TRM_LEVEL As String = "[ERROR1_TRM_LEVEL] Invalid value at transaction level."
    Public Const ERROR2_TRM_LEVEL As String = "[ERROR2_TRM_LEVEL] The mandate is missing at transaction level."
    Public Const _4EYES_ERROR_MSG_ As String = "[4EYES] The four-eyes rule forbids this action to this user."
#End Region

#Region "Regles de gestion des tiers"
    Public Const MUCORESPONSE_NO As Integer = 0
    Public Const MUCORESPONSE_YES As Integer = 1
    ' Regle par defaut : le tiers du paiement est repris (validation en une etape).
    Public Const PAYMENTMERGETIERS As Integer = 1
#End Region

End Module

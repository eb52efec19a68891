' Checks and translates one incoming-payment field at a time. The caller passes the field's XML
' path, its value by reference, an ADODB command and a level code. The path is matched by
' substring against a fixed series of checks, and the first match decides how the value is
' rewritten in place, usually from a text label to a numeric code. The result is True only when
' the general type is not "FT". Errors are passed to RaiseComException with a "[1007]" prefix, and
' the shared WriteStackTrace flag decides whether the stack trace is added.
Imports ADODB.Command
Imports ADODB.CursorLocationEnum
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports ADODB.ConnectModeEnum
Imports ADODB.ParameterDirectionEnum
Imports ADODB.CommandTypeEnum
Imports ADODB.DataTypeEnum
Imports DTSCOMMONPAY
Imports System.Data.SqlClient

Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region " Control Methods "

    ''' CONTROLE [ET TRAITEMENT] DU PAIEMENT ENTRANT
    Private Function m_CtrlI_vts(ByVal p_strXmlPath As String, ByRef p_strValue As String, ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean
        ' Branches are tested in order with case-sensitive Contains, so a path is handled by the
        ' first fragment it includes. A path that matches none reaches the final Else and keeps
        ' its value.
        Try
            'PROCESSING (type)
            If p_strXmlPath.Contains("general/type") Then
                ' String.Compare here is case-sensitive, so only the exact value "FT" is accepted.
                ' Values such as "ft" or " FT" are rewritten to "0" and make the function return
                ' True; no other branch does.
                If String.Compare(p_strValue, "FT") <> 0 Then
                    p_strValue = "0" 'TMT - unauthorized type
                    Return True
                Else
                    p_strValue = "1" 'paiement entrant
                    Return False
                End If
            ElseIf p_strXmlPath.Contains("general/transaction_category") Then
                'CETOP_CAT_NOTEXIST
                If Not m_TestCatSerie(TypeTransaction.VTS, p_strLevel, p_oCmd, p_strValue) Then
                    ' Reached only when m_TestCatSerie, given the command and the value, rejects
                    ' the category for the VTS type at this level. The level picks the error: "RM"
                    ' gives one code, and every other level, including empty, gives the other.
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL) ' voir p.68.ppt !!!
                    End If
                End If
                Return False
            ElseIf p_strXmlPath.Contains("transfer/userreference") Then
                'COMPLETE_REF
                If String.IsNullOrWhiteSpace(p_strValue) Then p_strValue = m_GetRmRef("1") 'GECAR
            ElseIf p_strXmlPath.Contains("transfer/amount_expression") Then
                ' Values are upper-cased before matching, so labels match regardless of case. A
                ' Nothing value makes ToString throw, and the Catch below handles that. Example:
                ' "Debited Account Currency" becomes "0", and an unknown label such as "EUR"
                ' becomes "10000".
                Select Case (p_strValue.ToString.ToUpper())
                    Case "TRANSFERT CURRENCY" : p_strValue = "1" 'BCEAO - MONTANT EN DEVISE VIREMENT
                    Case "DEBITED ACCOUNT CURRENCY" : p_strValue = "0" 'BCEAO - MONTANT EN DEVISE COMPTE DEBITE
                    ' Unlike the later label fields, an empty amount expression is not kept empty.
                    ' It defaults to "1", the same code as a transfer-currency amount.
                    Case "" : p_strValue = "1" 'BCEAO
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "PAYOR" : p_strValue = "1" 'BCEAO DONNEUR D'ORDRE
                    Case "PAYEE" : p_strValue = "2" 'BCEAO BENEFICIAIRE
                    Case "SHARED" : p_strValue = "3" 'BCEAO PARTAGE
                    ' An empty value matches this case and stays empty, the same rule the other
                    ' label mappings below use. Only non-empty unknown labels become "10000".
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/payment_mode") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "STANDARD" : p_strValue = "1" 'BCEAO VIREMENT
                    Case "CHECK PAYOR BANK" : p_strValue = "2" 'BCEAO CHEQUE BANCAIRE BANQUE DU DONNEUR D ORDRE
                    Case "CHECK PAYEE BANK" : p_strValue = "3" 'BCEAO CHEQUE BANCAIRE BANQUE DU BENEFICIAIRE
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/finality") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "STANDARD" : p_strValue = "0" 'BCEAO PAIEMENT
                    Case "SECURITIES" : p_strValue = "25" 'BCEAO TITRES
                    Case "FOREIGN EXCHANGE" : p_strValue = "26" 'BCEAO FOREIGN EXCHANGE
                    Case "INTC" : p_strValue = "34" 'BCEAO INTERNATIONAL TRADE CREDIT
                    Case "CASH" : p_strValue = "30" 'BCEAO ESPECES
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Stocking_place") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "COUNTRY" : p_strValue = "0" 'BCEAO SUR LE TERRITOIRE
                    Case "ABROAD" : p_strValue = "1" 'BCEAO A L ETRANGER
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Selling_place") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "COUNTRY" : p_strValue = "0" 'BCEAO SUR LE TERRITOIRE
                    Case "ABROAD" : p_strValue = "1" 'BCEAO A L ETRANGER
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Type_of_action") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "CAPITAL" : p_strValue = "0" 'BCEAO CAPITAUX
                    Case "SERVICES" : p_strValue = "1" 'BCEAO SERVICES
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("instructions/to_beneficiary/notice_mode") Then
                Select Case (p_strValue.ToString.ToUpper())
                    Case "PHON" : p_strValue = "1" 'BCEAO TÉLÉPHONE
                    Case "FAX" : p_strValue = "2" 'BCEAO FAX
                    Case "TELEX" : p_strValue = "3" 'BCEAO TÉLEX
                    Case "SWIFT" : p_strValue = "4" 'BCEAO SWIFT
                    Case "OTHER" : p_strValue = "5" 'BCEAO AUTRE
                    Case ""
                    Case Else : p_strValue = "10000" 'TMT
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("instructions/net_settlement") Then
                ''compensation
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                ' For this and the following flag fields, only a null or empty value is defaulted
                ' to "0". Whitespace or any other text passes through unchanged.
                Return False
            ElseIf p_strXmlPath.Contains("instructions/rtgs") Then
                ''rtgs
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                Return False
            ElseIf p_strXmlPath.Contains("instructions/intra_company") Then
                ''intra_company
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                Return False
            ElseIf p_strXmlPath.Contains("instructions/priority") Then
                ''priority
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                Return False
            ElseIf p_strXmlPath.Contains("declaration/direct_declaration") Then
                ''direct_declaration
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                Return False
            ElseIf p_strXmlPath.Contains("transfer/invoices_nb") Then
                ''invoices_nb
                If String.IsNullOrEmpty(p_strValue) Then p_strValue = "0"
                Return False
            Else
                ' The userreference branch fills an empty or whitespace-only reference from
                ' m_GetRmRef("1"). It has no Return of its own, so it also ends with the
                ' function's default Boolean value, False.
                Return False
            End If

        Catch ex As Exception
            ' WriteStackTrace is not reset here. Only the first exception handled while it is
            ' False carries the stack trace, wrapped in <!-- --> so it reads as a markup comment;
            ' later exceptions carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[1007]" & ex.Message)
            End If
        End Try
    End Function

#End Region

End Class

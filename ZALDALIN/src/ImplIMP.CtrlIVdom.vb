' Rewrites one imported field value in place according to which XML path fragment the path
' contains. Most branches turn a keyword into a numeric code string; flag fields get a default of
' "0", an empty user reference gets a generated one, and the hold address becomes a ready-made SQL
' value pair. The category branch only validates, through m_TestCatSerie with the credit type
' constant, and raises a level-specific error when that check fails. The return value is True only
' for a "general/type" value other than "DO". Any exception is re-raised as a COM exception tagged
' [1008].
Imports ADODB
Imports System.Security.Cryptography
Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE
    ''' <summary>
    ''' p_strValue is both input and output, and callers read the converted text from it after the
    ''' call. p_oCmd and p_strLevel are used only by the transaction_category branch. Branches that
    ''' never assign the function name, such as userreference and direct_declaration, return the
    ''' Boolean default, False.
    ''' </summary>
    Private Function m_CtrlI_vdom(ByVal p_strXmlPath As String, ByRef p_strValue As String, ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean
        Try
            ' Paths are matched by substring and tested in order, so the first fragment found
            ' wins. Any longer path that contains a fragment is handled the same way.
            If p_strXmlPath.Contains("general/type") Then
                ' String.Compare here is case-sensitive, so only exact "DO" becomes "2" and
                ' returns False. "do", any other text, or Nothing becomes "0" and returns True.
                If String.Compare(p_strValue, "DO") <> 0 Then
                    p_strValue = "0"
                    m_CtrlI_vdom = True
                Else
                    p_strValue = "2"
                    m_CtrlI_vdom = False
                End If
            ElseIf p_strXmlPath.Contains("general/transaction_category") Then
                ' The value is checked, not converted, and it stays unchanged whatever the result.
                If m_TestCatSerie(CST_PAYTRN_TYPE_CREDIT, p_strLevel, p_oCmd, p_strValue) = False Then
                    ' Level "RM" raises ERROR2_RM_LEVEL; every other level, including empty,
                    ' raises ERROR1_TRM_LEVEL.
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("transfer/userreference") Then
                ' A value made only of spaces counts as missing and is replaced by a generated
                ' reference.
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("2")
                End If
            ElseIf p_strXmlPath.Contains("transfer/payment_mode") Then
                ' ToUpper makes the match case-insensitive, so "check_be1" becomes "5". A Nothing
                ' value throws at this call and ends up in the Catch as a [1008] error.
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "1"
                    Case "CHECK"
                        p_strValue = "4"
                    Case "CHECK_BE1"
                        p_strValue = "5"
                    Case "CHECK_BE2"
                        p_strValue = "6"
                    Case "CHECK_BE3"
                        p_strValue = "7"
                    Case "CHECK_BE4"
                        p_strValue = "8"
                    Case "POSTASSIGNATION_BE1"
                        p_strValue = "9"
                    Case "POSTASSIGNATION_BE2"
                        p_strValue = "10"
                    Case "POSTASSIGNATION_BE3"
                        p_strValue = "11"
                    Case "POSTASSIGNATION_BE4"
                        p_strValue = "12"
                    Case "HOLD"
                        p_strValue = "13"
                    ' An empty value matches this empty case and stays empty, so an absent field
                    ' is not marked as unrecognised.
                    Case ""
                    Case Else
                        ' "10000" stands for any value not in the table. For example, "WIRE"
                        ' becomes "10000" and the code that reads p_strValue receives it.
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "PAYOR"
                        p_strValue = "1"
                    Case "PAYEE"
                        p_strValue = "2"
                    Case "SHARED"
                        p_strValue = "3"
                    ' Code 4 is not produced by this table.
                    Case "SLEV"
                        p_strValue = "5"
                    Case ""
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("transfer/finality") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "0"
                    Case "SALARY"
                        p_strValue = "1"
                    Case "SUPPLIER"
                        p_strValue = "2"
                    ' "SUPP" is an alias and gets the same code as "SUPPLIER".
                    Case "SUPP"
                        p_strValue = "2"
                    Case "PENSION"
                        p_strValue = "3"
                    Case "WATER"
                        p_strValue = "4"
                    Case "GAS"
                        p_strValue = "5"
                    Case "ELECTRICITY"
                        p_strValue = "6"
                    Case "GAS/ELECTRICITY"
                        p_strValue = "7"
                    Case "PHONE"
                        p_strValue = "8"
                    Case "TELEX"
                        p_strValue = "9"
                    Case "RENT"
                        p_strValue = "10"
                    Case "OTHERS"
                        p_strValue = "11"
                    Case "FAMILY_ALLOWANCE"
                        p_strValue = "12"
                    Case "SUBSTITUTE_INCOME"
                        p_strValue = "13"
                    Case "AUTHORITIES_PAYMENT"
                        p_strValue = "14"
                    Case "SOCIAL_MINISTRY1"
                        p_strValue = "15"
                    Case "SOCIAL_MINISTRY2"
                        p_strValue = "16"
                    Case "EXPENSE_ACCOUNT"
                        p_strValue = "17"
                    Case "REIMB_ELECTRICITY"
                        p_strValue = "18"
                    Case "REIMB_VTA"
                        p_strValue = "19"
                    Case "HOUSE_INCOME"
                        p_strValue = "20"
                    Case "EXCHANGE_TRANSACTION"
                        p_strValue = "21"
                    Case "GOODS_PURCHASE"
                        p_strValue = "22"
                    Case "CAPITAL_RETIREMENT"
                        p_strValue = "23"
                    Case "SERVICES_PURCHASE"
                        p_strValue = "24"
                    ' The codes jump from 24 to 30, so 25 to 29 are never produced by this table.
                    Case "CASH"
                        p_strValue = "30"
                    Case "CORT"
                        p_strValue = "31"
                    Case "DIVI"
                        p_strValue = "32"
                    Case "HEDG"
                        p_strValue = "33"
                    Case "INTC"
                        p_strValue = "34"
                    Case "INTE"
                        p_strValue = "35"
                    Case "LOAN"
                        p_strValue = "36"
                    Case "SECU"
                        p_strValue = "37"
                    Case "SSBE"
                        p_strValue = "38"
                    Case "TAXS"
                        p_strValue = "39"
                    Case "TRAD"
                        p_strValue = "40"
                    Case "VATX"
                        p_strValue = "41"
                    Case "WHLD"
                        p_strValue = "42"
                    Case ""
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("transfer/invoices_nb") Then
                ' This branch and the four flag branches below work the same way: empty becomes
                ' "0", and any other value passes through unchanged and unchecked.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/net_settlement") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/rtgs") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/intra_company") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/priority") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/to_beneficiary/notice_mode") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "PHON"
                        p_strValue = "1"
                    Case "FAX"
                        p_strValue = "2"
                    Case "TELEX"
                        p_strValue = "3"
                    Case "SWIFT"
                        p_strValue = "4"
                    Case "OTHER"
                        p_strValue = "5"
                    Case ""
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("instructions/to_beneficiary_bank/notice_mode") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "PHON"
                        p_strValue = "1"
                    Case "FAX"
                        p_strValue = "2"
                    Case "TELEX"
                        p_strValue = "3"
                    Case "SWIFT"
                        p_strValue = "4"
                    Case "OTHER"
                        p_strValue = "5"
                    Case ""
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False

            ElseIf p_strXmlPath.Contains("declaration/direct_declaration") Then
                ' Empty becomes "0", but this branch never sets the return value, so it returns
                ' False by default.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If


            ElseIf p_strXmlPath.Contains("payee/identification/other_identifier_type") Then
                Select Case p_strValue.ToString.ToUpper
                    ' Here an empty value becomes "0" rather than staying empty. Unknown values
                    ' still become "10000".
                    Case ""
                        p_strValue = "0"
                    Case "BE"
                        p_strValue = "1"
                    Case "DUNS"
                        p_strValue = "2"
                    Case "GB"
                        p_strValue = "3"
                    Case "ISO"
                        p_strValue = "4"
                    Case "SIREN"
                        p_strValue = "5"
                    Case "ZZZ"
                        p_strValue = "6"
                    Case "NIF"
                        p_strValue = "7"
                    Case "ABA"
                        p_strValue = "8"
                    Case "CHIPS"
                        p_strValue = "9"
                    Case "CHAPS"
                        p_strValue = "10"
                    Case "OTHER"
                        p_strValue = "11"
                    Case "SIA"
                        p_strValue = "15"
                    Case "ABI"
                        p_strValue = "16"
                    Case "MATRICOLA"
                        p_strValue = "17"
                    Case "CODFISCALE"
                        p_strValue = "18"
                    Case "CODCLIENTE"
                        p_strValue = "19"
                    Case "CODFORNITORE"
                        p_strValue = "20"
                    Case "BEI"
                        p_strValue = "35"
                    Case "IBEI"
                        p_strValue = "36"
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("payee/payee_bank/other_identifier_type") Then
                Select Case p_strValue.ToString.ToUpper
                    Case ""
                        p_strValue = "0"
                    Case "BE"
                        p_strValue = "1"
                    Case "DUNS"
                        p_strValue = "2"
                    Case "GB"
                        p_strValue = "3"
                    Case "ISO"
                        p_strValue = "4"
                    Case "SIREN"
                        p_strValue = "5"
                    Case "ZZZ"
                        p_strValue = "6"
                    Case "NIF"
                        p_strValue = "7"
                    Case "ABA"
                        p_strValue = "8"
                    Case "CHIPS"
                        p_strValue = "9"
                    Case "CHAPS"
                        p_strValue = "10"
                    Case "OTHER"
                        p_strValue = "11"
                    ' Codes 12 to 14 and 21 to 34 appear only in the payee-bank table. The same
                    ' keyword sent under payee/identification becomes "10000".
                    Case "BLZCODE"
                        p_strValue = "12"
                    Case "SORTCODE"
                        p_strValue = "13"
                    Case "NUMCLEARING"
                        p_strValue = "14"
                    Case "SIA"
                        p_strValue = "15"
                    Case "ABI"
                        p_strValue = "16"
                    Case "MATRICOLA"
                        p_strValue = "17"
                    Case "CODFISCALE"
                        p_strValue = "18"
                    Case "CODCLIENTE"
                        p_strValue = "19"
                    Case "CODFORNITORE"
                        p_strValue = "20"
                    Case "NIE"
                        p_strValue = "21"
                    Case "FEDWIRE"
                        p_strValue = "22"
                    Case "CODBKFR"
                        p_strValue = "23"
                    Case "NUMCLEARINGSE"
                        p_strValue = "24"
                    Case "CODBKIT"
                        p_strValue = "25"
                    Case "CODBKNO"
                        p_strValue = "26"
                    Case "CODBKFI"
                        p_strValue = "27"
                    Case "CODBKDK"
                        p_strValue = "28"
                    Case "BLZCODEAT"
                        p_strValue = "29"
                    Case "CODBKNL"
                        p_strValue = "30"
                    Case "CODBKPT"
                        p_strValue = "31"
                    Case "NUMCLEARINGPT"
                        p_strValue = "32"
                    Case "CODBKES"
                        p_strValue = "33"
                    Case "CODBKCN"
                        p_strValue = "34"
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("payment_advice/mode") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "EDI"
                        p_strValue = "1"
                    Case "EMAIL"
                        p_strValue = "2"
                    Case "FAX"
                        p_strValue = "3"
                    Case "POST"
                        p_strValue = "4"
                    Case "URI"
                        p_strValue = "5"
                    ' This table has no "10000" marker: unknown and empty values both become "0".
                    Case Else
                        p_strValue = "0"
                End Select
                m_CtrlI_vdom = False
            ElseIf p_strXmlPath.Contains("payment_advice/hold_information/address") Then
                Dim strAddress1 As String
                Dim strAddress2 As String
                ' An empty value stays empty instead of becoming SQL text.
                If Not String.IsNullOrEmpty(p_strValue) Then
                    ' The address is split into two SQL literals at 70 characters. A 40-character
                    ' address gives N'...',null, and a 100-character one gives the first 70
                    ' characters and the last 30.
                    If p_strValue.Length < 70 Then
                        ' Substring(0, Length) is the whole string. Single quotes are doubled so
                        ' the text stays inside the N'' literal, e.g. O'Brien becomes O''Brien.
                        strAddress1 = p_strValue.Substring(0, p_strValue.Length).Replace("'", "''")
                        p_strValue = "N'" + strAddress1 + "',null"
                    Else
                        ' Quotes are doubled after cutting, so a part can grow past 70 characters
                        ' once quotes are escaped. An address of exactly 70 characters takes this
                        ' branch and gives an empty second literal, N''.
                        strAddress1 = p_strValue.Substring(0, 70).Replace("'", "''")
                        strAddress2 = p_strValue.Substring(70).Replace("'", "''")
                        p_strValue = "N'" + strAddress1 + "',N'" + strAddress2 + "'"
                    End If
                End If
                m_CtrlI_vdom = False

            ElseIf p_strXmlPath.Contains("instructions/submission_code") Then
                ' Same default rule as the flag fields above: empty becomes "0" and anything else
                ' is kept.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                m_CtrlI_vdom = False

            ElseIf p_strXmlPath.Contains("declaration/vat_status") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "INCLUDED"
                        p_strValue = "1"
                    Case "NONAPP"
                        p_strValue = "2"
                    Case "PAIDSEP"
                        p_strValue = "3"
                    ' Keys such as "0INC" and "10INC" are compared as text after ToUpper, so
                    ' "10inc" gives "5".
                    Case "0INC"
                        p_strValue = "4"
                    Case "10INC"
                        p_strValue = "5"
                    Case "18INC"
                        p_strValue = "6"
                    Case ""
                    Case Else
                        p_strValue = "10000"
                End Select
                m_CtrlI_vdom = False
            Else
                m_CtrlI_vdom = False
            End If
        Catch objException As Exception
            ' WriteStackTrace is set before raising and is not reset here. The first failure
            ' includes the stack trace inside <!-- --> after the message, and later failures carry
            ' only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[1008]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[1008]" & objException.Message)
            End If
        End Try
    End Function

End Class

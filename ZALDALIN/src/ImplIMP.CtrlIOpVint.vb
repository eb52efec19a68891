' Translates single XML field values for two transfer kinds into the codes a caller stores,
' rewriting p_strValue in place through ByRef. Each method picks a branch by testing whether the
' XML path contains a known fragment, checked top to bottom so the first matching fragment wins,
' and then maps keywords to numeric codes, fills defaults or builds SQL literals. Both methods
' return True only from the general/type branch when the value is not the expected type keyword,
' and every other branch returns False. Errors go through RaiseComException with a method-specific
' prefix, and the shared WriteStackTrace flag lets only the first caught exception carry the stack
' trace.
Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' Handles the OP kind: the type code "7" written for a matching general/type is the same code
    ''' passed to m_TestCatSerie and m_GetRmRef below.
    ''' </summary>
    Private Function m_CtrlI_op(ByVal p_strXmlPath As String, ByRef p_strValue As String, ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean
        Try
            ' An "RM" level is sent to RaiseComException with ERROR3 before any path is examined.
            If String.Compare(p_strLevel, "RM") = 0 Then RaiseComException(ERROR3)

            ' The branches are tested in order, so a path that contains general/type is handled
            ' here even if it also contains a later fragment.
            If p_strXmlPath.Contains("general/type") Then
                ' String.Compare is case-sensitive here, so "op" or a Nothing value does not equal
                ' "OP" and yields "0" with True; only exact "OP" becomes "7" with False.
                If String.Compare(p_strValue, "OP") <> 0 Then
                    p_strValue = "0"
                    Return True
                Else
                    p_strValue = "7"
                    Return False
                End If

            End If

            If p_strXmlPath.Contains("general/transaction_category") Then
                ' When m_TestCatSerie rejects the category, the error depends on the level:
                ' ERROR2_RM_LEVEL for "RM", ERROR1_TRM_LEVEL for any other level.
                If Not m_TestCatSerie(7, p_strLevel, p_oCmd, p_strValue) Then
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                Return False
            End If

            If p_strXmlPath.Contains("transfer/userreference") Then
                ' A blank or whitespace-only reference is replaced by one from m_GetRmRef, and a
                ' supplied reference is kept; this branch has no Return of its own and falls
                ' through to the final Return False.
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("7")
                End If
            ElseIf p_strXmlPath.Contains("transfer/invoices_nb") Then
                ' Nothing or empty defaults to "0", while a whitespace-only count is kept as
                ' given.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False

            End If
            Return False

        Catch ex As Exception
            ' The first caught exception sets the shared flag and appends the stack trace inside
            ' an XML comment marker; later ones send only the [1008] code and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1008]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1008]" + ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same structure as m_CtrlI_op for the IN kind with type code "3", but with no level check at
    ''' entry and with many more keyword-to-code paths.
    ''' </summary>
    Private Function m_CtrlI_vint(ByVal p_strXmlPath As String, ByRef p_strValue As String, ByRef p_oCmd As ADODB.Command, ByVal p_strLevel As String) As Boolean
        Try
            If p_strXmlPath.Contains("general/type") Then
                ' The comparison is case-sensitive: only exact "IN" gives "3" with False, and
                ' anything else, Nothing included, gives "0" with True.
                If String.Compare(p_strValue, "IN") <> 0 Then
                    p_strValue = "0"
                    Return True
                Else
                    p_strValue = "3"
                    Return False
                End If

            End If

            If p_strXmlPath.Contains("general/transaction_category") Then
                If Not m_TestCatSerie(TypeTransaction.VIRINTERNAL, p_strLevel, p_oCmd, p_strValue) Then
                    If String.Compare(p_strLevel, "RM") = 0 Then
                        RaiseComException(ERROR2_RM_LEVEL)
                    Else
                        RaiseComException(ERROR1_TRM_LEVEL)
                    End If
                End If
                Return False
            End If

            If p_strXmlPath.Contains("transfer/userreference") Then
                If String.IsNullOrWhiteSpace(p_strValue) Then
                    p_strValue = m_GetRmRef("3")
                End If
            ElseIf p_strXmlPath.Contains("transfer/amount_expression") Then
                ' ToUpper makes the match case-insensitive, e.g. "Debited Account Currency"
                ' becomes "0". Empty defaults to "1" like the transfer-currency keyword, and
                ' unrecognized text becomes "10000". A Nothing value throws at ToString and is
                ' reported through the Catch with [1012].
                Select Case p_strValue.ToString.ToUpper
                    Case "TRANSFERT CURRENCY"
                        p_strValue = "1"
                    Case "DEBITED ACCOUNT CURRENCY"
                        p_strValue = "0"
                    Case ""
                        p_strValue = "1"
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/finality") Then
                ' Finality keywords map to "1", "3", "11" and "30" through "44", with "SUPPLIER"
                ' and "SUPP" both giving "44". Unlike amount_expression, an empty value is left
                ' empty rather than defaulted, and unknown text becomes "10000".
                Select Case p_strValue.ToString.ToUpper
                    Case "SALARY"
                        p_strValue = "1"
                    Case "PENSION"
                        p_strValue = "3"
                    Case "OTHERS"
                        p_strValue = "11"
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
                    Case "GOVT"
                        p_strValue = "43"
                    Case "SUPPLIER", "SUPP"
                        p_strValue = "44"

                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/fees_imputation") Then
                ' Known fee keywords map to "1", "2", "3" or "5", empty stays empty, and other
                ' text becomes "10000".
                Select Case p_strValue.ToString.ToUpper
                    Case "PAYOR"
                        p_strValue = "1"
                    Case "PAYEE"
                        p_strValue = "2"
                    Case "SHARED"
                        p_strValue = "3"
                    Case "SLEV"
                        p_strValue = "5"
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("transfer/payment_mode") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "STANDARD"
                        p_strValue = "1"
                    Case "CHECK PAYOR BANK"
                        p_strValue = "2"
                    Case "CHECK PAYEE BANK"
                        p_strValue = "3"
                    Case "HOLD"
                        p_strValue = "13"
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("instructions/to_beneficiary/notice_mode") Then
                ' The beneficiary and beneficiary-bank notice modes use the same mapping; the bank
                ' path does not contain "to_beneficiary/notice_mode", so each path reaches its own
                ' branch.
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
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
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
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Stocking_place") Then
                ' The stocking and selling place paths share the COUNTRY to "0", ABROAD to "1"
                ' mapping, with empty left empty.
                Select Case p_strValue.ToString.ToUpper
                    Case "COUNTRY"
                        p_strValue = "0"
                    Case "ABROAD"
                        p_strValue = "1"
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Selling_place") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "COUNTRY"
                        p_strValue = "0"
                    Case "ABROAD"
                        p_strValue = "1"
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("declaration/Type_of_action") Then
                Select Case p_strValue.ToString.ToUpper
                    Case "CAPITAL"
                        p_strValue = "0"
                    Case "SERVICES"
                        p_strValue = "1"
                    Case "" 'in childoptioncompo
                    Case Else
                        p_strValue = "10000"
                End Select
                Return False
            ElseIf p_strXmlPath.Contains("payment_advice/mode") Then
                ' Here Case Else also catches the empty string, so empty and unknown modes both
                ' become "0" instead of "10000".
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
                    Case Else
                        p_strValue = "0" 'in childoptioncompo
                End Select
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If

                Return False
            ElseIf p_strXmlPath.Contains("payment_advice/hold_information/address") Then
                If Not String.IsNullOrEmpty(p_strValue) Then
                    ' The address is split at 70 characters into two N-prefixed SQL literals, and
                    ' single quotes are doubled after the split so the cut counts original
                    ' characters. A 75-character address gives N'first 70',N'last 5'; a shorter
                    ' one gives the text and null; exactly 70 takes the else branch with an empty
                    ' second literal N''. Empty or Nothing is left untouched.
                    If p_strValue.Length < 70 Then
                        p_strValue = "N'" & p_strValue.Substring(0, p_strValue.Length).Replace("'", "''") & "',null"
                    Else
                        p_strValue = "N'" & p_strValue.Substring(0, 70).Replace("'", "''") & "',N'" & p_strValue.Substring(70).Replace("'", "''") & "'"
                    End If
                End If
                Return False
            ElseIf p_strXmlPath.Contains("instructions/net_settlement") Then
                ' This flag path and the ones after it turn Nothing or empty into "0" and keep any
                ' supplied value.
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("instructions/rtgs") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("instructions/intra_company") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("instructions/priority") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("declaration/direct_declaration") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            ElseIf p_strXmlPath.Contains("transfer/invoices_nb") Then
                If String.IsNullOrEmpty(p_strValue) Then
                    p_strValue = "0"
                End If
                Return False
            End If
            ' Paths matching no fragment, and the userreference path after its reference fill, end
            ' here with the value otherwise unchanged.
            Return False

        Catch ex As Exception
            ' [1012] separates this method's errors from the [1008] of m_CtrlI_op, and because the
            ' flag is shared, a stack trace already sent from either method is left out here.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1012]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1012]" + ex.Message)
            End If
        End Try
    End Function


End Class

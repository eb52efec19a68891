Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region "Suffix"

    ''' <summary>
    ''' Fills the suffix value table for the ordering-customer side of a payment from the XML
    ''' navigator. The table's current size picks one of two modes. If it is empty, every key is
    ''' added and each key's column type ("STRING" or "INTEGER") is recorded in p_oHashSuffixType.
    ''' If it already holds entries, only the values read from the XML and TYPETRANS are refreshed,
    ''' so CODEAGENCE and VPNAME keep whatever the table already holds. Both modes then rewrite
    ''' IDCAT and check the suffix fields. Errors are reported with the prefix [20032].
    ''' </summary>
    Private Sub m_GetSuffixOrderingValue(ByRef p_oHashSuffixValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashSuffixType As Hashtable, ByVal p_strVirType As String)
        ' VTS is the fallback. Any p_strVirType outside the six listed codes keeps it.
        ' String.Compare is case-sensitive here, so "VTS" or "Prelev" also end up as VTS.
        Dim shtTypeTrans As Short = TypeTransaction.VTS

        Try
            If String.Compare(p_strVirType, "vts") = 0 Then
                shtTypeTrans = TypeTransaction.VTS
            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                shtTypeTrans = TypeTransaction.VIRDOM
            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                shtTypeTrans = TypeTransaction.VIRINTERNAL
            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                shtTypeTrans = TypeTransaction.VIRCOMMERCE
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                shtTypeTrans = TypeTransaction.CHK
            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                shtTypeTrans = TypeTransaction.COR
            End If

            ' A non-empty table means refresh mode, which reuses the keys and types built by an
            ' earlier call on the same tables.
            If p_oHashSuffixValue.Count > 0 Then
                ' Assigning through the indexer replaces the value, or adds the key if it is
                ' absent, so refresh mode never fails on a duplicate key.
                p_oHashSuffixValue("TYPETRANS") = shtTypeTrans
                MyBase.SetTagValue(p_oHashSuffixValue, "BANQUE", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "ENTITE", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "IDCAT", "//payment_list/payment/general/transaction_category", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_TYPE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_suffixtype", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_NAME", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_senderid", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "CONTRACT_NUMBER", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_contratnb", p_objXmlDoc, True)

                ' Only "prelev" takes the account from the payor's local account identifier. Every
                ' other code reads debited_account.
                If String.Compare(p_strVirType, "prelev") = 0 Then
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, True)
                Else
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/debited_account", p_objXmlDoc, True)
                End If

            Else

                MyBase.SetTagValue(p_oHashSuffixValue, "BANQUE", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, False)
                ' Hashtable.Add throws if the key already exists. Build mode therefore needs
                ' p_oHashSuffixType to lack all these keys, otherwise the Catch reports the
                ' failure with [20032].
                p_oHashSuffixType.Add("BANQUE", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "ENTITE", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, False)
                p_oHashSuffixType.Add("ENTITE", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "IDCAT", "//payment_list/payment/general/transaction_category", p_objXmlDoc, False)
                p_oHashSuffixType.Add("IDCAT", "INTEGER")

                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_TYPE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_suffixtype", p_objXmlDoc, False)
                p_oHashSuffixType.Add("SUFFIX_TYPE", "INTEGER")
                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_NAME", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_senderid", p_objXmlDoc, False)
                p_oHashSuffixType.Add("SUFFIX_NAME", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "CONTRACT_NUMBER", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_contratnb", p_objXmlDoc, False)
                p_oHashSuffixType.Add("CONTRACT_NUMBER", "STRING")
                If String.Compare(p_strVirType, "prelev") = 0 Then
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, False)
                    p_oHashSuffixType.Add("ACCOUNT", "STRING")
                Else
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/debited_account", p_objXmlDoc, False)
                    p_oHashSuffixType.Add("ACCOUNT", "STRING")
                End If

                ' A fixed "*" agency code is written only in build mode. The payor variant reads
                ' the agency from the payor bank BIC instead.
                p_oHashSuffixValue.Add("CODEAGENCE", "*")
                p_oHashSuffixType.Add("CODEAGENCE", "STRING")
                p_oHashSuffixValue.Add("VPNAME", Entity_Name)
                p_oHashSuffixType.Add("VPNAME", "STRING")
                ' TYPETRANS holds the Short mapped above, for example 6 for "prelev", and is typed
                ' INTEGER.
                p_oHashSuffixValue.Add("TYPETRANS", shtTypeTrans)
                p_oHashSuffixType.Add("TYPETRANS", "INTEGER")
            End If

            ' IDCAT goes in as the transaction category label and comes out as the text of a
            ' subquery that looks up the category id by label and Entity_Name. Single quotes are
            ' doubled in both values, so the label L'achat becomes LIBELLE = 'L''achat'. This runs
            ' in both modes, so a refresh wraps the freshly read label again rather than the
            ' previous subquery.
            p_oHashSuffixValue("IDCAT") = "(SELECT IDCAT FROM DTSPAYCAT_TRANS_PAY WHERE LIBELLE = '" & p_oHashSuffixValue("IDCAT").ToString.Replace("'", "''") & "' AND VPNAME = '" & Entity_Name.Replace("'", "''") & "')"

            ' Suffix rules, compared as exact strings. An empty type with a non-blank name becomes
            ' "1", and an empty type with an empty name stays empty. Type "0" needs a name of at
            ' most 3 characters, left-padded with zeros ("7" becomes "007", "1234" is rejected).
            ' Type "1" needs a non-blank name. Any other type, including "2" or " 0", is rejected.
            If String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_TYPE").ToString) Then
                If Not String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_NAME").ToString) Then
                    p_oHashSuffixValue("SUFFIX_TYPE") = "1"
                End If
            ElseIf String.Compare(p_oHashSuffixValue("SUFFIX_TYPE").ToString, "0") = 0 Then
                If p_oHashSuffixValue("SUFFIX_NAME").ToString.Length > 3 Then
                    Me.RaiseComException("SUFFIX NAME EXCEEDS 3 CHARACTERS.")
                Else
                    ' Padding uses the character '0' and never truncates, which is why the length
                    ' check above must come first.
                    p_oHashSuffixValue("SUFFIX_NAME") = p_oHashSuffixValue("SUFFIX_NAME").ToString.PadLeft(3, "0"c)
                End If
            ElseIf String.Compare(p_oHashSuffixValue("SUFFIX_TYPE").ToString, "1") = 0 Then
                If String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_NAME").ToString) Then
                    Me.RaiseComException("SUFFIX NAME IS EMPTY.")
                End If
            Else
                Me.RaiseComException("UNKNOWN SUFFIX TYPE.")
            End If

        Catch ex As Exception
            ' WriteStackTrace is shared instance state. Only the first error on this instance
            ' carries the stack trace, inside "<!--" and "-->". Nothing here resets the flag, so
            ' later errors carry just the code and message.
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[20032]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[20032]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the suffix table for the payor side. It follows the same build-or-refresh split,
    ''' IDCAT rewrite and suffix checks as m_GetSuffixOrderingValue. It differs in three ways:
    ''' BANQUE comes from the "LIBBANK" entry of p_oHashAgencePayorValue rather than the XML,
    ''' CODEAGENCE is read from the payor bank BIC, and errors carry [2031].
    ''' </summary>
    Private Sub m_GetSuffixPayorValue(ByRef p_oHashSuffixValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashSuffixType As Hashtable, ByRef p_oHashAgencePayorValue As Hashtable, ByVal p_strVirType As String)
        ' Same mapping and the same fallback to VTS for unknown or differently cased codes.
        Dim shtTypeTrans As Short = TypeTransaction.VTS

        Try
            If String.Compare(p_strVirType, "vts") = 0 Then
                shtTypeTrans = TypeTransaction.VTS
            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                shtTypeTrans = TypeTransaction.VIRDOM
            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                shtTypeTrans = TypeTransaction.VIRINTERNAL
            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                shtTypeTrans = TypeTransaction.VIRCOMMERCE
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                shtTypeTrans = TypeTransaction.CHK
            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                shtTypeTrans = TypeTransaction.COR
            End If

            If p_oHashSuffixValue.Count > 0 Then
                p_oHashSuffixValue("TYPETRANS") = shtTypeTrans
                ' If p_oHashAgencePayorValue has no "LIBBANK" key, the Hashtable indexer yields
                ' Nothing and BANQUE is set to Nothing.
                p_oHashSuffixValue("BANQUE") = p_oHashAgencePayorValue("LIBBANK")
                MyBase.SetTagValue(p_oHashSuffixValue, "CODEAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "ENTITE", "//payment_list/payment/parties/payor_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "IDCAT", "//payment_list/payment/general/transaction_category", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_TYPE", "//payment_list/payment/parties/payor_infos/payor_suffixtype", p_objXmlDoc, True)
                ' XPath is case-sensitive. This path ends in payor_senderId, while the ordering
                ' side reads orderingcustomer_senderid.
                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_NAME", "//payment_list/payment/parties/payor_infos/payor_senderId", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashSuffixValue, "CONTRACT_NUMBER", "//payment_list/payment/parties/payor_infos/payor_contratnb", p_objXmlDoc, True)

                ' Even on the payor side, codes other than "prelev" read the account from
                ' debited_account rather than from a payor element.
                If String.Compare(p_strVirType, "prelev") = 0 Then
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, True)
                Else
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/debited_account", p_objXmlDoc, True)
                End If

            Else
                ' Build mode uses Add for BANQUE, so it throws if the value table already has that
                ' key despite being counted as empty, which cannot happen, or if the type table
                ' already has it.
                p_oHashSuffixValue.Add("BANQUE", p_oHashAgencePayorValue("LIBBANK"))
                p_oHashSuffixType.Add("BANQUE", "STRING")
                ' Here CODEAGENCE gets a type entry in build mode, and its value comes from the
                ' XML instead of a fixed "*".
                MyBase.SetTagValue(p_oHashSuffixValue, "CODEAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, False)
                p_oHashSuffixType.Add("CODEAGENCE", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "ENTITE", "//payment_list/payment/parties/payor_name", p_objXmlDoc, False)
                p_oHashSuffixType.Add("ENTITE", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "IDCAT", "//payment_list/payment/general/transaction_category", p_objXmlDoc, False)
                p_oHashSuffixType.Add("IDCAT", "INTEGER")

                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_TYPE", "//payment_list/payment/parties/payor_infos/payor_suffixtype", p_objXmlDoc, False)
                p_oHashSuffixType.Add("SUFFIX_TYPE", "INTEGER")
                MyBase.SetTagValue(p_oHashSuffixValue, "SUFFIX_NAME", "//payment_list/payment/parties/payor_infos/payor_senderId", p_objXmlDoc, False)
                p_oHashSuffixType.Add("SUFFIX_NAME", "STRING")
                MyBase.SetTagValue(p_oHashSuffixValue, "CONTRACT_NUMBER", "//payment_list/payment/parties/payor_infos/payor_contratnb", p_objXmlDoc, False)
                p_oHashSuffixType.Add("CONTRACT_NUMBER", "STRING")
                If String.Compare(p_strVirType, "prelev") = 0 Then
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, False)
                    p_oHashSuffixType.Add("ACCOUNT", "STRING")
                Else
                    MyBase.SetTagValue(p_oHashSuffixValue, "ACCOUNT", "//payment_list/payment/parties/debited_account", p_objXmlDoc, False)
                    p_oHashSuffixType.Add("ACCOUNT", "STRING")
                End If

                ' VPNAME is the instance's Entity_Name, the same value used to filter the IDCAT
                ' subquery below.
                p_oHashSuffixValue.Add("VPNAME", Entity_Name)
                p_oHashSuffixType.Add("VPNAME", "STRING")
                p_oHashSuffixValue.Add("TYPETRANS", shtTypeTrans)
                p_oHashSuffixType.Add("TYPETRANS", "INTEGER")
            End If

            ' Same subquery rewrite as on the ordering side, with quotes doubled in the label and
            ' in Entity_Name.
            p_oHashSuffixValue("IDCAT") = "(SELECT IDCAT FROM DTSPAYCAT_TRANS_PAY WHERE LIBELLE = '" & p_oHashSuffixValue("IDCAT").ToString.Replace("'", "''") & "' AND VPNAME = '" & Entity_Name.Replace("'", "''") & "')"

            ' Same suffix checks as m_GetSuffixOrderingValue. For example, type "0" with name "12"
            ' becomes "012", and type "1" with a blank name is rejected.
            If String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_TYPE").ToString) Then
                If Not String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_NAME").ToString) Then
                    p_oHashSuffixValue("SUFFIX_TYPE") = "1"
                End If
            ElseIf String.Compare(p_oHashSuffixValue("SUFFIX_TYPE").ToString, "0") = 0 Then
                If p_oHashSuffixValue("SUFFIX_NAME").ToString.Length > 3 Then
                    Me.RaiseComException("SUFFIX NAME EXCEEDS 3 CHARACTERS.")
                Else
                    p_oHashSuffixValue("SUFFIX_NAME") = p_oHashSuffixValue("SUFFIX_NAME").ToString.PadLeft(3, "0"c)
                End If
            ElseIf String.Compare(p_oHashSuffixValue("SUFFIX_TYPE").ToString, "1") = 0 Then
                If String.IsNullOrWhiteSpace(p_oHashSuffixValue("SUFFIX_NAME").ToString) Then
                    Me.RaiseComException("SUFFIX NAME IS EMPTY.")
                End If
            Else
                Me.RaiseComException("UNKNOWN SUFFIX TYPE.")
            End If

        Catch ex As Exception
            ' Same one-time stack trace behaviour, using the shared WriteStackTrace flag, under
            ' code [2031].
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[2031]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[2031]" & ex.Message)
            End If
        End Try
    End Sub

#End Region

#Region "Payment Notification"

#Region "Message de presentation"

    ''' <summary>
    ''' Fills the presentation party table from the XML, with the same build-or-refresh split on the
    ''' table's count. VPNAME and NOM are both read from presentation_name. Build mode also adds
    ''' fixed defaults. Afterwards VPNAME must be non-blank and TYPE_AUTRE_IDENT is normalised.
    ''' Errors carry [2038].
    ''' </summary>
    Private Sub m_GetPresentationValue(ByRef p_oHashPresentationValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashPresentationType As Hashtable)
        Try
            If p_oHashPresentationValue.Count > 0 Then
                ' VPNAME and NOM come from the same element, so they always hold the same name
                ' after this call.
                MyBase.SetTagValue(p_oHashPresentationValue, "VPNAME", "//payment_list/payment/parties/presentation_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "NOM", "//payment_list/payment/parties/presentation_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "ID_ENTREPRISE", "//payment_list/payment/parties/presentation_infos/presentation_nationalId", p_objXmlDoc, True)
                ' The identifier type is stored raw here and converted only after the mode
                ' branches.
                MyBase.SetTagValue(p_oHashPresentationValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/presentation_infos/presentation_idtype", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/presentation_infos/presentation_id", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "ADRESSE1", "//payment_list/payment/parties/presentation_infos/presentation_adressline1", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "ADRESSE2", "//payment_list/payment/parties/presentation_infos/presentation_adressline2", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "VILLE", "//payment_list/payment/parties/presentation_infos/presentation_town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "REGION", "//payment_list/payment/parties/presentation_infos/presentation_province", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashPresentationValue, "CODEPAYS", "//payment_list/payment/parties/presentation_infos/presentation_countrycode", p_objXmlDoc, True)
            Else
                MyBase.SetTagValue(p_oHashPresentationValue, "VPNAME", "//payment_list/payment/parties/presentation_name", p_objXmlDoc, False)
                p_oHashPresentationType.Add("VPNAME", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "NOM", "//payment_list/payment/parties/presentation_name", p_objXmlDoc, False)
                p_oHashPresentationType.Add("NOM", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "ID_ENTREPRISE", "//payment_list/payment/parties/presentation_infos/presentation_nationalId", p_objXmlDoc, False)
                p_oHashPresentationType.Add("ID_ENTREPRISE", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/presentation_infos/presentation_idtype", p_objXmlDoc, False)
                p_oHashPresentationType.Add("TYPE_AUTRE_IDENT", "INTEGER")
                MyBase.SetTagValue(p_oHashPresentationValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/presentation_infos/presentation_id", p_objXmlDoc, False)
                p_oHashPresentationType.Add("ID_ENTREPRISE_OTHE", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "ADRESSE1", "//payment_list/payment/parties/presentation_infos/presentation_adressline1", p_objXmlDoc, False)
                p_oHashPresentationType.Add("ADRESSE1", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "ADRESSE2", "//payment_list/payment/parties/presentation_infos/presentation_adressline2", p_objXmlDoc, False)
                p_oHashPresentationType.Add("ADRESSE2", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "VILLE", "//payment_list/payment/parties/presentation_infos/presentation_town", p_objXmlDoc, False)
                p_oHashPresentationType.Add("VILLE", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "REGION", "//payment_list/payment/parties/presentation_infos/presentation_province", p_objXmlDoc, False)
                p_oHashPresentationType.Add("REGION", "STRING")
                MyBase.SetTagValue(p_oHashPresentationValue, "CODEPAYS", "//payment_list/payment/parties/presentation_infos/presentation_countrycode", p_objXmlDoc, False)
                p_oHashPresentationType.Add("CODEPAYS", "STRING")

                ' These defaults are set only in build mode. A refresh leaves whatever
                ' TYPE_PARTENAIRE, AS_TRANSITION, IS_CP, ACTIONUSER, NONRESIDENT and
                ' EMET_INTERCHANGE already hold.
                p_oHashPresentationValue.Add("TYPE_PARTENAIRE", "2")
                p_oHashPresentationType.Add("TYPE_PARTENAIRE", "INTEGER")
                p_oHashPresentationValue.Add("AS_TRANSITION", "0")
                p_oHashPresentationType.Add("AS_TRANSITION", "INTEGER")
                p_oHashPresentationValue.Add("IS_CP", "0")
                p_oHashPresentationType.Add("IS_CP", "INTEGER")
                p_oHashPresentationValue.Add("ACTIONUSER", "$SYSTEM$")
                p_oHashPresentationType.Add("ACTIONUSER", "STRING")
                p_oHashPresentationValue.Add("NONRESIDENT", "0")
                p_oHashPresentationType.Add("NONRESIDENT", "INTEGER")
                ' EMET_INTERCHANGE is set through the indexer, so its value never collides. Its
                ' type entry still uses Add and throws if that key already exists.
                p_oHashPresentationValue("EMET_INTERCHANGE") = "0"
                p_oHashPresentationType.Add("EMET_INTERCHANGE", "INTEGER")
            End If

            ' A whitespace-only name counts as missing. The check runs in both modes, so a refresh
            ' whose XML lacks presentation_name is also rejected.
            If String.IsNullOrWhiteSpace(p_oHashPresentationValue("VPNAME").ToString) Then
                Me.RaiseComException("UltimateCreditorName is missing.")
            End If

            ' A blank identifier type becomes "0". Any other value is passed through
            ' TranslateOtherIdentifierType, and its result replaces the raw XML text in the table,
            ' which the type table marks as INTEGER.
            If String.IsNullOrWhiteSpace(p_oHashPresentationValue("TYPE_AUTRE_IDENT").ToString) Then
                p_oHashPresentationValue("TYPE_AUTRE_IDENT") = "0"
            Else
                p_oHashPresentationValue("TYPE_AUTRE_IDENT") = MyBase.TranslateOtherIdentifierType(p_oHashPresentationValue("TYPE_AUTRE_IDENT").ToString)
            End If

        Catch ex As Exception
            ' Same shared WriteStackTrace handling, under code [2038].
            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[2038]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[2038]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The numeric values end up in the TYPETRANS entry, mapped from p_strVirType as "vts" 1,
    ''' "vdom" 2, "vint" 3, "vcom" 4, "chq" 5 and "prelev" 6.
    ''' </summary>
    Private Enum TypeTransaction
        VTS = 1
        VIRDOM = 2
        VIRINTERNAL = 3
        VIRCOMMERCE = 4
        CHK = 5
        COR = 6
    End Enum

#End Region

#End Region

End Class

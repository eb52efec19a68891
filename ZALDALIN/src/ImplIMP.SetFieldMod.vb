''' <summary>
''' Fills a caller-supplied Hashtable with entries that pair a field key with an IDS_ resource
''' identifier, and picks the set of entries by a lowercase type code. One private method does all
''' the work. It reads no class state and writes only into the table it receives, so the caller owns
''' the table and its later use. Each branch is a fixed list of Add calls. Calling it twice on one
''' table, or on a table that already holds one of these keys, therefore fails on the first
''' duplicate.
''' </summary>
Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' The table must already exist, because the first Add on Nothing raises
    ''' NullReferenceException. The method never replaces the table; it only adds to the object the
    ''' caller passed. A type code that is unknown or Nothing leaves the table untouched, because
    ''' String.Compare returns non-zero for both and no branch runs.
    ''' </summary>
    Private Sub m_SetFieldMod(ByRef p_hashDesc As Hashtable, ByVal p_strVirType As String)

        ' Two-argument String.Compare is case-sensitive, so "VTS" matches no branch and adds
        ' nothing. The checks run in order, and at most one branch executes.
        If String.Compare(p_strVirType, "vts") = 0 Then
            'VTS
            p_hashDesc.Add("INT_BANK_BIC_CODE", "IDS_CEX_BIC_CODE")
            p_hashDesc.Add("COORDONES", "IDS_COORDONNEES_")
            p_hashDesc.Add("MONTANTENDEVT", "IDS_MONTANT_EN_")
            p_hashDesc.Add("ACHAT_PREALABLE", "IDS_ACHAT_PREAL")
            p_hashDesc.Add("REF_CONTRACTCHANGE", "IDS_REFERENCE_D")
            p_hashDesc.Add("TAUX_CHANGE", "IDS_TAUX_DE_CHA")
            p_hashDesc.Add("REG_MODE", "IDS_MODE_DE_REG")
            ' These three keys share one identifier. Values may repeat; only keys must be unique.
            ' A lookup of any of the three returns the same IDS_ string.
            p_hashDesc.Add("ALERTBENEF", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFMODE", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFWITH", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("FRAIS_ACCOUNT", "IDS_COMPTE_DE_FR")
            p_hashDesc.Add("NBR_FACTURE", "IDS_NOMBRE_DE_F")
            p_hashDesc.Add("ECO_MOTIF", "IDS_MOTIF_ECONO")
            p_hashDesc.Add("DIRECT_DECLARANT", "IDS_DECLARANT_D")
            ' This value has two underscores before the 1. The vdom, vint, chq and prelev branches
            ' map FINALITY to a value with three, so the identifier returned for FINALITY depends
            ' on which type built the table.
            p_hashDesc.Add("FINALITY", "IDS_FINALITE__1")
            p_hashDesc.Add("MOTIF", "IDS_MOTIF__1")
            p_hashDesc.Add("COUNTRY", "IDS_CEX_COUNTRY")
            p_hashDesc.Add("ID_LZB", "IDS_IDENTIFIANT_LZB")
            p_hashDesc.Add("BRANCH_ID_LZB", "IDS_CODE_AGENCE_LZB")
            p_hashDesc.Add("PAYOR_ID_LZB", "IDS_IDENTIFIANT_PAYEUR_LZB")
            ' BUY_COUNTRY_CODE reuses the COUNTRY identifier, while SELL_COUNTRY_CODE below gets
            ' its own.
            p_hashDesc.Add("BUY_COUNTRY_CODE", "IDS_CEX_COUNTRY")
            p_hashDesc.Add("BUY_TEXT", "IDS_ACHAT_TEXTE_LIBRE")
            p_hashDesc.Add("BUY_CODE", "IDS_ACHAT_CODE")
            p_hashDesc.Add("SELL_TEXT", "IDS_VENTE_TEXTE_LIBRE")
            p_hashDesc.Add("SELL_CODE", "IDS_VENTE_CODE")
            p_hashDesc.Add("SELL_COUNTRY_CODE", "IDS_VENTE_CODE_PAYS")
            p_hashDesc.Add("STOCKING_PLACE", "IDS_STOCKAGE")
            p_hashDesc.Add("SELL_PLACE", "IDS_VENTE")
            p_hashDesc.Add("ACTION_TYPE", "IDS_TYPE_ACTION")
            p_hashDesc.Add("ACTION_CODE", "IDS_CODE_ACTION")
            p_hashDesc.Add("CAPITAL_ORIG_COUNTRY", "IDS_PAYS_ORIGINE_DES_CAPITAUX")
            p_hashDesc.Add("CAPITAL_DEST_COUNTRY", "IDS_PAYS_DESTINATION_DES_CAPITAUX")
            ' Keys MOTIF_ECO1 to MOTIF_ECO12 each map to the identifier that ends with the same
            ' number. The vint branch repeats this block, and editing one copy does not change the
            ' other.
            p_hashDesc.Add("MOTIF_ECO1", "IDS_CODE_MOTIF_ECONOMIQUE1")
            p_hashDesc.Add("MOTIF_ECO2", "IDS_CODE_MOTIF_ECONOMIQUE2")
            p_hashDesc.Add("MOTIF_ECO3", "IDS_CODE_MOTIF_ECONOMIQUE3")
            p_hashDesc.Add("MOTIF_ECO4", "IDS_CODE_MOTIF_ECONOMIQUE4")
            p_hashDesc.Add("MOTIF_ECO5", "IDS_CODE_MOTIF_ECONOMIQUE5")
            p_hashDesc.Add("MOTIF_ECO6", "IDS_CODE_MOTIF_ECONOMIQUE6")
            p_hashDesc.Add("MOTIF_ECO7", "IDS_CODE_MOTIF_ECONOMIQUE7")
            p_hashDesc.Add("MOTIF_ECO8", "IDS_CODE_MOTIF_ECONOMIQUE8")
            p_hashDesc.Add("MOTIF_ECO9", "IDS_CODE_MOTIF_ECONOMIQUE9")
            p_hashDesc.Add("MOTIF_ECO10", "IDS_CODE_MOTIF_ECONOMIQUE10")
            p_hashDesc.Add("MOTIF_ECO11", "IDS_CODE_MOTIF_ECONOMIQUE11")
            p_hashDesc.Add("MOTIF_ECO12", "IDS_CODE_MOTIF_ECONOMIQUE12")
            p_hashDesc.Add("PRODUCT_CODE", "IDS_CODE_PRODUIT")
            p_hashDesc.Add("DNB_TRADING_TRANSIT_CODE", "IDS_DNB_TRADING_TRANSIT_CODE")
            p_hashDesc.Add("DNB_RECORD_NUMBER_CODE", "IDS_DNB_RECORD_NUMBER_CODE")
            p_hashDesc.Add("DNB_GOODS_TRANSIT_CODE", "IDS_DNB_MERCHANDISES_TRANSIT_CODE")
            ' The vint branch repeats these settlement and execution keys with identical values,
            ' so the two lists stay in step only when both are edited.
            p_hashDesc.Add("REGCONTRAT", "IDS_REGLEMENT_C")
            p_hashDesc.Add("REGINCONTRAT", "IDS_REGLEMENT_INTR")
            p_hashDesc.Add("PAYACOMPENS", "IDS_PAIEMENT_A_")
            p_hashDesc.Add("EXECPRIORIT", "IDS_EXECUTION_P")
            p_hashDesc.Add("EXECRTGS", "IDS_EXECUTION_RT")
            p_hashDesc.Add("INSTBILAT", "IDS_INSTRUCTION_")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")

        ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
            'VDOM

            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("FRAIS_ACCOUNT", "IDS_COMPTE_DE_FR")
            p_hashDesc.Add("REG_MODE", "IDS_MODE_DE_REG")
            p_hashDesc.Add("FINALITY", "IDS_FINALITE___1")
            p_hashDesc.Add("ECO_MOTIF", "IDS_MOTIF_ECONO")
            p_hashDesc.Add("INVOICEREF", "IDS_REFERENCE_FACTURE")
            p_hashDesc.Add("INVOICEDETAIL", "IDS_DETAIL_DES_FACTURES")
            p_hashDesc.Add("ALERTBENEF", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFMODE", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFWITH", "IDS_AVERTIR_LE_")
            ' The BQ variants map to IDS_AVERTIR_LA_, while the plain ALERTBENEF keys map to
            ' IDS_AVERTIR_LE_, so there are two groups of three.
            p_hashDesc.Add("ALERTBENEFBQ", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("ALERTBENEFBQMODE", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("ALERTBENEFBQWITH", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("BONIF_CURRENCY", "IDS_DEVISE_DE_BONIFICATION")
            p_hashDesc.Add("MOTIF", "IDS_MOTIF__1")
            p_hashDesc.Add("REGCONTRAT", "IDS_REGLEMENT_C")
            p_hashDesc.Add("REGEXCLUSIF", "IDS_REGLEMENT_E")
            p_hashDesc.Add("IDNECBENEF", "IDS_IDENTIFICATI")
            p_hashDesc.Add("EXECPRIORIT", "IDS_EXECUTION_P")
            p_hashDesc.Add("EXECRTGS", "IDS_EXECUTION_RT")
            p_hashDesc.Add("COUNTRY", "IDS_CEX_COUNTRY")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")
            p_hashDesc.Add("REFERENCE_BENEF", "IDS_REFERENCE_BENEF")
            p_hashDesc.Add("PAYMENT_CCC", "IDS_PAYMENT_CCC")
            p_hashDesc.Add("GOODS_BUY", "IDS_GOODS_BUY")
            p_hashDesc.Add("NIF", "IDS_DECLARATION_NIF")
            p_hashDesc.Add("NOF", "IDS_DECLARATION_NOF")
            p_hashDesc.Add("ISIN", "IDS_DECLARATION_ISIN")
            p_hashDesc.Add("AVP_REF", "IDS_PAYMENT_ADVICE_REF")
            ' All six AVP_MISD_ keys share one identifier, so code that reads the table can tell
            ' them apart only by key.
            p_hashDesc.Add("AVP_MISD_TYPE", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_TEXT", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_NAME", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ADDR1", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ADDR2", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ISOPAYS", "IDS_PAYMENT_ADVICE_MISD")

        ElseIf String.Compare(p_strVirType, "vint") = 0 Then
            'VINT

            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("FRAIS_ACCOUNT", "IDS_COMPTE_DE_FR")
            p_hashDesc.Add("ACHAT_PREALABLE", "IDS_ACHAT_PREAL")
            p_hashDesc.Add("REF_CONTRACTCHANGE", "IDS_REFERENCE_D")
            p_hashDesc.Add("TAUX_CHANGE", "IDS_TAUX_DE_CHA")
            p_hashDesc.Add("REG_MODE", "IDS_MODE_DE_REG")
            p_hashDesc.Add("INVOICEDETAIL", "IDS_DETAIL_DES_FACTURES")
            p_hashDesc.Add("INVOICEREF", "IDS_REFERENCE_FACTURE")
            p_hashDesc.Add("ALERTBENEF", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFMODE", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFWITH", "IDS_AVERTIR_LE_")
            p_hashDesc.Add("ALERTBENEFBQ", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("ALERTBENEFBQMODE", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("ALERTBENEFBQWITH", "IDS_AVERTIR_LA_")
            p_hashDesc.Add("MOTIF", "IDS_MOTIF__1")
            p_hashDesc.Add("COUNTRY", "IDS_CEX_COUNTRY")
            p_hashDesc.Add("ID_LZB", "IDS_IDENTIFIANT_LZB")
            p_hashDesc.Add("BRANCH_ID_LZB", "IDS_CODE_AGENCE_LZB")
            p_hashDesc.Add("PAYOR_ID_LZB", "IDS_IDENTIFIANT_PAYEUR_LZB")
            p_hashDesc.Add("BUY_COUNTRY_CODE", "IDS_CEX_COUNTRY")
            p_hashDesc.Add("BUY_TEXT", "IDS_ACHAT_TEXTE_LIBRE")
            p_hashDesc.Add("BUY_CODE", "IDS_ACHAT_CODE")
            p_hashDesc.Add("SELL_TEXT", "IDS_VENTE_TEXTE_LIBRE")
            p_hashDesc.Add("SELL_CODE", "IDS_VENTE_CODE")
            p_hashDesc.Add("SELL_COUNTRY_CODE", "IDS_VENTE_CODE_PAYS")
            p_hashDesc.Add("STOCKING_PLACE", "IDS_STOCKAGE")
            p_hashDesc.Add("SELL_PLACE", "IDS_VENTE")
            p_hashDesc.Add("ACTION_TYPE", "IDS_TYPE_ACTION")
            p_hashDesc.Add("ACTION_CODE", "IDS_CODE_ACTION")
            p_hashDesc.Add("CAPITAL_ORIG_COUNTRY", "IDS_PAYS_ORIGINE_DES_CAPITAUX")
            p_hashDesc.Add("CAPITAL_DEST_COUNTRY", "IDS_PAYS_DESTINATION_DES_CAPITAUX")
            ' Unlike vts, vdom and vcom, this branch maps ECO_MOTIF to IDS_CODE_MOTIF_ECONOMIQUE,
            ' the base of the numbered MOTIF_ECO identifiers. The prelev branch does the same.
            p_hashDesc.Add("ECO_MOTIF", "IDS_CODE_MOTIF_ECONOMIQUE")
            p_hashDesc.Add("MOTIF_ECO1", "IDS_CODE_MOTIF_ECONOMIQUE1")
            p_hashDesc.Add("MOTIF_ECO2", "IDS_CODE_MOTIF_ECONOMIQUE2")
            p_hashDesc.Add("MOTIF_ECO3", "IDS_CODE_MOTIF_ECONOMIQUE3")
            p_hashDesc.Add("MOTIF_ECO4", "IDS_CODE_MOTIF_ECONOMIQUE4")
            p_hashDesc.Add("MOTIF_ECO5", "IDS_CODE_MOTIF_ECONOMIQUE5")
            p_hashDesc.Add("MOTIF_ECO6", "IDS_CODE_MOTIF_ECONOMIQUE6")
            p_hashDesc.Add("MOTIF_ECO7", "IDS_CODE_MOTIF_ECONOMIQUE7")
            p_hashDesc.Add("MOTIF_ECO8", "IDS_CODE_MOTIF_ECONOMIQUE8")
            p_hashDesc.Add("MOTIF_ECO9", "IDS_CODE_MOTIF_ECONOMIQUE9")
            p_hashDesc.Add("MOTIF_ECO10", "IDS_CODE_MOTIF_ECONOMIQUE10")
            p_hashDesc.Add("MOTIF_ECO11", "IDS_CODE_MOTIF_ECONOMIQUE11")
            p_hashDesc.Add("MOTIF_ECO12", "IDS_CODE_MOTIF_ECONOMIQUE12")
            p_hashDesc.Add("PRODUCT_CODE", "IDS_CODE_PRODUIT")
            p_hashDesc.Add("DNB_TRADING_TRANSIT_CODE", "IDS_DNB_TRADING_TRANSIT_CODE")
            p_hashDesc.Add("DNB_RECORD_NUMBER_CODE", "IDS_DNB_RECORD_NUMBER_CODE")
            p_hashDesc.Add("DNB_GOODS_TRANSIT_CODE", "IDS_DNB_MERCHANDISES_TRANSIT_CODE")
            p_hashDesc.Add("REGCONTRAT", "IDS_REGLEMENT_C")
            p_hashDesc.Add("REGINCONTRAT", "IDS_REGLEMENT_INTR")
            p_hashDesc.Add("PAYACOMPENS", "IDS_PAIEMENT_A_")
            p_hashDesc.Add("EXECPRIORIT", "IDS_EXECUTION_P")
            p_hashDesc.Add("EXECRTGS", "IDS_EXECUTION_RT")
            p_hashDesc.Add("INSTBILAT", "IDS_INSTRUCTION_")
            ' BANK_INTER_COUNTRY_CODE is added only in this branch.
            p_hashDesc.Add("BANK_INTER_COUNTRY_CODE", "IDS_INT_COUNTRY_CODE")
            p_hashDesc.Add("INT_BANK_BIC_CODE", "IDS_CEX_BIC_CODE")
            p_hashDesc.Add("COORDONES", "IDS_COORDONNEES_")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")
            p_hashDesc.Add("DIRECT_DECLARANT", "IDS_DECLARANT_D")
            p_hashDesc.Add("REFERENCE_BENEF", "IDS_REFERENCE_BENEF")
            p_hashDesc.Add("PAYMENT_CCC", "IDS_PAYMENT_CCC")
            p_hashDesc.Add("GOODS_BUY", "IDS_GOODS_BUY")
            p_hashDesc.Add("NIF", "IDS_DECLARATION_NIF")
            p_hashDesc.Add("NOF", "IDS_DECLARATION_NOF")
            p_hashDesc.Add("ISIN", "IDS_DECLARATION_ISIN")
            p_hashDesc.Add("MONTANTENDEVT", "IDS_MONTANT_EN_")
            ' This maps FINALITY to the same three-underscore identifier used by vdom, chq and
            ' prelev.
            p_hashDesc.Add("FINALITY", "IDS_FINALITE___1")
            p_hashDesc.Add("AVP_REF", "IDS_PAYMENT_ADVICE_REF")
            p_hashDesc.Add("AVP_MISD_TYPE", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_TEXT", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_NAME", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ADDR1", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ADDR2", "IDS_PAYMENT_ADVICE_MISD")
            p_hashDesc.Add("AVP_MISD_ISOPAYS", "IDS_PAYMENT_ADVICE_MISD")

        ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
            'VCOM

            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("FRAIS_ACCOUNT", "IDS_COMPTE_DE_FR")
            p_hashDesc.Add("REG_MODE", "IDS_MODE_DE_REG")
            p_hashDesc.Add("BENEF_LETCHQ", "IDS_BENEFICIAIRE")
            p_hashDesc.Add("INDIC_PAIEMENT", "IDS_INDICATEUR_")
            p_hashDesc.Add("ACTION_PAIEMENT", "IDS_ACTION_PAIE")
            p_hashDesc.Add("INDEX_VCC", "IDS_INDEX__1")
            p_hashDesc.Add("MARGE", "IDS_MARGE__1")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")
            p_hashDesc.Add("ECO_MOTIF", "IDS_MOTIF_ECONO")
            p_hashDesc.Add("COUNTRY", "IDS_CEX_COUNTRY")

        ElseIf String.Compare(p_strVirType, "chq") = 0 Then
            'CHQ
            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("FINALITY", "IDS_FINALITE___1")
            p_hashDesc.Add("MOTIF", "IDS_MOTIF__1")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")

        ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
            'PRELEV

            p_hashDesc.Add("REFERENCE", "IDS_CEX_REFERENCE")
            p_hashDesc.Add("FINALITY", "IDS_FINALITE___1")
            p_hashDesc.Add("MOTIF", "IDS_MOTIF__1")
            p_hashDesc.Add("TEXTELIBRE", "IDS_TEXTE_LIBRE")
            p_hashDesc.Add("IMP_FRAIS", "IDS_IMPUTATION_D")
            p_hashDesc.Add("VIR_MODE", "IDS_PAY_TYPE_DE_PRELE")
            p_hashDesc.Add("REF_AUTORISATION", "IDS_PAY_REFERENCE_AUTORISATION")
            p_hashDesc.Add("IMPAID_CODE", "IDS_PAY_IMPAID_CODE")
            p_hashDesc.Add("IMPAID_REF", "IDS_PAY_IMPAID_REF")
            ' The chain ends without an Else, so an unmatched type code passes through with the
            ' table unchanged and no error raised.
            p_hashDesc.Add("ECO_MOTIF", "IDS_CODE_MOTIF_ECONOMIQUE")
        End If
    End Sub

End Class

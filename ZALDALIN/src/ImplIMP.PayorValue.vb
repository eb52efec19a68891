' Builds the payor part of an imported payment by copying nodes under
' //payment_list/payment/parties of an XPath document into a caller-supplied Hashtable of column
' values, plus a parallel Hashtable of column type tags (STRING, INTEGER, DATE). The value table's
' count picks the mode. An empty table is filled with Add calls, each paired with its type entry.
' A non-empty table is treated as an existing payor and overwritten in place, and the type table
' is left alone. The virement type picks the layout. "prelev" reads the payor/identification,
' payor_bank and payor_account nodes. Any other value reads payor_name and payor_infos, then
' checks the name is present and defaults two coded fields. Every exception is funnelled into
' RaiseComException with a [2029] prefix, and the shared WriteStackTrace flag decides whether the
' stack trace is appended.
Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' Both tables are changed in place and must be created by the caller. In creation mode the
    ''' same key has to go into both tables, so later code can read a value's type tag under that
    ''' key. p_objXmlDoc is only read, through the XPath strings passed to SetTagValue.
    ''' </summary>
    Private Sub m_GetPayorValue(ByRef p_oHashPayorValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashPayorType As Hashtable, ByVal p_strVirType As String)
        ' Every exception raised between here and End Try reaches the Catch at the bottom and is
        ' passed on to RaiseComException. That includes an ArgumentException from Hashtable.Add on
        ' a duplicate key and a NullReferenceException from ToString on an absent key.
        Try
            ' String.Compare with no options is case-sensitive, so only the exact lowercase
            ' "prelev" takes this branch. "PRELEV", "Prelev" and Nothing all fall through to the
            ' Else branch; Nothing compares as less than any string rather than throwing.
            If String.Compare(p_strVirType, "prelev") = 0 Then
                'MANTIS 2346 Start
                If p_oHashPayorValue.Count > 0 Then   '4.2.6 Payor filled in Update infos, SEPA DD 2.7
                    ' Assigning through Item on a Hashtable inserts the key when absent and
                    ' replaces it when present, so this update branch cannot fail on duplicate
                    ' keys. It can also run on a table that never held some of these keys.
                    p_oHashPayorValue.Item("SOURCE") = "1"
                    ' The same key and XPath pairs are repeated in the Else branch below with
                    ' False as the last argument instead of True. A change to any mapping here has
                    ' to be made there as well, or the two modes will store different data.
                    SetTagValue(p_oHashPayorValue, "BENEF_NAME", "//payment_list/payment/parties/payor/identification/identification_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_LABEL", "//payment_list/payment/parties/payor/identification/payor_name", p_objXmlDoc, True)
                    ' In this branch VPNAME comes from ENTITY_NAME, not from the document. The
                    ' non-prelev branch instead reads VPNAME from payor_name and then requires it
                    ' to be non-blank.
                    p_oHashPayorValue.Item("VPNAME") = ENTITY_NAME
                    p_oHashPayorValue.Item("TYPE") = "CREDIT AND DEBIT"
                    ' These six keys are reset to empty strings on every update, so whatever an
                    ' earlier step stored under them is discarded. They are never read from the
                    ' XML in this branch.
                    p_oHashPayorValue.Item("BENEF_BODYTYPE") = ""
                    p_oHashPayorValue.Item("BENEF_BIRTHDATE") = ""
                    p_oHashPayorValue.Item("BENEF_BIRTHCITY") = ""
                    p_oHashPayorValue.Item("BENEF_BIRTHCOUNTRY") = ""
                    p_oHashPayorValue.Item("AVAILABLE_FOR") = ""
                    p_oHashPayorValue.Item("LOCAL_OR_CENTRAL") = ""
                    SetTagValue(p_oHashPayorValue, "ID_NATIONAL", "//payment_list/payment/parties/payor/identification/local_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/payor/identification/other_identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/payor/identification/other_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_ADDRESS", "//payment_list/payment/parties/payor/identification/address", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_POST_CODE", "//payment_list/payment/parties/payor/identification/postal_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/payor/identification/province_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_TOWN", "//payment_list/payment/parties/payor/identification/town", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_STATE", "//payment_list/payment/parties/payor/identification/state", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_COUNTRY", "//payment_list/payment/parties/payor/identification/country_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_NON_RESIDENT", "//payment_list/payment/parties/payor/identification/non_resident_flag", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/payor/identification/contact", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_SERVICE", "//payment_list/payment/parties/payor/identification/department", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/payor/identification/telephone_number", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_FAX", "//payment_list/payment/parties/payor/identification/fax_number", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_EMAIL", "//payment_list/payment/parties/payor/identification/email", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "PROPRIO_COMPTE", "//payment_list/payment/parties/payor/identification/accountowner", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "NOM_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ADDR_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_address", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "CP_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_postalcode", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "VILLE_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_town", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "AUTH_NUMBER", "//payment_list/payment/parties/payor/identification/authorisation_number", p_objXmlDoc, True)

                    ' Bank details of the payor come from the payor_bank node, all under the same
                    ' parties/payor parent as the identification block above.
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_NAME", "//payment_list/payment/parties/payor/payor_bank/bank_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BANK_ID_OTHER_TYPE", "//payment_list/payment/parties/payor/payor_bank/other_identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BANK_ID_OTHER", "//payment_list/payment/parties/payor/payor_bank/other_identifier", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayorValue, "BENEF_BIC_CODE", "//payment_list/payment/parties/payor/payor_bank/BIC_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_BIC_CODE1", "//payment_list/payment/parties/payor/payor_bank/Code_BIC1", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "POSTAL_ACCOUNT", "//payment_list/payment/parties/payor/payor_bank/postal_account", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_POST_CO", "//payment_list/payment/parties/payor/payor_bank/postal_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BANK_CODE_PROV", "//payment_list/payment/parties/payor/payor_bank/province_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_TOWN", "//payment_list/payment/parties/payor/payor_bank/town", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BANK_STATE", "//payment_list/payment/parties/payor/payor_bank/state", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_COUNTRY", "//payment_list/payment/parties/payor/payor_bank/country_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_ADDRESS", "//payment_list/payment/parties/payor/payor_bank/address", p_objXmlDoc, True)

                    ' Account details come from payor_account; the local account identifier is
                    ' stored under BENEF_RIB and its type under BENEF_RIB_TYPE.
                    SetTagValue(p_oHashPayorValue, "BENEF_RIB_TYPE", "//payment_list/payment/parties/payor/payor_account/identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "IBAN_KEY", "//payment_list/payment/parties/payor/payor_account/IBAN_key", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "BENEF_RIB", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "DEVISE_ACCT", "//payment_list/payment/parties/payor/payor_account/currency_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "DOM_ACCT", "//payment_list/payment/parties/payor/payor_account/domiciliation", p_objXmlDoc, True)

                    ' The status fields are written after all the XML reads and do not depend on
                    ' the document. After this method VALIDTIERS is "1", the two user-name keys
                    ' hold USER_NAME and FULLUSER_NAME, and STATUS_ACTION is empty.
                    p_oHashPayorValue.Item("VALIDTIERS") = "1"
                    p_oHashPayorValue.Item("STATUS_VUNAME") = USER_NAME
                    p_oHashPayorValue.Item("STATUS_FULLVUNAME") = FULLUSER_NAME
                    p_oHashPayorValue.Item("STATUS_ACTION") = ""
                    p_oHashPayorValue.Item("BENEFICIARY_GROUP") = ""
                    ' A fresh empty List(Of BenefOtherAccount) replaces any list already stored
                    ' under OTHERACCTLIST, so other accounts attached to the payor before this
                    ' update are dropped.
                    p_oHashPayorValue.Item("OTHERACCTLIST") = New List(Of BenefOtherAccount)
                Else
                    ' Hashtable.Add throws ArgumentException when the key exists. The value table
                    ' is known to be empty here, but p_oHashPayorType is not checked, so it must
                    ' not already hold any of these keys.
                    p_oHashPayorValue.Add("SOURCE", "1")
                    ' From here on each value key is followed at once by its type tag. If a type
                    ' Add throws part way through, both tables are left partly filled when control
                    ' reaches the Catch.
                    p_oHashPayorType.Add("SOURCE", "INTEGER")
                    ' Whether SetTagValue stores a key when the XPath matches no node depends on
                    ' that method. The type entry on the next line is added either way.
                    SetTagValue(p_oHashPayorValue, "BENEF_NAME", "//payment_list/payment/parties/payor/identification/identification_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_NAME", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_LABEL", "//payment_list/payment/parties/payor/identification/payor_name", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_LABEL", "STRING")
                    p_oHashPayorValue.Add("VPNAME", ENTITY_NAME)
                    p_oHashPayorType.Add("VPNAME", "STRING")
                    p_oHashPayorValue.Add("TYPE", "CREDIT AND DEBIT")
                    p_oHashPayorType.Add("TYPE", "INTEGER")
                    ' These placeholder keys get an empty string and a type tag without any XML
                    ' read, so both tables carry them even though the document has no such data.
                    ' BENEF_BIRTHDATE is tagged DATE while holding an empty string.
                    p_oHashPayorValue.Add("BENEF_BODYTYPE", "")
                    p_oHashPayorType.Add("BENEF_BODYTYPE", "INTEGER")
                    p_oHashPayorValue.Add("BENEF_BIRTHDATE", "")
                    p_oHashPayorType.Add("BENEF_BIRTHDATE", "DATE")
                    p_oHashPayorValue.Add("BENEF_BIRTHCITY", "")
                    p_oHashPayorType.Add("BENEF_BIRTHCITY", "STRING")
                    p_oHashPayorValue.Add("BENEF_BIRTHCOUNTRY", "")
                    p_oHashPayorType.Add("BENEF_BIRTHCOUNTRY", "STRING")
                    p_oHashPayorValue.Add("AVAILABLE_FOR", "")
                    p_oHashPayorType.Add("AVAILABLE_FOR", "STRING")
                    p_oHashPayorValue.Add("LOCAL_OR_CENTRAL", "")
                    p_oHashPayorType.Add("LOCAL_OR_CENTRAL", "STRING")
                    ' The identification block repeats, field by field and in the same order, the
                    ' reads done in the update branch above. Each read is paired here with its
                    ' type tag.
                    SetTagValue(p_oHashPayorValue, "ID_NATIONAL", "//payment_list/payment/parties/payor/identification/local_identifier", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ID_NATIONAL", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/payor/identification/other_identifier_type", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_ID_OTHER_TYPE", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/payor/identification/other_identifier", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_ID_OTHER", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_ADDRESS", "//payment_list/payment/parties/payor/identification/address", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_ADDRESS", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_POST_CODE", "//payment_list/payment/parties/payor/identification/postal_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_POST_CODE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/payor/identification/province_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_CODE_PROV", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_TOWN", "//payment_list/payment/parties/payor/identification/town", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_TOWN", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_STATE", "//payment_list/payment/parties/payor/identification/state", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_STATE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_COUNTRY", "//payment_list/payment/parties/payor/identification/country_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_COUNTRY", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_NON_RESIDENT", "//payment_list/payment/parties/payor/identification/non_resident_flag", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_NON_RESIDENT", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/payor/identification/contact", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_INTERLOCUTEUR", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_SERVICE", "//payment_list/payment/parties/payor/identification/department", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_SERVICE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/payor/identification/telephone_number", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_TELEPHONE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_FAX", "//payment_list/payment/parties/payor/identification/fax_number", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_FAX", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_EMAIL", "//payment_list/payment/parties/payor/identification/email", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_EMAIL", "STRING")
                    SetTagValue(p_oHashPayorValue, "PROPRIO_COMPTE", "//payment_list/payment/parties/payor/identification/accountowner", p_objXmlDoc, False)
                    p_oHashPayorType.Add("PROPRIO_COMPTE", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "NOM_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_name", p_objXmlDoc, False)
                    p_oHashPayorType.Add("NOM_PROPRIO", "STRING")
                    SetTagValue(p_oHashPayorValue, "ADDR_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_address", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ADDR_PROPRIO", "STRING")
                    SetTagValue(p_oHashPayorValue, "CP_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_postalcode", p_objXmlDoc, False)
                    p_oHashPayorType.Add("CP_PROPRIO", "STRING")
                    SetTagValue(p_oHashPayorValue, "VILLE_PROPRIO", "//payment_list/payment/parties/payor/identification/accountowner_town", p_objXmlDoc, False)
                    p_oHashPayorType.Add("VILLE_PROPRIO", "STRING")
                    SetTagValue(p_oHashPayorValue, "AUTH_NUMBER", "//payment_list/payment/parties/payor/identification/authorisation_number", p_objXmlDoc, False)
                    p_oHashPayorType.Add("AUTH_NUMBER", "STRING")
                    ' The payor_bank fields follow the identification fields, again one type tag
                    ' per key, matching the bank block of the update branch.
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_NAME", "//payment_list/payment/parties/payor/payor_bank/bank_name", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BANK_NAME", "STRING")
                    SetTagValue(p_oHashPayorValue, "BANK_ID_OTHER_TYPE", "//payment_list/payment/parties/payor/payor_bank/other_identifier_type", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BANK_ID_OTHER_TYPE", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "BANK_ID_OTHER", "//payment_list/payment/parties/payor/payor_bank/other_identifier", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BANK_ID_OTHER", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BIC_CODE", "//payment_list/payment/parties/payor/payor_bank/BIC_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BIC_CODE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BIC_CODE1", "//payment_list/payment/parties/payor/payor_bank/Code_BIC1", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BIC_CODE1", "STRING")
                    SetTagValue(p_oHashPayorValue, "POSTAL_ACCOUNT", "//payment_list/payment/parties/payor/payor_bank/postal_account", p_objXmlDoc, False)
                    p_oHashPayorType.Add("POSTAL_ACCOUNT", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_POST_CO", "//payment_list/payment/parties/payor/payor_bank/postal_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BANK_POST_CO", "STRING")
                    SetTagValue(p_oHashPayorValue, "BANK_CODE_PROV", "//payment_list/payment/parties/payor/payor_bank/province_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BANK_CODE_PROV", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_TOWN", "//payment_list/payment/parties/payor/payor_bank/town", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BANK_TOWN", "STRING")
                    SetTagValue(p_oHashPayorValue, "BANK_STATE", "//payment_list/payment/parties/payor/payor_bank/state", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BANK_STATE", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_COUNTRY", "//payment_list/payment/parties/payor/payor_bank/country_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BANK_COUNTRY", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_BANK_ADDRESS", "//payment_list/payment/parties/payor/payor_bank/address", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_BANK_ADDRESS", "STRING")
                    ' BENEF_RIB_TYPE is tagged INTEGER while the other account fields are STRING.
                    ' Whatever text identifier_type holds is stored as read, since this branch
                    ' does not translate it.
                    SetTagValue(p_oHashPayorValue, "BENEF_RIB_TYPE", "//payment_list/payment/parties/payor/payor_account/identifier_type", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_RIB_TYPE", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "IBAN_KEY", "//payment_list/payment/parties/payor/payor_account/IBAN_key", p_objXmlDoc, False)
                    p_oHashPayorType.Add("IBAN_KEY", "STRING")
                    SetTagValue(p_oHashPayorValue, "BENEF_RIB", "//payment_list/payment/parties/payor/payor_account/local_account_identifier", p_objXmlDoc, False)
                    p_oHashPayorType.Add("BENEF_RIB", "STRING")
                    SetTagValue(p_oHashPayorValue, "DEVISE_ACCT", "//payment_list/payment/parties/payor/payor_account/currency_code", p_objXmlDoc, False)
                    p_oHashPayorType.Add("DEVISE_ACCT", "STRING")
                    SetTagValue(p_oHashPayorValue, "DOM_ACCT", "//payment_list/payment/parties/payor/payor_account/domiciliation", p_objXmlDoc, False)
                    p_oHashPayorType.Add("DOM_ACCT", "STRING")
                    ' As in the update branch, the constant status fields come after the XML
                    ' reads, so a document cannot override them.
                    p_oHashPayorValue.Add("VALIDTIERS", "1")
                    p_oHashPayorType.Add("VALIDTIERS", "INTEGER")
                    p_oHashPayorValue.Add("STATUS_VUNAME", USER_NAME)
                    p_oHashPayorType.Add("STATUS_VUNAME", "STRING")
                    p_oHashPayorValue.Add("STATUS_FULLVUNAME", FULLUSER_NAME)
                    p_oHashPayorType.Add("STATUS_FULLVUNAME", "STRING")
                    p_oHashPayorValue.Add("STATUS_ACTION", "")
                    p_oHashPayorType.Add("STATUS_ACTION", "INTEGER")
                    p_oHashPayorValue.Add("BENEFICIARY_GROUP", "")
                    p_oHashPayorType.Add("BENEFICIARY_GROUP", "STRING")
                    ' OTHERACCTLIST is the only value added in this branch without a matching
                    ' p_oHashPayorType entry. Code that walks the type table will not see it.
                    p_oHashPayorValue.Add("OTHERACCTLIST", New List(Of BenefOtherAccount))
                End If
                'MANTIS 2346 End
            Else
                ' les infos payor sont obligatoires en virement (contrairement au cash management)
                If p_oHashPayorValue.Count > 0 Then
                    ' on les update
                    SetTagValue(p_oHashPayorValue, "VPNAME", "//payment_list/payment/parties/payor_name", p_objXmlDoc, True)
                    ' VPNAME and NOM are both filled from the same payor_name XPath, so after this
                    ' call they hold the same text.
                    SetTagValue(p_oHashPayorValue, "NOM", "//payment_list/payment/parties/payor_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ENSEIGNE", "//payment_list/payment/parties/payor_infos/payor_name2", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ADRESSE1", "//payment_list/payment/parties/payor_infos/payor_adressline1", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ADRESSE2", "//payment_list/payment/parties/payor_infos/payor_adressline2", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "VILLE", "//payment_list/payment/parties/payor_infos/payor_town", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ETAT", "//payment_list/payment/parties/payor_infos/payor_state", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "REGION", "//payment_list/payment/parties/payor_infos/payor_province", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "CODEPAYS", "//payment_list/payment/parties/payor_infos/payor_countrycode", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ID_ENTREPRISE", "//payment_list/payment/parties/payor_infos/payor_nationalId", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payor_infos/payor_idtype", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/payor_infos/payor_id", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/payor_infos/payor_phone", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "NUM_FAX", "//payment_list/payment/parties/payor_infos/payor_fax", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "EMAILGESCO", "//payment_list/payment/parties/payor_infos/payor_email", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "NONRESIDENT", "//payment_list/payment/parties/payor_infos/payor_non_residentindicator", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayorValue, "CODE_POSTAL", "//payment_list/payment/parties/payor_infos/payor_postalcode", p_objXmlDoc, True)
                Else
                    ' Creation mode for the non-prelev layout reads payor_name and the payor_infos
                    ' fields, adding a type tag for each. It then appends fixed partner defaults
                    ' that the update branch never touches.
                    SetTagValue(p_oHashPayorValue, "VPNAME", "//payment_list/payment/parties/payor_name", p_objXmlDoc, False)
                    p_oHashPayorType.Add("VPNAME", "STRING")
                    ' The NOM key is paired with the same XPath as VPNAME just above.
                    SetTagValue(p_oHashPayorValue, "NOM", "//payment_list/payment/parties/payor_name", p_objXmlDoc, False)
                    p_oHashPayorType.Add("NOM", "STRING")
                    SetTagValue(p_oHashPayorValue, "ENSEIGNE", "//payment_list/payment/parties/payor_infos/payor_name2", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ENSEIGNE", "STRING")
                    SetTagValue(p_oHashPayorValue, "ADRESSE1", "//payment_list/payment/parties/payor_infos/payor_adressline1", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ADRESSE1", "STRING")
                    SetTagValue(p_oHashPayorValue, "ADRESSE2", "//payment_list/payment/parties/payor_infos/payor_adressline2", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ADRESSE2", "STRING")
                    SetTagValue(p_oHashPayorValue, "VILLE", "//payment_list/payment/parties/payor_infos/payor_town", p_objXmlDoc, False)
                    p_oHashPayorType.Add("VILLE", "STRING")
                    SetTagValue(p_oHashPayorValue, "ETAT", "//payment_list/payment/parties/payor_infos/payor_state", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ETAT", "STRING")
                    SetTagValue(p_oHashPayorValue, "REGION", "//payment_list/payment/parties/payor_infos/payor_province", p_objXmlDoc, False)
                    p_oHashPayorType.Add("REGION", "STRING")
                    SetTagValue(p_oHashPayorValue, "CODEPAYS", "//payment_list/payment/parties/payor_infos/payor_countrycode", p_objXmlDoc, False)
                    p_oHashPayorType.Add("CODEPAYS", "STRING")
                    SetTagValue(p_oHashPayorValue, "ID_ENTREPRISE", "//payment_list/payment/parties/payor_infos/payor_nationalId", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ID_ENTREPRISE", "STRING")
                    SetTagValue(p_oHashPayorValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payor_infos/payor_idtype", p_objXmlDoc, False)
                    p_oHashPayorType.Add("TYPE_AUTRE_IDENT", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/payor_infos/payor_id", p_objXmlDoc, False)
                    p_oHashPayorType.Add("ID_ENTREPRISE_OTHE", "STRING")
                    SetTagValue(p_oHashPayorValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/payor_infos/payor_phone", p_objXmlDoc, False)
                    p_oHashPayorType.Add("NUM_TEL_TRAVAIL", "STRING")
                    SetTagValue(p_oHashPayorValue, "NUM_FAX", "//payment_list/payment/parties/payor_infos/payor_fax", p_objXmlDoc, False)
                    p_oHashPayorType.Add("NUM_FAX", "STRING")
                    SetTagValue(p_oHashPayorValue, "EMAILGESCO", "//payment_list/payment/parties/payor_infos/payor_email", p_objXmlDoc, False)
                    p_oHashPayorType.Add("EMAILGESCO", "STRING")
                    SetTagValue(p_oHashPayorValue, "NONRESIDENT", "//payment_list/payment/parties/payor_infos/payor_non_residentindicator", p_objXmlDoc, False)
                    p_oHashPayorType.Add("NONRESIDENT", "INTEGER")
                    SetTagValue(p_oHashPayorValue, "CODE_POSTAL", "//payment_list/payment/parties/payor_infos/payor_postalcode", p_objXmlDoc, False)
                    p_oHashPayorType.Add("CODE_POSTAL", "STRING")
                    ' These five defaults are not taken from the XML and are set only when the
                    ' record is created: TYPE_PARTENAIRE "2", AS_TRANSITION, IS_CP and
                    ' EMET_INTERCHANGE "0", and ACTIONUSER "$SYSTEM$". An update keeps whatever
                    ' values they already had.
                    p_oHashPayorValue.Add("TYPE_PARTENAIRE", "2")
                    p_oHashPayorType.Add("TYPE_PARTENAIRE", "INTEGER")
                    p_oHashPayorValue.Add("AS_TRANSITION", "0")
                    p_oHashPayorType.Add("AS_TRANSITION", "INTEGER")
                    p_oHashPayorValue.Add("IS_CP", "0")
                    p_oHashPayorType.Add("IS_CP", "INTEGER")
                    p_oHashPayorValue.Add("ACTIONUSER", "$SYSTEM$")
                    p_oHashPayorType.Add("ACTIONUSER", "STRING")
                    p_oHashPayorValue.Add("EMET_INTERCHANGE", "0")
                    p_oHashPayorType.Add("EMET_INTERCHANGE", "INTEGER")
                End If
                ' This check runs after either mode has filled the table. If no VPNAME key exists,
                ' the indexer returns Nothing and ToString throws NullReferenceException, which
                ' lands in the Catch. A name of only spaces, such as "   ", counts as missing. If
                ' RaiseComException throws here, the Catch receives that exception and reports it
                ' again with [2029] prefixed to its message.
                If String.IsNullOrWhiteSpace(p_oHashPayorValue("VPNAME").ToString) Then
                    RaiseComException("DebtorName1 is missing.")
                End If
                ' Like VPNAME, this assumes the key exists; an absent key ends in the Catch. A
                ' blank or whitespace-only identifier type, such as "" or " ", is stored as "0".
                If String.IsNullOrWhiteSpace(p_oHashPayorValue("TYPE_AUTRE_IDENT").ToString) Then
                    p_oHashPayorValue.Item("TYPE_AUTRE_IDENT") = "0"
                Else
                    ' The raw payor_idtype text is replaced by whatever
                    ' TranslateOtherIdentifierType returns for it, so after this call the entry no
                    ' longer holds the XML value. The creation branch tags it INTEGER.
                    p_oHashPayorValue.Item("TYPE_AUTRE_IDENT") = TranslateOtherIdentifierType(p_oHashPayorValue("TYPE_AUTRE_IDENT").ToString)
                End If
                ' Unlike TYPE_AUTRE_IDENT, a non-blank NONRESIDENT is kept exactly as read, and
                ' only a blank one becomes "0". None of these post-steps run for "prelev", so
                ' BENEF_ID_OTHER_TYPE and BENEF_NON_RESIDENT stay as read there.
                If String.IsNullOrWhiteSpace(p_oHashPayorValue("NONRESIDENT").ToString) Then
                    p_oHashPayorValue.Item("NONRESIDENT") = "0"
                End If
            End If
        Catch objException As Exception
            ' WriteStackTrace is tested and set here but never cleared in this method. While it is
            ' False, the first exception reported carries its stack trace inside an XML comment
            ' marker; once it is True, only the message is passed on. For example, two failures in
            ' a row give "[2029]msg<!--trace-->" and then "[2029]msg".
            If Not WriteStackTrace Then
                ' The flag is set before RaiseComException is called, so it is already True when
                ' that call raises. Any later report through this Catch will leave out the stack
                ' trace.
                WriteStackTrace = True
                RaiseComException("[2029]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                ' In this path the message alone is prefixed with [2029]. The original stack trace
                ' is not included in the text handed to RaiseComException.
                RaiseComException("[2029]" & objException.Message)
            End If
        End Try
    End Sub

End Class

' Maps the payee block of a payment XML document into a Hashtable of column values, and records
' each column's data type in a second Hashtable. The virement type picks one of two record shapes.
' For "vts" and "prelev" it builds a partner-style record (VPNAME, NOM, addresses, country,
' contact numbers) and then normalises the identifier type and non-resident flag. For every other
' type it builds a beneficiary-style record with identification, bank and account fields, plus
' fixed status values taken from the current entity and user. Each shape has two paths: an empty
' value table is filled with Add calls and gets its type entries at the same time, while a table
' that already holds entries is refreshed in place and its type table is left as it is.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports SevenZip
Imports com.sage.fcs.client
Imports DTSCOMMONPAY.ConstRALMEDEX
Imports DTSCOMMONPAY.ErrorCodes
Imports DTSCOMMONPAY.RalmedexPayConstants
Imports System.Xml.XPath

Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

#Region "private methods"

    ''' <summary>
    ''' Both tables belong to the caller and are changed directly; the method returns nothing. When
    ''' the value table is empty, the type table must not already hold any key registered here,
    ''' because Hashtable.Add throws ArgumentException on a duplicate key and the Catch turns that
    ''' into a [2027] error. Calling twice with the same pair of tables works like this: the first
    ''' call fills both tables, the second sees Count &gt; 0 and only refreshes values, so type
    ''' entries are written once.
    ''' </summary>
    Private Sub m_GetPayeeValue(ByRef p_oHashPayeeValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashPayeeType As Hashtable, p_strVirType As String)
        Try

            ' String.Compare with two arguments is case-sensitive, so "VTS" or "Prelev" take the
            ' beneficiary branch below. A Nothing type compares as less than both literals and
            ' also falls to the else branch.
            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "prelev") = 0 Then

                ' Count alone picks refresh or first fill. A value table holding even one
                ' unrelated key takes the refresh path, so no type entries are written for any
                ' column in that call.
                If p_oHashPayeeValue.Count > 0 Then
                    ' On the refresh path every SetTagValue call passes True, while the first-fill
                    ' path below passes False for the same key and XPath pairs. A field added to
                    ' one list belongs in the other as well, with a type entry in the first-fill
                    ' list. Paths starting with "//" are evaluated from the document root, not
                    ' from the navigator's current node.
                    SetTagValue(p_oHashPayeeValue, "VPNAME", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, True)
                    ' VPNAME and NOM are both taken from the same payee_name node.
                    SetTagValue(p_oHashPayeeValue, "NOM", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "ID_ENTREPRISE", "//payment_list/payment/parties/payee/identification/local_identifier", p_objXmlDoc, True)
                    ' The raw other_identifier_type text lands here first; the post-processing
                    ' after the End If turns it into "0" or a translated code.
                    SetTagValue(p_oHashPayeeValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payee/identification/other_identifier_type", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/payee/identification/other_identifier", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "ADRESSE1", "//payment_list/payment/parties/payee/identification/address", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "ADRESSE2", "//payment_list/payment/parties/payee/identification/address2", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "CODE_POSTAL", "//payment_list/payment/parties/payee/identification/postal_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "REGION", "//payment_list/payment/parties/payee/identification/province_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "VILLE", "//payment_list/payment/parties/payee/identification/town", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "CODEPAYS", "//payment_list/payment/parties/payee/identification/country_code", p_objXmlDoc, True)
                    ' Read as text here; a blank flag is defaulted to "0" after both paths have
                    ' run.
                    SetTagValue(p_oHashPayeeValue, "NONRESIDENT", "//payment_list/payment/parties/payee/identification/non_resident_flag", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/payee/identification/telephone_number", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "NUM_FAX", "//payment_list/payment/parties/payee/identification/fax_number", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "EMAILGESCO", "//payment_list/payment/parties/payee/identification/email", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "ETAT", "//payment_list/payment/parties/payee/identification/state", p_objXmlDoc, True)

                Else

                    ' First fill: each column is read with SetTagValue(..., False) and then
                    ' registered in the type table. This shape uses only the type names "STRING"
                    ' and "INTEGER".
                    SetTagValue(p_oHashPayeeValue, "VPNAME", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, False)
                    ' Hashtable.Add throws if the caller's type table already holds this key, even
                    ' though the value table was empty.
                    p_oHashPayeeType.Add("VPNAME", "STRING")

                    SetTagValue(p_oHashPayeeValue, "NOM", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("NOM", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ID_ENTREPRISE", "//payment_list/payment/parties/payee/identification/local_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ID_ENTREPRISE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payee/identification/other_identifier_type", p_objXmlDoc, False)
                    ' Registered as INTEGER although the XML text is stored first; the value is
                    ' replaced with "0" or the translated code before the method returns.
                    p_oHashPayeeType.Add("TYPE_AUTRE_IDENT", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/payee/identification/other_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ID_ENTREPRISE_OTHE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ADRESSE1", "//payment_list/payment/parties/payee/identification/address", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ADRESSE1", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ADRESSE2", "//payment_list/payment/parties/payee/identification/address2", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ADRESSE2", "STRING")

                    SetTagValue(p_oHashPayeeValue, "CODE_POSTAL", "//payment_list/payment/parties/payee/identification/postal_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("CODE_POSTAL", "STRING")

                    SetTagValue(p_oHashPayeeValue, "REGION", "//payment_list/payment/parties/payee/identification/province_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("REGION", "STRING")

                    SetTagValue(p_oHashPayeeValue, "VILLE", "//payment_list/payment/parties/payee/identification/town", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("VILLE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "CODEPAYS", "//payment_list/payment/parties/payee/identification/country_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("CODEPAYS", "STRING")

                    SetTagValue(p_oHashPayeeValue, "NONRESIDENT", "//payment_list/payment/parties/payee/identification/non_resident_flag", p_objXmlDoc, False)
                    ' INTEGER column; a blank value is replaced with "0" further down.
                    p_oHashPayeeType.Add("NONRESIDENT", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/payee/identification/telephone_number", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("NUM_TEL_TRAVAIL", "STRING")

                    SetTagValue(p_oHashPayeeValue, "NUM_FAX", "//payment_list/payment/parties/payee/identification/fax_number", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("NUM_FAX", "STRING")

                    SetTagValue(p_oHashPayeeValue, "EMAILGESCO", "//payment_list/payment/parties/payee/identification/email", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("EMAILGESCO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ETAT", "//payment_list/payment/parties/payee/identification/state", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ETAT", "STRING")

                    ' These five columns do not come from the XML: TYPE_PARTENAIRE "2",
                    ' AS_TRANSITION "0", IS_CP "0", ACTIONUSER "$SYSTEM$" and EMET_INTERCHANGE
                    ' "0". They are written only on first fill, so a refresh keeps whatever values
                    ' those keys already hold.
                    p_oHashPayeeValue.Add("TYPE_PARTENAIRE", "2")
                    p_oHashPayeeType.Add("TYPE_PARTENAIRE", "INTEGER")

                    p_oHashPayeeValue.Add("AS_TRANSITION", "0")
                    p_oHashPayeeType.Add("AS_TRANSITION", "INTEGER")

                    p_oHashPayeeValue.Add("IS_CP", "0")
                    p_oHashPayeeType.Add("IS_CP", "INTEGER")

                    ' This shape stamps the literal "$SYSTEM$" as the acting user, while the
                    ' beneficiary shape stores User_Name and FullUser_Name.
                    p_oHashPayeeValue.Add("ACTIONUSER", "$SYSTEM$")
                    p_oHashPayeeType.Add("ACTIONUSER", "STRING")

                    p_oHashPayeeValue.Add("EMET_INTERCHANGE", "0")
                    p_oHashPayeeType.Add("EMET_INTERCHANGE", "INTEGER")

                End If

                ' Runs after either path. ToString is called on the stored value, so VPNAME is
                ' expected to be in the table by now. A name of only spaces counts as missing. If
                ' RaiseComException throws, the Catch below catches it and raises it again with
                ' the [2027] prefix.
                If String.IsNullOrWhiteSpace(p_oHashPayeeValue("VPNAME").ToString()) Then
                    Me.RaiseComException("CreditorName is missing.")
                End If

                ' Example: an other_identifier_type that is absent or "  " becomes "0". Any
                ' non-blank text goes through TranslateOtherIdentifierType, and the result
                ' replaces the raw value under the same key.
                If String.IsNullOrWhiteSpace(p_oHashPayeeValue("TYPE_AUTRE_IDENT").ToString()) Then
                    p_oHashPayeeValue("TYPE_AUTRE_IDENT") = "0"
                Else
                    ' The translated value is written back with the indexer, which replaces the
                    ' existing entry without throwing.
                    p_oHashPayeeValue("TYPE_AUTRE_IDENT") = TranslateOtherIdentifierType(p_oHashPayeeValue("TYPE_AUTRE_IDENT").ToString())
                End If

                ' Only a blank flag is defaulted; a non-blank value is kept exactly as read, with
                ' no translation.
                If String.IsNullOrWhiteSpace(p_oHashPayeeValue("NONRESIDENT").ToString()) Then
                    p_oHashPayeeValue("NONRESIDENT") = "0"
                End If

            Else

                ' Beneficiary shape, used for every virement type other than "vts" and "prelev".
                ' The refresh path assigns through the indexer, which adds a missing key or
                ' replaces an existing one without throwing, unlike the Add calls in the
                ' first-fill path.
                If p_oHashPayeeValue.Count > 0 Then
                    ' SOURCE is "1" on both paths of this branch.
                    p_oHashPayeeValue("SOURCE") = "1"
                    ' BENEF_NAME takes the payee identification_code, and payee_name goes to
                    ' BENEF_LABEL on the next line.
                    SetTagValue(p_oHashPayeeValue, "BENEF_NAME", "//payment_list/payment/parties/payee/identification/identification_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_LABEL", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, True)

                    ' In this shape VPNAME is the current Entity_Name, not the XML payee name.
                    ' This branch has no blank-name check.
                    p_oHashPayeeValue("VPNAME") = Entity_Name
                    p_oHashPayeeValue("TYPE") = "CREDIT AND DEBIT"
                    ' These six columns are reset to empty strings on every refresh, so any value
                    ' put in them between calls is discarded.
                    p_oHashPayeeValue("BENEF_BODYTYPE") = ""
                    p_oHashPayeeValue("BENEF_BIRTHDATE") = ""
                    p_oHashPayeeValue("BENEF_BIRTHCITY") = ""
                    p_oHashPayeeValue("BENEF_BIRTHCOUNTRY") = ""
                    p_oHashPayeeValue("AVAILABLE_FOR") = ""
                    p_oHashPayeeValue("LOCAL_OR_CENTRAL") = ""

                    ' Identification fields read from here on keep the XML text as is; unlike the
                    ' partner shape, BENEF_ID_OTHER_TYPE is not translated.
                    SetTagValue(p_oHashPayeeValue, "ID_NATIONAL", "//payment_list/payment/parties/payee/identification/local_identifier", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/payee/identification/other_identifier_type", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/payee/identification/other_identifier", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_ADDRESS", "//payment_list/payment/parties/payee/identification/address", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_POST_CODE", "//payment_list/payment/parties/payee/identification/postal_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/payee/identification/province_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_TOWN", "//payment_list/payment/parties/payee/identification/town", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_STATE", "//payment_list/payment/parties/payee/identification/state", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_COUNTRY", "//payment_list/payment/parties/payee/identification/country_code", p_objXmlDoc, True)

                    ' Stored as read: no blank-to-"0" default is applied in this branch, unlike
                    ' NONRESIDENT in the partner shape.
                    SetTagValue(p_oHashPayeeValue, "BENEF_NON_RESIDENT", "//payment_list/payment/parties/payee/identification/non_resident_flag", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/payee/identification/contact", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_SERVICE", "//payment_list/payment/parties/payee/identification/department", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/payee/identification/telephone_number", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_FAX", "//payment_list/payment/parties/payee/identification/fax_number", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_EMAIL", "//payment_list/payment/parties/payee/identification/email", p_objXmlDoc, True)

                    ' The account-owner fields come from the identification element, not from
                    ' payee_account.
                    SetTagValue(p_oHashPayeeValue, "PROPRIO_COMPTE", "//payment_list/payment/parties/payee/identification/accountowner", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "NOM_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_name", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "ADDR_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_address", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "CP_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_postalcode", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "VILLE_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_town", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "AUTH_NUMBER", "//payment_list/payment/parties/payee/identification/authorisation_number", p_objXmlDoc, True)

                    ' From here to the next group the values come from the payee_bank element.
                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_NAME", "//payment_list/payment/parties/payee/payee_bank/bank_name", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BANK_ID_OTHER_TYPE", "//payment_list/payment/parties/payee/payee_bank/other_identifier_type", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BANK_ID_OTHER", "//payment_list/payment/parties/payee/payee_bank/other_identifier", p_objXmlDoc, True)

                    ' BENEF_BIC_CODE and BENEF_BIC_CODE1 read two separate elements, BIC_code and
                    ' Code_BIC1.
                    SetTagValue(p_oHashPayeeValue, "BENEF_BIC_CODE", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_BIC_CODE1", "//payment_list/payment/parties/payee/payee_bank/Code_BIC1", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "POSTAL_ACCOUNT", "//payment_list/payment/parties/payee/payee_bank/postal_account", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_POST_CO", "//payment_list/payment/parties/payee/payee_bank/postal_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BANK_CODE_PROV", "//payment_list/payment/parties/payee/payee_bank/province_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_TOWN", "//payment_list/payment/parties/payee/payee_bank/town", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BANK_STATE", "//payment_list/payment/parties/payee/payee_bank/state", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_COUNTRY", "//payment_list/payment/parties/payee/payee_bank/country_code", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_ADDRESS", "//payment_list/payment/parties/payee/payee_bank/address", p_objXmlDoc, True)

                    ' The remaining XML fields come from the payee_account element.
                    SetTagValue(p_oHashPayeeValue, "BENEF_RIB_TYPE", "//payment_list/payment/parties/payee/payee_account/identifier_type", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "IBAN_KEY", "//payment_list/payment/parties/payee/payee_account/IBAN_key", p_objXmlDoc, True)

                    ' BENEF_RIB takes the local account identifier; its format is described by
                    ' BENEF_RIB_TYPE above.
                    SetTagValue(p_oHashPayeeValue, "BENEF_RIB", "//payment_list/payment/parties/payee/payee_account/local_account_identifier", p_objXmlDoc, True)

                    SetTagValue(p_oHashPayeeValue, "DEVISE_ACCT", "//payment_list/payment/parties/payee/payee_account/currency_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashPayeeValue, "DOM_ACCT", "//payment_list/payment/parties/payee/payee_account/domiciliation", p_objXmlDoc, True)

                    ' Status columns: VALIDTIERS is "1", and the user names come from the current
                    ' User_Name and FullUser_Name. STATUS_ACTION and BENEFICIARY_GROUP are
                    ' cleared.
                    p_oHashPayeeValue("VALIDTIERS") = "1"
                    p_oHashPayeeValue("STATUS_VUNAME") = User_Name
                    p_oHashPayeeValue("STATUS_FULLVUNAME") = FullUser_Name
                    p_oHashPayeeValue("STATUS_ACTION") = ""
                    p_oHashPayeeValue("BENEFICIARY_GROUP") = ""
                    ' A new empty list is stored on every refresh. Any BenefOtherAccount entries
                    ' the caller put into the earlier list are no longer reachable through this
                    ' key.
                    p_oHashPayeeValue("OTHERACCTLIST") = New List(Of BenefOtherAccount)
                Else

                    ' First fill of the beneficiary shape: every column is added, then its type is
                    ' registered. A key already present in either table makes Add throw, and the
                    ' Catch turns that into a [2027] error.
                    p_oHashPayeeValue.Add("SOURCE", "1")
                    p_oHashPayeeType.Add("SOURCE", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "BENEF_NAME", "//payment_list/payment/parties/payee/identification/identification_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_NAME", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_LABEL", "//payment_list/payment/parties/payee/identification/payee_name", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_LABEL", "STRING")

                    ' Entity_Name is used as the VPNAME value on first fill as well.
                    p_oHashPayeeValue.Add("VPNAME", Entity_Name)
                    p_oHashPayeeType.Add("VPNAME", "STRING")

                    p_oHashPayeeValue.Add("TYPE", "CREDIT AND DEBIT")
                    ' Declared INTEGER while holding the text "CREDIT AND DEBIT".
                    p_oHashPayeeType.Add("TYPE", "INTEGER")

                    p_oHashPayeeValue.Add("BENEF_BODYTYPE", "")
                    p_oHashPayeeType.Add("BENEF_BODYTYPE", "INTEGER")

                    p_oHashPayeeValue.Add("BENEF_BIRTHDATE", "")
                    ' BENEF_BIRTHDATE is the only column this method registers as DATE; it starts
                    ' as an empty string.
                    p_oHashPayeeType.Add("BENEF_BIRTHDATE", "DATE")

                    p_oHashPayeeValue.Add("BENEF_BIRTHCITY", "")
                    p_oHashPayeeType.Add("BENEF_BIRTHCITY", "STRING")

                    p_oHashPayeeValue.Add("BENEF_BIRTHCOUNTRY", "")
                    p_oHashPayeeType.Add("BENEF_BIRTHCOUNTRY", "STRING")

                    p_oHashPayeeValue.Add("AVAILABLE_FOR", "")
                    p_oHashPayeeType.Add("AVAILABLE_FOR", "STRING")

                    p_oHashPayeeValue.Add("LOCAL_OR_CENTRAL", "")
                    p_oHashPayeeType.Add("LOCAL_OR_CENTRAL", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ID_NATIONAL", "//payment_list/payment/parties/payee/identification/local_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ID_NATIONAL", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/payee/identification/other_identifier_type", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_ID_OTHER_TYPE", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/payee/identification/other_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_ID_OTHER", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_ADDRESS", "//payment_list/payment/parties/payee/identification/address", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_ADDRESS", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_POST_CODE", "//payment_list/payment/parties/payee/identification/postal_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_POST_CODE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/payee/identification/province_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_CODE_PROV", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_TOWN", "//payment_list/payment/parties/payee/identification/town", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_TOWN", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_STATE", "//payment_list/payment/parties/payee/identification/state", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_STATE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_COUNTRY", "//payment_list/payment/parties/payee/identification/country_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_COUNTRY", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_NON_RESIDENT", "//payment_list/payment/parties/payee/identification/non_resident_flag", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_NON_RESIDENT", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/payee/identification/contact", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_INTERLOCUTEUR", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_SERVICE", "//payment_list/payment/parties/payee/identification/department", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_SERVICE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/payee/identification/telephone_number", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_TELEPHONE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_FAX", "//payment_list/payment/parties/payee/identification/fax_number", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_FAX", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_EMAIL", "//payment_list/payment/parties/payee/identification/email", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_EMAIL", "STRING")

                    SetTagValue(p_oHashPayeeValue, "PROPRIO_COMPTE", "//payment_list/payment/parties/payee/identification/accountowner", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("PROPRIO_COMPTE", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "NOM_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_name", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("NOM_PROPRIO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "ADDR_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_address", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("ADDR_PROPRIO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "CP_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_postalcode", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("CP_PROPRIO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "VILLE_PROPRIO", "//payment_list/payment/parties/payee/identification/accountowner_town", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("VILLE_PROPRIO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "AUTH_NUMBER", "//payment_list/payment/parties/payee/identification/authorisation_number", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("AUTH_NUMBER", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_NAME", "//payment_list/payment/parties/payee/payee_bank/bank_name", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BANK_NAME", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BANK_ID_OTHER_TYPE", "//payment_list/payment/parties/payee/payee_bank/other_identifier_type", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BANK_ID_OTHER_TYPE", "INTEGER")

                    SetTagValue(p_oHashPayeeValue, "BANK_ID_OTHER", "//payment_list/payment/parties/payee/payee_bank/other_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BANK_ID_OTHER", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BIC_CODE", "//payment_list/payment/parties/payee/payee_bank/BIC_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BIC_CODE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BIC_CODE1", "//payment_list/payment/parties/payee/payee_bank/Code_BIC1", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BIC_CODE1", "STRING")

                    SetTagValue(p_oHashPayeeValue, "POSTAL_ACCOUNT", "//payment_list/payment/parties/payee/payee_bank/postal_account", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("POSTAL_ACCOUNT", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_POST_CO", "//payment_list/payment/parties/payee/payee_bank/postal_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BANK_POST_CO", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BANK_CODE_PROV", "//payment_list/payment/parties/payee/payee_bank/province_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BANK_CODE_PROV", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_TOWN", "//payment_list/payment/parties/payee/payee_bank/town", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BANK_TOWN", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BANK_STATE", "//payment_list/payment/parties/payee/payee_bank/state", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BANK_STATE", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_COUNTRY", "//payment_list/payment/parties/payee/payee_bank/country_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BANK_COUNTRY", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_BANK_ADDRESS", "//payment_list/payment/parties/payee/payee_bank/address", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_BANK_ADDRESS", "STRING")

                    SetTagValue(p_oHashPayeeValue, "BENEF_RIB_TYPE", "//payment_list/payment/parties/payee/payee_account/identifier_type", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_RIB_TYPE", "INTEGER")

                    ' IBAN_KEY is read here but gets no entry in the type table, unlike the
                    ' columns around it.
                    SetTagValue(p_oHashPayeeValue, "IBAN_KEY", "//payment_list/payment/parties/payee/payee_account/IBAN_key", p_objXmlDoc, False)

                    SetTagValue(p_oHashPayeeValue, "BENEF_RIB", "//payment_list/payment/parties/payee/payee_account/local_account_identifier", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("BENEF_RIB", "STRING")

                    SetTagValue(p_oHashPayeeValue, "DEVISE_ACCT", "//payment_list/payment/parties/payee/payee_account/currency_code", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("DEVISE_ACCT", "STRING")

                    SetTagValue(p_oHashPayeeValue, "DOM_ACCT", "//payment_list/payment/parties/payee/payee_account/domiciliation", p_objXmlDoc, False)
                    p_oHashPayeeType.Add("DOM_ACCT", "STRING")

                    ' Same status values as the refresh path, here added together with their
                    ' types.
                    p_oHashPayeeValue.Add("VALIDTIERS", "1")
                    p_oHashPayeeType.Add("VALIDTIERS", "INTEGER")

                    p_oHashPayeeValue.Add("STATUS_VUNAME", User_Name)
                    p_oHashPayeeType.Add("STATUS_VUNAME", "STRING")

                    p_oHashPayeeValue.Add("STATUS_FULLVUNAME", FullUser_Name)
                    p_oHashPayeeType.Add("STATUS_FULLVUNAME", "STRING")

                    p_oHashPayeeValue.Add("STATUS_ACTION", "")
                    p_oHashPayeeType.Add("STATUS_ACTION", "INTEGER")

                    p_oHashPayeeValue.Add("BENEFICIARY_GROUP", "")
                    p_oHashPayeeType.Add("BENEFICIARY_GROUP", "STRING")

                    ' OTHERACCTLIST holds a List(Of BenefOtherAccount) rather than a string. It
                    ' gets no type entry and starts empty.
                    p_oHashPayeeValue.Add("OTHERACCTLIST", New List(Of BenefOtherAccount))
                End If


            End If
        Catch excep As Exception

            ' WriteStackTrace is a class member, so it is shared across calls. The first failure
            ' seen while it is False includes the stack trace and sets the flag; later failures
            ' carry only the message. Example: a first error "Key not found" yields "[2027]Key not
            ' found<!--   at ...-->", and the next yields "[2027]Key not found". Nothing here sets
            ' the flag back to False.
            If Me.WriteStackTrace = False Then
                WriteStackTrace = True
                ' The stack trace is wrapped in an XML comment marker, after the message and
                ' [2027] prefix.
                Me.RaiseComException("[2027]" & excep.Message & "<!--" & excep.StackTrace & "-->")
            Else
                ' Once the flag is set, only the [2027] prefix and the message are passed on.
                Me.RaiseComException("[2027]" & excep.Message)
            End If
        End Try

    End Sub


#End Region

End Class

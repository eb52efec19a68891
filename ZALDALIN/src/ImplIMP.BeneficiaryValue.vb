' Fills a pair of hashtables that describe a payment's beneficiary, reading from an XPath
' navigator over the payment XML. One table holds column values keyed by name, and the other holds
' a type label (STRING, INTEGER, DATE) for each key. The method chooses one of two key layouts
' from the virtual type string. Within each layout, it takes a first-fill path or a refill path
' depending on whether the value table already has entries. The first-fill path adds both values
' and types, while later calls on the same tables only overwrite values, and any failure is
' reported through RaiseComException with a [2028] prefix.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Xml.XPath

Partial Public Class ImplIMP
    Inherits BASE

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''Name: m_GetBeneficiaryValue
    ''function: fill the beneficiary values from xml data
    ''Input: p_oHashBeneficiaryValue, p_objXmlDoc, p_oHashBeneficiaryType, p_strVirType
    ''Output: p_oHashBeneficiaryValue and p_oHashBeneficiaryType contain values and types for the beneficiary/third party
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub m_GetBeneficiaryValue(ByRef p_oHashBeneficiaryValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashBeneficiaryType As Hashtable, ByVal p_strVirType As String)
        ' Everything below runs inside one Try, so any exception ends in the single [2028] handler
        ' at the end. That includes an ArgumentException from Hashtable.Add on a duplicate key, or
        ' a ToString call on an entry that is Nothing.
        Try
            ' String.Compare with two arguments is case-sensitive, so only the exact lowercase
            ' "vts" selects the first layout. "VTS", any other text or Nothing falls through to
            ' the second layout with the BENEF_ keys.
            If (String.Compare(p_strVirType, "vts") = 0) Then
                ' A populated value table marks a refill: the keys are taken to exist from an
                ' earlier call, so values are replaced and the type table is left untouched. The
                ' True flag passed to SetTagValue appears only on the refill paths.
                If (p_oHashBeneficiaryValue.Count > 0) Then
                    SetTagValue(p_oHashBeneficiaryValue, "VPNAME", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, True)
                    ' VPNAME and NOM read the same beneficiary_name node, so after this call both
                    ' keys hold the same text.
                    SetTagValue(p_oHashBeneficiaryValue, "NOM", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "ADRESSE1", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline1", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "ADRESSE2", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline2", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "VILLE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_town", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "REGION", "//payment_list/payment/parties/beneficiary_infos/beneficiary_province", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "CODEPAYS", "//payment_list/payment/parties/beneficiary_infos/beneficiary_countrycode", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_phone", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "ID_ENTREPRISE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_nationalid", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/beneficiary_infos/beneficiary_idtype", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_id", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "NUM_FAX", "//payment_list/payment/parties/beneficiary_infos/beneficiary_fax", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "EMAILGESCO", "//payment_list/payment/parties/beneficiary_infos/beneficiary_email", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "CODE_POSTAL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_postalcode", p_objXmlDoc, True)
                Else
                    ' First fill on an empty value table: each SetTagValue call, made with the
                    ' False flag, is paired with a type entry for the same key. Hashtable.Add
                    ' throws on a duplicate key, so a type table that already holds any of these
                    ' keys sends this branch into the Catch.
                    SetTagValue(p_oHashBeneficiaryValue, "VPNAME", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, False)
                    ' Each type entry is added right after its value, so the XML-fed keys appear
                    ' in both tables in the same order.
                    p_oHashBeneficiaryType.Add("VPNAME", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "NOM", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("NOM", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "ADRESSE1", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline1", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("ADRESSE1", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "ADRESSE2", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline2", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("ADRESSE2", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "VILLE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_town", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("VILLE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "REGION", "//payment_list/payment/parties/beneficiary_infos/beneficiary_province", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("REGION", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "CODEPAYS", "//payment_list/payment/parties/beneficiary_infos/beneficiary_countrycode", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("CODEPAYS", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_phone", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("NUM_TEL_TRAVAIL", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "ID_ENTREPRISE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_nationalid", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("ID_ENTREPRISE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/beneficiary_infos/beneficiary_idtype", p_objXmlDoc, False)
                    ' TYPE_AUTRE_IDENT is the only XML-fed key in this layout typed INTEGER; its
                    ' raw text is normalised after the fill, below.
                    p_oHashBeneficiaryType.Add("TYPE_AUTRE_IDENT", "INTEGER")
                    SetTagValue(p_oHashBeneficiaryValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_id", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("ID_ENTREPRISE_OTHE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "NUM_FAX", "//payment_list/payment/parties/beneficiary_infos/beneficiary_fax", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("NUM_FAX", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "EMAILGESCO", "//payment_list/payment/parties/beneficiary_infos/beneficiary_email", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("EMAILGESCO", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "CODE_POSTAL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_postalcode", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("CODE_POSTAL", "STRING")
                    ' The following keys do not come from the XML: they are fixed defaults added
                    ' only on first fill. A refill therefore keeps whatever values these six keys
                    ' already hold.
                    p_oHashBeneficiaryValue.Add("TYPE_PARTENAIRE", "2")
                    p_oHashBeneficiaryType.Add("TYPE_PARTENAIRE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("AS_TRANSITION", "0")
                    p_oHashBeneficiaryType.Add("AS_TRANSITION", "INTEGER")
                    p_oHashBeneficiaryValue.Add("IS_CP", "0")
                    p_oHashBeneficiaryType.Add("IS_CP", "INTEGER")
                    ' ACTIONUSER gets the literal $SYSTEM$, not the instance's User_Name used by
                    ' the other layout.
                    p_oHashBeneficiaryValue.Add("ACTIONUSER", "$SYSTEM$")
                    p_oHashBeneficiaryType.Add("ACTIONUSER", "STRING")
                    p_oHashBeneficiaryValue.Add("EMET_INTERCHANGE", "0")
                    p_oHashBeneficiaryType.Add("EMET_INTERCHANGE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("NONRESIDENT", "0")
                    p_oHashBeneficiaryType.Add("NONRESIDENT", "INTEGER")
                End If
                ' Runs after either vts fill path, so a blank or whitespace-only beneficiary name
                ' is rejected on first fill and on refill alike. If the entry is Nothing, ToString
                ' raises instead, and the Catch reports that exception in place of this message.
                If String.IsNullOrWhiteSpace(p_oHashBeneficiaryValue("VPNAME").ToString()) Then
                    RaiseComException("BeneficiaryName is missing.")
                End If

                ' Normalises the identifier type, which is typed INTEGER. For example, when the
                ' stored beneficiary_idtype text is empty or only spaces, TYPE_AUTRE_IDENT ends up
                ' as "0".
                If String.IsNullOrWhiteSpace(p_oHashBeneficiaryValue("TYPE_AUTRE_IDENT").ToString()) Then
                    p_oHashBeneficiaryValue.Item("TYPE_AUTRE_IDENT") = "0"
                Else
                    ' Otherwise the raw text is replaced in place by whatever
                    ' TranslateOtherIdentifierType returns for it, so the table never keeps the
                    ' XML text for this key.
                    p_oHashBeneficiaryValue.Item("TYPE_AUTRE_IDENT") = TranslateOtherIdentifierType(p_oHashBeneficiaryValue("TYPE_AUTRE_IDENT").ToString())
                End If

            Else
                ' Second layout, used for every virtual type other than "vts". A populated table
                ' again means refill: values are assigned through Item, which sets an existing key
                ' or creates a missing one, and no type entries are written.
                If (p_oHashBeneficiaryValue.Count > 0) Then
                    ' SOURCE is forced to "1" on every call in this layout, whether the table is
                    ' new or reused.
                    p_oHashBeneficiaryValue.Item("SOURCE") = "1"
                    ' BENEF_NAME takes the identification code while BENEF_LABEL takes the
                    ' beneficiary name. This differs from the vts layout, where the name goes to
                    ' VPNAME and NOM.
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_NAME", "//payment_list/payment/parties/beneficiary_identification_code", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_LABEL", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, True)
                    ' In this layout VPNAME is the instance's Entity_Name rather than the
                    ' beneficiary name, and no blank check is made on it.
                    p_oHashBeneficiaryValue.Item("VPNAME") = Entity_Name
                    p_oHashBeneficiaryValue.Item("TYPE") = "CREDIT AND DEBIT"
                    ' Keys with no XML source are reset to empty strings on each refill, so values
                    ' left from a previous beneficiary do not survive in them.
                    p_oHashBeneficiaryValue.Item("BENEF_BODYTYPE") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BIRTHDATE") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BIRTHCITY") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BIRTHCOUNTRY") = ""
                    p_oHashBeneficiaryValue.Item("AVAILABLE_FOR") = ""
                    p_oHashBeneficiaryValue.Item("LOCAL_OR_CENTRAL") = ""
                    ' These three keys read the same nodes as ID_ENTREPRISE, TYPE_AUTRE_IDENT and
                    ' ID_ENTREPRISE_OTHE in the vts layout. Here, however, the identifier type is
                    ' stored as read, with no translation and no "0" default.
                    SetTagValue(p_oHashBeneficiaryValue, "ID_NATIONAL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_nationalid", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_idtype", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/beneficiary_infos/beneficiary_id", p_objXmlDoc, True)
                    ' Only adressline1 is read in this layout; adressline2 has no key here.
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ADDRESS", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline1", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_POST_CODE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_postalcode", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/beneficiary_infos/beneficiary_province", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_TOWN", "//payment_list/payment/parties/beneficiary_infos/beneficiary_town", p_objXmlDoc, True)
                    ' BENEF_STATE sits between town and country but has no XML source and is
                    ' blanked on every refill.
                    p_oHashBeneficiaryValue.Item("BENEF_STATE") = ""
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_COUNTRY", "//payment_list/payment/parties/beneficiary_infos/beneficiary_countrycode", p_objXmlDoc, True)
                    p_oHashBeneficiaryValue.Item("BENEF_NON_RESIDENT") = ""
                    ' BENEF_INTERLOCUTEUR and BENEF_SERVICE, like AUTH_NUMBER below, read nodes
                    ' that the vts layout never reads.
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/beneficiary_infos/beneficiary_contact", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_SERVICE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_service", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_phone", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_FAX", "//payment_list/payment/parties/beneficiary_infos/beneficiary_fax", p_objXmlDoc, True)
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_EMAIL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_email", p_objXmlDoc, True)
                    p_oHashBeneficiaryValue.Item("PROPRIO_COMPTE") = ""
                    p_oHashBeneficiaryValue.Item("NOM_PROPRIO") = ""
                    p_oHashBeneficiaryValue.Item("ADDR_PROPRIO") = ""
                    p_oHashBeneficiaryValue.Item("CP_PROPRIO") = ""
                    p_oHashBeneficiaryValue.Item("VILLE_PROPRIO") = ""
                    SetTagValue(p_oHashBeneficiaryValue, "AUTH_NUMBER", "//payment_list/payment/parties/beneficiary_infos/beneficiary_authnb", p_objXmlDoc, True)
                    ' All bank and account keys are blanked; nothing in this method reads bank
                    ' data from the XML.
                    p_oHashBeneficiaryValue.Item("BENEF_BANK_NAME") = ""
                    p_oHashBeneficiaryValue.Item("BANK_ID_OTHER_TYPE") = ""
                    p_oHashBeneficiaryValue.Item("BANK_ID_OTHER") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BIC_CODE") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BIC_CODE1") = ""
                    p_oHashBeneficiaryValue.Item("POSTAL_ACCOUNT") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BANK_POST_CO") = ""
                    p_oHashBeneficiaryValue.Item("BANK_CODE_PROV") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BANK_TOWN") = ""
                    p_oHashBeneficiaryValue.Item("BANK_STATE") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BANK_COUNTRY") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_BANK_ADDRESS") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_RIB_TYPE") = ""
                    p_oHashBeneficiaryValue.Item("IBAN_KEY") = ""
                    p_oHashBeneficiaryValue.Item("BENEF_RIB") = ""
                    p_oHashBeneficiaryValue.Item("DEVISE_ACCT") = ""
                    p_oHashBeneficiaryValue.Item("DOM_ACCT") = ""
                    ' VALIDTIERS is set to "1", and the status user fields are copied from the
                    ' instance's User_Name and FullUser_Name. The stored values therefore reflect
                    ' the instance state at the moment of this call.
                    p_oHashBeneficiaryValue.Item("VALIDTIERS") = "1"
                    p_oHashBeneficiaryValue.Item("STATUS_VUNAME") = User_Name
                    p_oHashBeneficiaryValue.Item("STATUS_FULLVUNAME") = FullUser_Name
                    p_oHashBeneficiaryValue.Item("STATUS_ACTION") = ""
                    p_oHashBeneficiaryValue.Item("BENEFICIARY_GROUP") = ""
                    ' A new empty list replaces any earlier list on each refill, so other accounts
                    ' held for a previous beneficiary are dropped.
                    p_oHashBeneficiaryValue("OTHERACCTLIST") = New List(Of BenefOtherAccount)
                Else
                    ' First fill for the second layout: the same keys as the refill path are added
                    ' with Add, each followed by its type. A key added only to the refill branch
                    ' would get a value but never a type entry, so keep both branches in step.
                    p_oHashBeneficiaryValue.Add("SOURCE", "1")
                    p_oHashBeneficiaryType.Add("SOURCE", "INTEGER")
                    ' The False flag goes with this empty-table path, as in the vts first fill.
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_NAME", "//payment_list/payment/parties/beneficiary_identification_code", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_NAME", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_LABEL", "//payment_list/payment/parties/beneficiary_name", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_LABEL", "STRING")
                    ' VPNAME is added from Entity_Name instead of being read from the XML,
                    ' matching the refill branch above.
                    p_oHashBeneficiaryValue.Add("VPNAME", Entity_Name)
                    p_oHashBeneficiaryType.Add("VPNAME", "STRING")
                    p_oHashBeneficiaryValue.Add("TYPE", "CREDIT AND DEBIT")
                    p_oHashBeneficiaryType.Add("TYPE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("BENEF_BODYTYPE", "")
                    p_oHashBeneficiaryType.Add("BENEF_BODYTYPE", "INTEGER")
                    ' BENEF_BIRTHDATE is the only key typed DATE; it starts empty because no XML
                    ' node feeds it.
                    p_oHashBeneficiaryValue.Add("BENEF_BIRTHDATE", "")
                    p_oHashBeneficiaryType.Add("BENEF_BIRTHDATE", "DATE")
                    p_oHashBeneficiaryValue.Add("BENEF_BIRTHCITY", "")
                    p_oHashBeneficiaryType.Add("BENEF_BIRTHCITY", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BIRTHCOUNTRY", "")
                    p_oHashBeneficiaryType.Add("BENEF_BIRTHCOUNTRY", "STRING")
                    p_oHashBeneficiaryValue.Add("AVAILABLE_FOR", "")
                    p_oHashBeneficiaryType.Add("AVAILABLE_FOR", "STRING")
                    p_oHashBeneficiaryValue.Add("LOCAL_OR_CENTRAL", "")
                    p_oHashBeneficiaryType.Add("LOCAL_OR_CENTRAL", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "ID_NATIONAL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_nationalid", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("ID_NATIONAL", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ID_OTHER_TYPE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_idtype", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_ID_OTHER_TYPE", "INTEGER")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ID_OTHER", "//payment_list/payment/parties/beneficiary_infos/beneficiary_id", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_ID_OTHER", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_ADDRESS", "//payment_list/payment/parties/beneficiary_infos/beneficiary_adressline1", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_ADDRESS", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_POST_CODE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_postalcode", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_POST_CODE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_CODE_PROV", "//payment_list/payment/parties/beneficiary_infos/beneficiary_province", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_CODE_PROV", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_TOWN", "//payment_list/payment/parties/beneficiary_infos/beneficiary_town", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_TOWN", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_STATE", "")
                    p_oHashBeneficiaryType.Add("BENEF_STATE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_COUNTRY", "//payment_list/payment/parties/beneficiary_infos/beneficiary_countrycode", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_COUNTRY", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_NON_RESIDENT", "")
                    ' BENEF_NON_RESIDENT is typed INTEGER but starts as an empty string, the same
                    ' pattern as the other INTEGER defaults in this branch.
                    p_oHashBeneficiaryType.Add("BENEF_NON_RESIDENT", "INTEGER")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_INTERLOCUTEUR", "//payment_list/payment/parties/beneficiary_infos/beneficiary_contact", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_INTERLOCUTEUR", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_SERVICE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_service", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_SERVICE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_TELEPHONE", "//payment_list/payment/parties/beneficiary_infos/beneficiary_phone", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_TELEPHONE", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_FAX", "//payment_list/payment/parties/beneficiary_infos/beneficiary_fax", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_FAX", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "BENEF_EMAIL", "//payment_list/payment/parties/beneficiary_infos/beneficiary_email", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("BENEF_EMAIL", "STRING")
                    ' Account-owner keys start empty; PROPRIO_COMPTE is typed INTEGER while the
                    ' other owner keys are STRING.
                    p_oHashBeneficiaryValue.Add("PROPRIO_COMPTE", "")
                    p_oHashBeneficiaryType.Add("PROPRIO_COMPTE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("NOM_PROPRIO", "")
                    p_oHashBeneficiaryType.Add("NOM_PROPRIO", "STRING")
                    p_oHashBeneficiaryValue.Add("ADDR_PROPRIO", "")
                    p_oHashBeneficiaryType.Add("ADDR_PROPRIO", "STRING")
                    p_oHashBeneficiaryValue.Add("CP_PROPRIO", "")
                    p_oHashBeneficiaryType.Add("CP_PROPRIO", "STRING")
                    p_oHashBeneficiaryValue.Add("VILLE_PROPRIO", "")
                    p_oHashBeneficiaryType.Add("VILLE_PROPRIO", "STRING")
                    SetTagValue(p_oHashBeneficiaryValue, "AUTH_NUMBER", "//payment_list/payment/parties/beneficiary_infos/beneficiary_authnb", p_objXmlDoc, False)
                    p_oHashBeneficiaryType.Add("AUTH_NUMBER", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BANK_NAME", "")
                    p_oHashBeneficiaryType.Add("BENEF_BANK_NAME", "STRING")
                    p_oHashBeneficiaryValue.Add("BANK_ID_OTHER_TYPE", "")
                    p_oHashBeneficiaryType.Add("BANK_ID_OTHER_TYPE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("BANK_ID_OTHER", "")
                    p_oHashBeneficiaryType.Add("BANK_ID_OTHER", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BIC_CODE", "")
                    p_oHashBeneficiaryType.Add("BENEF_BIC_CODE", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BIC_CODE1", "")
                    p_oHashBeneficiaryType.Add("BENEF_BIC_CODE1", "STRING")
                    p_oHashBeneficiaryValue.Add("POSTAL_ACCOUNT", "")
                    p_oHashBeneficiaryType.Add("POSTAL_ACCOUNT", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BANK_POST_CO", "")
                    p_oHashBeneficiaryType.Add("BENEF_BANK_POST_CO", "STRING")
                    p_oHashBeneficiaryValue.Add("BANK_CODE_PROV", "")
                    p_oHashBeneficiaryType.Add("BANK_CODE_PROV", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BANK_TOWN", "")
                    p_oHashBeneficiaryType.Add("BENEF_BANK_TOWN", "STRING")
                    p_oHashBeneficiaryValue.Add("BANK_STATE", "")
                    p_oHashBeneficiaryType.Add("BANK_STATE", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BANK_COUNTRY", "")
                    p_oHashBeneficiaryType.Add("BENEF_BANK_COUNTRY", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_BANK_ADDRESS", "")
                    p_oHashBeneficiaryType.Add("BENEF_BANK_ADDRESS", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_RIB_TYPE", "")
                    p_oHashBeneficiaryType.Add("BENEF_RIB_TYPE", "INTEGER")
                    p_oHashBeneficiaryValue.Add("IBAN_KEY", "")
                    p_oHashBeneficiaryType.Add("IBAN_KEY", "STRING")
                    p_oHashBeneficiaryValue.Add("BENEF_RIB", "")
                    p_oHashBeneficiaryType.Add("BENEF_RIB", "STRING")
                    p_oHashBeneficiaryValue.Add("DEVISE_ACCT", "")
                    p_oHashBeneficiaryType.Add("DEVISE_ACCT", "STRING")
                    p_oHashBeneficiaryValue.Add("DOM_ACCT", "")
                    p_oHashBeneficiaryType.Add("DOM_ACCT", "STRING")
                    ' VALIDTIERS starts at "1" here and is reset to "1" on every refill, so it
                    ' never keeps another value across calls of this layout.
                    p_oHashBeneficiaryValue.Add("VALIDTIERS", "1")
                    p_oHashBeneficiaryType.Add("VALIDTIERS", "INTEGER")
                    p_oHashBeneficiaryValue.Add("STATUS_VUNAME", User_Name)
                    p_oHashBeneficiaryType.Add("STATUS_VUNAME", "STRING")
                    p_oHashBeneficiaryValue.Add("STATUS_FULLVUNAME", FullUser_Name)
                    p_oHashBeneficiaryType.Add("STATUS_FULLVUNAME", "STRING")
                    p_oHashBeneficiaryValue.Add("STATUS_ACTION", "")
                    p_oHashBeneficiaryType.Add("STATUS_ACTION", "INTEGER")
                    p_oHashBeneficiaryValue.Add("BENEFICIARY_GROUP", "")
                    p_oHashBeneficiaryType.Add("BENEFICIARY_GROUP", "STRING")
                    ' OTHERACCTLIST is added without a matching type entry, making it the one key
                    ' in this branch present in the value table but not in the type table.
                    p_oHashBeneficiaryValue.Add("OTHERACCTLIST", New List(Of BenefOtherAccount))
                End If

            End If
        Catch ex As Exception
            ' WriteStackTrace is instance state shared across calls. The first error reported
            ' while it is False carries the stack trace wrapped in <!-- --> markers, and the flag
            ' is then set True here and never cleared, so later errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[2028]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                ' Later reports keep the same [2028] prefix as the first one but leave out the
                ' stack trace.
                RaiseComException("[2028]" & ex.Message)
            End If
        End Try
    End Sub

End Class

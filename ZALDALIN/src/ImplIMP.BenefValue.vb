' Reads one beneficiary record from a raw batch XML navigator into a pair of hashtables, and
' writes reject-report entries for beneficiaries that are turned away. GetBenefValue fills a value
' table keyed by column name. When that table is empty it also builds a parallel type table naming
' each column's data type; when it already holds entries it overwrites the same keys. After the
' fields are read, a foreign IBAN in BENEF_RIB is converted to a local account number through an
' unmanaged buffer, and the beneficiary's extra accounts are loaded into a list kept in the value
' table. m_BenefRptRej appends one XML item per rejected beneficiary to an open report writer and
' counts it, and both methods share the WriteStackTrace flag that decides whether an error message
' carries its stack trace.
Imports DTSCOMMONPAY
Imports Microsoft.VisualBasic
Imports Sage.fcs.client
Imports System.Collections
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.XPath

Partial Public Class ImplIMP
    Inherits BASE

#Region "Buisness functions"

    ''' <summary>
    ''' Importe les données dans la table temporaire.
    ''' </summary>
    ''' <param name="p_oHashBenefValue">Meta valeurs des champs.</param>
    ''' <param name="p_objXmlDoc">Xml contenant les données d'un batch brut.</param>
    ''' <param name="p_oHashBenefType">Type des champs.</param>
    Public Sub GetBenefValue(ByRef p_oHashBenefValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashBenefType As Hashtable)

        'Pointeur sur le RIB converti
        Dim l_ConvertedRibPtr As IntPtr = IntPtr.Zero
        ' l_strRib holds the BENEF_RIB value tested for an IBAN prefix; the pointer declared above
        ' stays IntPtr.Zero unless a buffer is allocated, and the Finally block tests exactly that
        ' before freeing.
        Dim l_strRib As String = ""

        Try

            ' The branch depends only on whether the value table already has entries. A populated
            ' table is overwritten through the indexer, with True as SetTagValue's last argument,
            ' while an empty table gets every key added and typed. The type table itself is not
            ' checked, so both tables must be filled together or the Add calls in the second
            ' branch hit existing keys.
            If p_oHashBenefValue.Count > 0 Then
                ' SOURCE is set to "1" on both paths, so every record read by this method carries
                ' the same source value.
                p_oHashBenefValue("SOURCE") = "1"
                'Récupération de la valeur du Libellé Court
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_NAME", "//beneficiary_list/beneficiary/identification/identification_code", p_objXmlDoc, True)
                'print De la valeur du centrale/site
                MyBase.SetTagValue(p_oHashBenefValue, "LOCAL_OR_CENTRAL", "//beneficiary_list/beneficiary/identification/identification_code/@w", p_objXmlDoc, True)

                'Récupération de la valeur du Libellé Long
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_LABEL", "//beneficiary_list/beneficiary/identification/beneficiary_name", p_objXmlDoc, True)

                'Récupération de la valeur du Propriétaire du bénéficiaire
                p_oHashBenefValue("VPNAME") = Entity_Name

                'Récupération de la valeur du Type (CPT/DET)
                MyBase.SetTagValue(p_oHashBenefValue, "TYPE", "//beneficiary_list/beneficiary/type", p_objXmlDoc, True)

                'Récupération de la valeur du credit management
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TYPELIST", "//beneficiary_list/beneficiary/identification/typelist", p_objXmlDoc, True)
                ' An empty typelist becomes "0", so the column, typed INTEGER on the first-call
                ' path, never holds an empty string; the same default is repeated there.
                If p_oHashBenefValue("BENEF_TYPELIST").ToString = "" Then p_oHashBenefValue("BENEF_TYPELIST") = "0"

                'Récupération de la valeur de la date de création du crédit critic
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TYPELISTDATE", "//beneficiary_list/beneficiary/identification/typelistdate", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BODYTYPE", "//beneficiary_list/beneficiary/identification/benef_bodytype", p_objXmlDoc, True)

                ' Each XML element maps to a fixed column key, and these keys must match the ones
                ' added on the first-call path so that overwrites land on the same entries.
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHDATE", "//beneficiary_list/beneficiary/identification/dateofbirth", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHCITY", "//beneficiary_list/beneficiary/identification/placeofbirth", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHCOUNTRY", "//beneficiary_list/beneficiary/identification/countryofbirth", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "ID_NATIONAL", "//beneficiary_list/beneficiary/identification/local_identifier", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ID_OTHER_TYPE", "//beneficiary_list/beneficiary/identification/other_identifier_type", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ID_OTHER", "//beneficiary_list/beneficiary/identification/other_identifier", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ADDRESS", "//beneficiary_list/beneficiary/identification/address", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_POST_CODE", "//beneficiary_list/beneficiary/identification/postal_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_CODE_PROV", "//beneficiary_list/beneficiary/identification/province_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TOWN", "//beneficiary_list/beneficiary/identification/town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_STATE", "//beneficiary_list/beneficiary/identification/state", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_COUNTRY", "//beneficiary_list/beneficiary/identification/country_code", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_NON_RESIDENT", "//beneficiary_list/beneficiary/identification/non_resident_flag", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_INTERLOCUTEUR", "//beneficiary_list/beneficiary/identification/contact", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_SERVICE", "//beneficiary_list/beneficiary/identification/department", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TELEPHONE", "//beneficiary_list/beneficiary/identification/telephone_number", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_FAX", "//beneficiary_list/beneficiary/identification/fax_number", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_EMAIL", "//beneficiary_list/beneficiary/identification/email", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "PROPRIO_COMPTE", "//beneficiary_list/beneficiary/identification/accountowner", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "NOM_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "ADDR_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_address", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "CP_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_postalcode", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "VILLE_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "AUTH_NUMBER", "//beneficiary_list/beneficiary/identification/authorisation_number", p_objXmlDoc, True)

                ' Bank fields come from the beneficiary_bank element, and account fields further
                ' down come from beneficiary_account.
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_NAME", "//beneficiary_list/beneficiary/beneficiary_bank/bank_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_ID_OTHER_TYPE", "//beneficiary_list/beneficiary/beneficiary_bank/other_identifier_type", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_ID_OTHER", "//beneficiary_list/beneficiary/beneficiary_bank/other_identifier", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIC_CODE", "//beneficiary_list/beneficiary/beneficiary_bank/BIC_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIC_CODE1", "//beneficiary_list/beneficiary/beneficiary_bank/Code_BIC1", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "POSTAL_ACCOUNT", "//beneficiary_list/beneficiary/beneficiary_bank/postal_account", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_POST_CO", "//beneficiary_list/beneficiary/beneficiary_bank/postal_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_CODE_PROV", "//beneficiary_list/beneficiary/beneficiary_bank/province_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_TOWN", "//beneficiary_list/beneficiary/beneficiary_bank/town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_STATE", "//beneficiary_list/beneficiary/beneficiary_bank/state", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_COUNTRY", "//beneficiary_list/beneficiary/beneficiary_bank/country_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_ADDRESS", "//beneficiary_list/beneficiary/beneficiary_bank/address", p_objXmlDoc, True)

                ' BENEF_RIB_TYPE is stored as read; the IBAN conversion after both branches does
                ' not consult it and decides from BENEF_RIB's prefix and length alone.
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_RIB_TYPE", "//beneficiary_list/beneficiary/beneficiary_account/identifier_type", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "IBAN_KEY", "//beneficiary_list/beneficiary/beneficiary_account/IBAN_key", p_objXmlDoc, True)
                ' BENEF_RIB is stored here as written in the XML; if it matches one of the listed
                ' IBAN formats, it is replaced after both branches.
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_RIB", "//beneficiary_list/beneficiary/beneficiary_account/local_account_identifier", p_objXmlDoc, True)

                MyBase.SetTagValue(p_oHashBenefValue, "DEVISE_ACCT", "//beneficiary_list/beneficiary/beneficiary_account/currency_code", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashBenefValue, "DOM_ACCT", "//beneficiary_list/beneficiary/beneficiary_account/domiciliation", p_objXmlDoc, True)

                ' Status columns are reset for each record: VALIDTIERS and STATUS_ACTION become
                ' empty, and the current user's short and full names are taken from the instance.
                p_oHashBenefValue("VALIDTIERS") = ""
                p_oHashBenefValue("STATUS_VUNAME") = User_Name
                p_oHashBenefValue("STATUS_FULLVUNAME") = FullUser_Name
                p_oHashBenefValue("STATUS_ACTION") = ""

                'Récupération de la valeur de la devise groupe bénéficiaire
                MyBase.SetTagValue(p_oHashBenefValue, "BENEFICIARY_GROUP", "//beneficiary_list/beneficiary/beneficiary_group", p_objXmlDoc, True)

                'Récupération de la valeur de Disponible pour (Mail ou contrôle de gestion)
                MyBase.SetTagValue(p_oHashBenefValue, "AVAILABLE_FOR", "//beneficiary_list/beneficiary/available_for", p_objXmlDoc, True)

                ' A fresh empty list replaces any list left by the previous record, so extra
                ' accounts never carry over; m_SetBenefOtherAcct fills it after the IBAN step.
                p_oHashBenefValue("OTHERACCTLIST") = New List(Of BenefOtherAccount)

            Else
                ' First-call path. Hashtable.Add throws on an existing key, so this path needs
                ' both tables empty, and most columns get a value entry followed by a type entry.
                p_oHashBenefValue.Add("SOURCE", "1")
                ' The type strings recorded on this path are STRING, INTEGER, DATE and DATETIME,
                ' one per column key.
                p_oHashBenefType.Add("SOURCE", "INTEGER")

                'Récupération de la valeur du Libellé Court
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_NAME", "//beneficiary_list/beneficiary/identification/identification_code", p_objXmlDoc, False)
                ' A key added to the value table with no matching Add on the type table has no
                ' type entry; that is the case for LOCAL_OR_CENTRAL, IBAN_KEY, BENEFICIARY_GROUP,
                ' AVAILABLE_FOR and OTHERACCTLIST.
                p_oHashBenefType.Add("BENEF_NAME", "STRING")
                'print De la valeur du centrale/site
                MyBase.SetTagValue(p_oHashBenefValue, "LOCAL_OR_CENTRAL", "//beneficiary_list/beneficiary/identification/identification_code/@w", p_objXmlDoc, True)

                'Récupération de la valeur du Libellé Long
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_LABEL", "//beneficiary_list/beneficiary/identification/beneficiary_name", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_LABEL", "STRING")

                'Récupération de la valeur du Propriétaire du bénéficiaire
                p_oHashBenefValue.Add("VPNAME", Entity_Name)
                ' VPNAME comes from the instance's Entity_Name rather than from the XML.
                p_oHashBenefType.Add("VPNAME", "STRING")

                'Récupération de la valeur du Type (CPT/DET)
                MyBase.SetTagValue(p_oHashBenefValue, "TYPE", "//beneficiary_list/beneficiary/type", p_objXmlDoc, False)
                p_oHashBenefType.Add("TYPE", "INTEGER")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TYPELIST", "//beneficiary_list/beneficiary/identification/typelist", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_TYPELIST", "INTEGER")
                ' Same empty-to-"0" default as on the update path, applied after the INTEGER type
                ' is registered.
                If p_oHashBenefValue("BENEF_TYPELIST").ToString = "" Then p_oHashBenefValue("BENEF_TYPELIST") = "0"
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TYPELISTDATE", "//beneficiary_list/beneficiary/identification/typelistdate", p_objXmlDoc, False)
                ' BENEF_TYPELISTDATE is typed DATETIME, while BENEF_BIRTHDATE below is typed DATE.
                p_oHashBenefType.Add("BENEF_TYPELISTDATE", "DATETIME")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BODYTYPE", "//beneficiary_list/beneficiary/identification/benef_bodytype", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BODYTYPE", "INTEGER")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHDATE", "//beneficiary_list/beneficiary/identification/dateofbirth", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BIRTHDATE", "DATE")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHCITY", "//beneficiary_list/beneficiary/identification/placeofbirth", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BIRTHCITY", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIRTHCOUNTRY", "//beneficiary_list/beneficiary/identification/countryofbirth", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BIRTHCOUNTRY", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "ID_NATIONAL", "//beneficiary_list/beneficiary/identification/local_identifier", p_objXmlDoc, False)
                p_oHashBenefType.Add("ID_NATIONAL", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ID_OTHER_TYPE", "//beneficiary_list/beneficiary/identification/other_identifier_type", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_ID_OTHER_TYPE", "INTEGER")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ID_OTHER", "//beneficiary_list/beneficiary/identification/other_identifier", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_ID_OTHER", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_ADDRESS", "//beneficiary_list/beneficiary/identification/address", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_ADDRESS", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_POST_CODE", "//beneficiary_list/beneficiary/identification/postal_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_POST_CODE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_CODE_PROV", "//beneficiary_list/beneficiary/identification/province_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_CODE_PROV", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TOWN", "//beneficiary_list/beneficiary/identification/town", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_TOWN", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_STATE", "//beneficiary_list/beneficiary/identification/state", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_STATE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_COUNTRY", "//beneficiary_list/beneficiary/identification/country_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_COUNTRY", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_NON_RESIDENT", "//beneficiary_list/beneficiary/identification/non_resident_flag", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_NON_RESIDENT", "INTEGER")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_INTERLOCUTEUR", "//beneficiary_list/beneficiary/identification/contact", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_INTERLOCUTEUR", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_SERVICE", "//beneficiary_list/beneficiary/identification/department", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_SERVICE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_TELEPHONE", "//beneficiary_list/beneficiary/identification/telephone_number", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_TELEPHONE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_FAX", "//beneficiary_list/beneficiary/identification/fax_number", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_FAX", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_EMAIL", "//beneficiary_list/beneficiary/identification/email", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_EMAIL", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "PROPRIO_COMPTE", "//beneficiary_list/beneficiary/identification/accountowner", p_objXmlDoc, False)
                p_oHashBenefType.Add("PROPRIO_COMPTE", "INTEGER")
                MyBase.SetTagValue(p_oHashBenefValue, "NOM_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_name", p_objXmlDoc, False)
                p_oHashBenefType.Add("NOM_PROPRIO", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "ADDR_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_address", p_objXmlDoc, False)
                p_oHashBenefType.Add("ADDR_PROPRIO", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "CP_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_postalcode", p_objXmlDoc, False)
                p_oHashBenefType.Add("CP_PROPRIO", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "VILLE_PROPRIO", "//beneficiary_list/beneficiary/identification/accountowner_town", p_objXmlDoc, False)
                p_oHashBenefType.Add("VILLE_PROPRIO", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "AUTH_NUMBER", "//beneficiary_list/beneficiary/identification/authorisation_number", p_objXmlDoc, False)
                p_oHashBenefType.Add("AUTH_NUMBER", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_NAME", "//beneficiary_list/beneficiary/beneficiary_bank/bank_name", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BANK_NAME", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_ID_OTHER_TYPE", "//beneficiary_list/beneficiary/beneficiary_bank/other_identifier_type", p_objXmlDoc, False)
                p_oHashBenefType.Add("BANK_ID_OTHER_TYPE", "INTEGER")
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_ID_OTHER", "//beneficiary_list/beneficiary/beneficiary_bank/other_identifier", p_objXmlDoc, False)
                p_oHashBenefType.Add("BANK_ID_OTHER", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIC_CODE", "//beneficiary_list/beneficiary/beneficiary_bank/BIC_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BIC_CODE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BIC_CODE1", "//beneficiary_list/beneficiary/beneficiary_bank/Code_BIC1", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BIC_CODE1", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "POSTAL_ACCOUNT", "//beneficiary_list/beneficiary/beneficiary_bank/postal_account", p_objXmlDoc, False)
                p_oHashBenefType.Add("POSTAL_ACCOUNT", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_POST_CO", "//beneficiary_list/beneficiary/beneficiary_bank/postal_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BANK_POST_CO", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_CODE_PROV", "//beneficiary_list/beneficiary/beneficiary_bank/province_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BANK_CODE_PROV", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_TOWN", "//beneficiary_list/beneficiary/beneficiary_bank/town", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BANK_TOWN", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BANK_STATE", "//beneficiary_list/beneficiary/beneficiary_bank/state", p_objXmlDoc, False)
                p_oHashBenefType.Add("BANK_STATE", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_COUNTRY", "//beneficiary_list/beneficiary/beneficiary_bank/country_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BANK_COUNTRY", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_BANK_ADDRESS", "//beneficiary_list/beneficiary/beneficiary_bank/address", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_BANK_ADDRESS", "STRING")

                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_RIB_TYPE", "//beneficiary_list/beneficiary/beneficiary_account/identifier_type", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_RIB_TYPE", "INTEGER")

                ' IBAN_KEY is read into the value table but, unlike the fields around it, gets no
                ' type entry.
                MyBase.SetTagValue(p_oHashBenefValue, "IBAN_KEY", "//beneficiary_list/beneficiary/beneficiary_account/IBAN_key", p_objXmlDoc, False)
                MyBase.SetTagValue(p_oHashBenefValue, "BENEF_RIB", "//beneficiary_list/beneficiary/beneficiary_account/local_account_identifier", p_objXmlDoc, False)
                p_oHashBenefType.Add("BENEF_RIB", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "DEVISE_ACCT", "//beneficiary_list/beneficiary/beneficiary_account/currency_code", p_objXmlDoc, False)
                p_oHashBenefType.Add("DEVISE_ACCT", "STRING")
                MyBase.SetTagValue(p_oHashBenefValue, "DOM_ACCT", "//beneficiary_list/beneficiary/beneficiary_account/domiciliation", p_objXmlDoc, False)
                p_oHashBenefType.Add("DOM_ACCT", "STRING")

                'Ajout des champs réservés au statut
                p_oHashBenefValue.Add("VALIDTIERS", "")
                ' VALIDTIERS and STATUS_ACTION are typed INTEGER but start as empty strings, as on
                ' the update path.
                p_oHashBenefType.Add("VALIDTIERS", "INTEGER")
                p_oHashBenefValue.Add("STATUS_VUNAME", User_Name)
                p_oHashBenefType.Add("STATUS_VUNAME", "STRING")
                p_oHashBenefValue.Add("STATUS_FULLVUNAME", FullUser_Name)
                p_oHashBenefType.Add("STATUS_FULLVUNAME", "STRING")
                p_oHashBenefValue.Add("STATUS_ACTION", "")
                p_oHashBenefType.Add("STATUS_ACTION", "INTEGER")

                'Récupération de la valeur de la devise groupe bénéficiaire
                MyBase.SetTagValue(p_oHashBenefValue, "BENEFICIARY_GROUP", "//beneficiary_list/beneficiary/beneficiary_group", p_objXmlDoc, False)

                'Récupération de la valeur de Disponible pour (Mail ou contrôle de gestion)
                MyBase.SetTagValue(p_oHashBenefValue, "AVAILABLE_FOR", "//beneficiary_list/beneficiary/available_for", p_objXmlDoc, False)

                ' The list is stored by reference, so filling the variable taken from the table
                ' after the IBAN step fills this same entry.
                p_oHashBenefValue.Add("OTHERACCTLIST", New List(Of BenefOtherAccount))

            End If

            '------------------------------------------------------------------
            'Conversion du RIB étranger en local si nécessaire
            '------------------------------------------------------------------
            l_strRib = p_oHashBenefValue("BENEF_RIB").ToString()
            'RIB européens : Belgique (BE), Suisse (CH), ...
            If (l_strRib.Length = 16 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "BE") = 0) _
            OrElse (l_strRib.Length = 21 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "CH") = 0) _
            OrElse (l_strRib.Length = 24 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "CZ") = 0) _
            OrElse (l_strRib.Length = 22 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "DE") = 0) _
            OrElse (l_strRib.Length = 24 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "ES") = 0) _
            OrElse (l_strRib.Length = 27 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "FR") = 0) _
            OrElse (l_strRib.Length = 22 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "GB") = 0) _
            OrElse (l_strRib.Length = 22 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "IE") = 0) _
            OrElse (l_strRib.Length = 27 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "IT") = 0) _
            OrElse (l_strRib.Length = 18 _
                    AndAlso String.Compare(l_strRib.Substring(0, 2), "NL") = 0) Then
                'Allocate pointer for converted IBAN
                l_ConvertedRibPtr = Marshal.AllocHGlobal(l_strRib.Length)
                ' The buffer has one byte per IBAN character and is zeroed first. Because the call
                ' below may use only Length - 1 bytes, the last byte stays zero if the callee
                ' keeps within that limit, and it ends the ANSI string read back on success. Only
                ' a value whose length matches its country prefix gets here: a 27-character value
                ' starting with "FR" gives a 27-byte buffer and a limit of 26. String.Compare is
                ' case-sensitive, so a lowercase "fr" is left unconverted.
                ZeroMemory(l_ConvertedRibPtr, CUInt(l_strRib.Length))

                'Call to function ExtractSbeAccountFromIBAN
                Dim status As Integer
                ' Only the IBAN and the output buffer are passed; the other pointer arguments are
                ' IntPtr.Zero with zero sizes. A status of 0 means success, and any other value is
                ' reported below.
                status = ExtractSbeAccountFromIBAN(l_strRib, l_ConvertedRibPtr, l_strRib.Length - 1, IntPtr.Zero, 0, IntPtr.Zero, 0)

                If status = 0 Then 'Succeed
                    ' PtrToStringAnsi reads up to the first zero byte, and the converted local
                    ' account replaces the IBAN under BENEF_RIB.
                    p_oHashBenefValue("BENEF_RIB") = Marshal.PtrToStringAnsi(l_ConvertedRibPtr)

                Else 'An error has occurred
                    ' The message is ERROR5 followed by the numeric status; for example, status 3
                    ' appends "3". The buffer is still released by the Finally block.
                    RaiseComException(ERROR5 & CStr(status))
                End If
            End If

            ' Either branch has stored this list in the table. m_SetBenefOtherAcct fills it from
            ' the XML, and since it is the same object, the table sees the added accounts.
            Dim OtherAcctList As List(Of BenefOtherAccount) = p_oHashBenefValue("OTHERACCTLIST")
            m_SetBenefOtherAcct(OtherAcctList, p_objXmlDoc)

        Catch e As Exception
            ' WriteStackTrace is an instance flag shared with m_BenefRptRej. The first error that
            ' reaches either handler while the flag is false carries the stack trace inside an XML
            ' comment, and once the flag is set, later errors carry only the message under the
            ' [14003] code.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14003]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[14003]" & e.Message)
            End If
        Finally
            ' This runs on success and failure alike. The pointer is non-zero only when a buffer
            ' was allocated, so records without a matching IBAN free nothing.
            If l_ConvertedRibPtr <> IntPtr.Zero Then
                Marshal.FreeHGlobal(l_ConvertedRibPtr)
            End If
            l_strRib = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Appends one benef/item fragment for the beneficiary in p_objXmlDoc to the open reject report
    ''' and raises the caller's reject count. p_strMotif and p_intI become the m and r attributes,
    ''' and p_strErrDesc becomes the err element. The writer is neither flushed nor closed here, so
    ''' the caller keeps ownership of it.
    ''' </summary>
    Private Sub m_BenefRptRej(ByRef p_objXmlDoc As XPathNavigator, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer)

        Dim l_elNode As XPathNavigator = Nothing

        Try

            'le nom du tiers
            p_hwdRptRejectFile.WriteLine("<benef><item m=""{0}"" r=""{1}"">", p_strMotif.ToString(), p_intI.ToString())
            ' The error text goes into a CDATA section, so characters such as < and & in it need
            ' no escaping.
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString())
            ' The class element alternates with the row index: even values such as 0 or 2 give
            ' clsRqLstLight, and odd values such as 1 or 3 give clsRqLst. A negative odd index
            ' gives a remainder of -1, which is non-zero, so it also gets clsRqLst.
            If p_intI Mod 2 = 0 Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' Paths start with //, so each value comes from the first matching node in the whole
            ' document. As with the country and account below, a missing node is written as "?".
            Dim l_elName As XPathNavigator = p_objXmlDoc.SelectSingleNode("//beneficiary_list/beneficiary/identification/beneficiary_name")
            ' l_elNode is reused for each field below, while the name keeps its own navigator
            ' because both values are needed in one line.
            l_elNode = p_objXmlDoc.SelectSingleNode("//beneficiary_list/beneficiary/identification/identification_code")
            ' b_name joins code and name with a hyphen. Code X1 with name Supplier gives
            ' "X1-Supplier", and a missing code element gives "?-Supplier".
            p_hwdRptRejectFile.WriteLine("<b_name><![CDATA[{0}-{1}]]></b_name>", If(l_elNode Is Nothing, "?", l_elNode.Value), If(l_elName Is Nothing, "?", l_elName.Value))
            'Le Pays du Bénéficaire (Compte)
            l_elNode = p_objXmlDoc.SelectSingleNode("//beneficiary_list/beneficiary/beneficiary_bank/country_code")
            ' The reported country is the bank's country_code, not the beneficiary's own address
            ' country.
            If l_elNode Is Nothing Then
                p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[?]]></b_bank_country>")
            Else
                p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[{0}]]></b_bank_country>", l_elNode.Value)
            End If

            'Le compte du bénéficiaire (N° RIB)
            l_elNode = p_objXmlDoc.SelectSingleNode("//beneficiary_list/beneficiary/beneficiary_account/local_account_identifier")
            ' The account is read straight from the XML, so an IBAN that GetBenefValue converted
            ' still appears here in its original form.
            If l_elNode Is Nothing Then
                p_hwdRptRejectFile.WriteLine("<b_rib><![CDATA[?]]></b_rib>")
            Else
                p_hwdRptRejectFile.WriteLine("<b_rib><![CDATA[{0}]]></b_rib>", l_elNode.Value)
            End If
            ' The closing tags are written last. If any write above throws, the fragment is left
            ' open and the count is not incremented.
            p_hwdRptRejectFile.WriteLine("</item></benef>")
            l_elNode = Nothing

            ' p_iNbOfRej is passed ByRef, so the caller's count rises by one for each entry that
            ' is written in full.
            p_iNbOfRej += 1

        Catch e As Exception

            l_elNode = Nothing

            ' Same shared-flag rule as in GetBenefValue, reported under code [14005].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14005]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[14005]" & e.Message)
            End If
        End Try

    End Sub

#End Region

End Class

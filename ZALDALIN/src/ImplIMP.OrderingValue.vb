' Reads the ordering customer's party fields from a payment XML document into a value hashtable,
' using one XPath per key. It works in two modes chosen by whether the value table is empty. On an
' empty table, it also records a STRING or INTEGER type for each key in a second table and adds
' fixed default entries. On a non-empty table, it only refreshes the XML-backed values through
' SetTagValue with its last argument True. Both modes then check the name, normalize two code
' fields, and turn any failure into a COM exception tagged [2030].
Partial Public Class ImplIMP
    Inherits BASE

#Region "---> GETTAGS"

    ''' <summary>
    ''' Precondition: when p_oHashOrderingValue is empty, p_oHashOrderingType must not already hold
    ''' any of these keys. Hashtable.Add throws ArgumentException on a duplicate key, and the Catch
    ''' below would report that as a [2030] error.
    ''' </summary>
    Private Sub m_GetOrderingValue(ByRef p_oHashOrderingValue As Hashtable, ByRef p_objXmlDoc As System.Xml.XPath.XPathNavigator, ByRef p_oHashOrderingType As Hashtable)
        Try
            ' A non-empty value table counts as already filled, so this branch never touches the
            ' type table or the defaults. That avoids the duplicate-key failures that the Add
            ' calls in the Else branch would raise.
            If p_oHashOrderingValue.Count > 0 Then
                ' VPNAME and NOM read the same orderingcustomer_name node, so both keys end up
                ' holding the same text.
                MyBase.SetTagValue(p_oHashOrderingValue, "VPNAME", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "NOM", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "ID_ENTREPRISE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_nationalId", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_idtype", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_id", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "ADRESSE1", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_adressline1", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "ADRESSE2", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_adressline2", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "VILLE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_town", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "ETAT", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_state", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "REGION", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_province", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "CODEPAYS", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_country", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_phone", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "NUM_FAX", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_fax", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "EMAILGESCO", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_email", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "EMET_INTERCHANGE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_issuerindicator", p_objXmlDoc, True)
                MyBase.SetTagValue(p_oHashOrderingValue, "CODE_POSTAL", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_postalcode", p_objXmlDoc, True)
            Else
                ' In the first-fill branch, each SetTagValue call gets False as its last argument
                ' and is followed by the type entry for the same key. This keeps the two tables'
                ' keys paired one to one.
                MyBase.SetTagValue(p_oHashOrderingValue, "VPNAME", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, False)
                p_oHashOrderingType.Add("VPNAME", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "NOM", "//payment_list/payment/parties/orderingcustomer_name", p_objXmlDoc, False)
                p_oHashOrderingType.Add("NOM", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "ID_ENTREPRISE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_nationalId", p_objXmlDoc, False)
                p_oHashOrderingType.Add("ID_ENTREPRISE", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_idtype", p_objXmlDoc, False)
                ' TYPE_AUTRE_IDENT is typed INTEGER here because the normalization after the If
                ' replaces it with "0" or with the result of TranslateOtherIdentifierType.
                p_oHashOrderingType.Add("TYPE_AUTRE_IDENT", "INTEGER")
                MyBase.SetTagValue(p_oHashOrderingValue, "ID_ENTREPRISE_OTHE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_id", p_objXmlDoc, False)
                p_oHashOrderingType.Add("ID_ENTREPRISE_OTHE", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "ADRESSE1", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_adressline1", p_objXmlDoc, False)
                p_oHashOrderingType.Add("ADRESSE1", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "ADRESSE2", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_adressline2", p_objXmlDoc, False)
                p_oHashOrderingType.Add("ADRESSE2", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "VILLE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_town", p_objXmlDoc, False)
                p_oHashOrderingType.Add("VILLE", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "ETAT", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_state", p_objXmlDoc, False)
                p_oHashOrderingType.Add("ETAT", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "REGION", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_province", p_objXmlDoc, False)
                p_oHashOrderingType.Add("REGION", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "CODEPAYS", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_country", p_objXmlDoc, False)
                p_oHashOrderingType.Add("CODEPAYS", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_phone", p_objXmlDoc, False)
                p_oHashOrderingType.Add("NUM_TEL_TRAVAIL", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "NUM_FAX", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_fax", p_objXmlDoc, False)
                p_oHashOrderingType.Add("NUM_FAX", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "EMAILGESCO", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_email", p_objXmlDoc, False)
                p_oHashOrderingType.Add("EMAILGESCO", "STRING")
                MyBase.SetTagValue(p_oHashOrderingValue, "EMET_INTERCHANGE", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_issuerindicator", p_objXmlDoc, False)
                ' EMET_INTERCHANGE is also typed INTEGER; a blank value is replaced by "0" after
                ' the If.
                p_oHashOrderingType.Add("EMET_INTERCHANGE", "INTEGER")
                MyBase.SetTagValue(p_oHashOrderingValue, "CODE_POSTAL", "//payment_list/payment/parties/orderingcustomer_infos/orderingcustomer_postalcode", p_objXmlDoc, False)
                p_oHashOrderingType.Add("CODE_POSTAL", "STRING")

                'Default values
                p_oHashOrderingValue.Add("TYPE_PARTENAIRE", "2")
                p_oHashOrderingType.Add("TYPE_PARTENAIRE", "INTEGER")
                ' The default keys have no XPath. They are added only on the first fill, and the
                ' refresh branch does not re-add them, so their values stay as set here.
                p_oHashOrderingValue.Add("AS_TRANSITION", "0")
                p_oHashOrderingType.Add("AS_TRANSITION", "INTEGER")
                p_oHashOrderingValue.Add("IS_CP", "0")
                p_oHashOrderingType.Add("IS_CP", "INTEGER")
                ' The user marker is stored as a literal string, unlike the other defaults, which
                ' are numeric strings typed INTEGER.
                p_oHashOrderingValue.Add("ACTIONUSER", "$SYSTEM$")
                p_oHashOrderingType.Add("ACTIONUSER", "STRING")
                p_oHashOrderingValue.Add("NONRESIDENT", "0")
                p_oHashOrderingType.Add("NONRESIDENT", "INTEGER")
            End If

            ' This check runs after both branches. If the VPNAME key were absent, the Hashtable
            ' indexer would return Nothing and ToString would throw, which the Catch also reports
            ' as [2030].
            If String.IsNullOrWhiteSpace(p_oHashOrderingValue("VPNAME").ToString()) Then RaiseComException("InitiatingPartyName is missing.")
            ' Blank or whitespace-only input, such as "  ", becomes "0". Any other value is passed
            ' through TranslateOtherIdentifierType, and its result replaces the raw XML text.
            If String.IsNullOrWhiteSpace(p_oHashOrderingValue("TYPE_AUTRE_IDENT").ToString()) Then
                p_oHashOrderingValue("TYPE_AUTRE_IDENT") = "0"
            Else
                p_oHashOrderingValue("TYPE_AUTRE_IDENT") = MyBase.TranslateOtherIdentifierType(p_oHashOrderingValue("TYPE_AUTRE_IDENT").ToString())
            End If
            ' Unlike TYPE_AUTRE_IDENT, a non-blank EMET_INTERCHANGE is kept exactly as read, with
            ' no translation.
            If String.IsNullOrWhiteSpace(p_oHashOrderingValue("EMET_INTERCHANGE").ToString()) Then
                p_oHashOrderingValue("EMET_INTERCHANGE") = "0"
            End If

        Catch ex As Exception
            ' WriteStackTrace is shared state that this method sets but never resets. Only the
            ' first failure that finds it False gets the stack trace appended, and every later
            ' failure reports just the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' For example, a message "X" becomes "[2030]X<!--" followed by the stack trace and
                ' "-->", so the trace travels inside an XML-comment marker.
                RaiseComException("[2030]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                ' Later errors keep the same [2030] prefix without the trace, so callers can match
                ' on the code either way.
                RaiseComException("[2030]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

End Class

' Builds two column/value tables from a payment XML document read through XPath: one for the payor
' bank agency and one for the direct-debit mandate, each paired with a table of column types. Both
' methods follow the same pattern. An empty value table gets every column filled and its type
' registered, plus fixed system columns, while a non-empty one only has its XML-backed columns set
' again and its types left as they were. Each method then converts coded fields and raises errors
' for missing required data. Exceptions are re-raised with a numeric prefix, and the shared
' WriteStackTrace flag lets only the first one carry a stack trace.
Imports System.Xml.XPath

Partial Public Class ImplIMP
	Inherits BASE

#Region "Table AGENCEPAYOR"
	''' <summary>
	''' FSII-4923 - Création de la table agencepayor
	''' </summary>
	Private Sub m_GetAgencePayorValue(ByRef p_oHashAgencePayorValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashAgencePayorType As Hashtable, p_strVirType As String)

		Try
			' Direct-debit payments ("prelev", compared case-sensitively) leave both tables
			' untouched; every other transfer type fills the payor agency.
			If String.Compare(p_strVirType, "prelev") <> 0 Then

				' A non-empty value table is treated as already built, so this branch only sets
				' the XML-backed values again, passing True to SetTagValue, and registers no
				' types.
				If p_oHashAgencePayorValue.Count > 0 Then
					SetTagValue(p_oHashAgencePayorValue, "LIBAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_name", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "IDBIC", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "IDAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_nationalid", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "ADRESSE1", "//payment_list/payment/parties/payor_bank/payor_bank_adressline1", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "ADRESSE2", "//payment_list/payment/parties/payor_bank/payor_bank_adressline2", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "ADRESSE3", "//payment_list/payment/parties/payor_bank/payor_bank_town", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "ETAT", "//payment_list/payment/parties/payor_bank/payor_bank_state", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "CODEPAYS", "//payment_list/payment/parties/payor_bank/payor_bank_countrycode", p_objXmlDoc, True)

					SetTagValue(p_oHashAgencePayorValue, "CODEBANK", "//payment_list/payment/parties/payor_bank/payor_bank_bankid", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "CODEGUICHET", "//payment_list/payment/parties/payor_bank/payor_bank_branchid", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "TELEPHONE", "//payment_list/payment/parties/payor_bank/payor_bank_phone", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "FAX", "//payment_list/payment/parties/payor_bank/payor_bank_fax", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payor_bank/payor_bank_idtype", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "IDAGENCE_OTHER", "//payment_list/payment/parties/payor_bank/payor_bank_id", p_objXmlDoc, True)
					SetTagValue(p_oHashAgencePayorValue, "DOMICILIATION", "//payment_list/payment/parties/payor_bank/payor_bank_domiciliation", p_objXmlDoc, True)

					SetTagValue(p_oHashAgencePayorValue, "LIBBANK", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, True)
				Else
					' On the first pass each value is set with False and its column type is
					' registered right after. Hashtable.Add throws on a duplicate key, so the type
					' table must not already hold these keys.
					SetTagValue(p_oHashAgencePayorValue, "LIBAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_name", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("LIBAGENCE", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "IDBIC", "//payment_list/payment/parties/payor_bank/payor_bank_bic", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("IDBIC", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "IDAGENCE", "//payment_list/payment/parties/payor_bank/payor_bank_nationalid", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("IDAGENCE", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "ADRESSE1", "//payment_list/payment/parties/payor_bank/payor_bank_adressline1", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("ADRESSE1", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "ADRESSE2", "//payment_list/payment/parties/payor_bank/payor_bank_adressline2", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("ADRESSE2", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "ADRESSE3", "//payment_list/payment/parties/payor_bank/payor_bank_town", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("ADRESSE3", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "ETAT", "//payment_list/payment/parties/payor_bank/payor_bank_state", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("ETAT", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "CODEPAYS", "//payment_list/payment/parties/payor_bank/payor_bank_countrycode", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("CODEPAYS", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "CODEBANK", "//payment_list/payment/parties/payor_bank/payor_bank_bankid", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("CODEBANK", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "CODEGUICHET", "//payment_list/payment/parties/payor_bank/payor_bank_branchid", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("CODEGUICHET", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "TELEPHONE", "//payment_list/payment/parties/payor_bank/payor_bank_phone", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("TELEPHONE", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "FAX", "//payment_list/payment/parties/payor_bank/payor_bank_fax", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("FAX", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "TYPE_AUTRE_IDENT", "//payment_list/payment/parties/payor_bank/payor_bank_idtype", p_objXmlDoc, False)
					' TYPE_AUTRE_IDENT is the only XML-backed column typed INTEGER here, which is
					' why its text is turned into a number further down.
					p_oHashAgencePayorType.Add("TYPE_AUTRE_IDENT", "INTEGER")

					SetTagValue(p_oHashAgencePayorValue, "IDAGENCE_OTHER", "//payment_list/payment/parties/payor_bank/payor_bank_id", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("IDAGENCE_OTHER", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "DOMICILIATION", "//payment_list/payment/parties/payor_bank/payor_bank_domiciliation", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("DOMICILIATION", "STRING")

					' CODEAGENCE starts empty only so that the key and its type exist; its value
					' is overwritten with IDBIC further down on every pass.
					p_oHashAgencePayorValue.Add("CODEAGENCE", "")
					p_oHashAgencePayorType.Add("CODEAGENCE", "STRING")

					SetTagValue(p_oHashAgencePayorValue, "LIBBANK", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, False)
					p_oHashAgencePayorType.Add("LIBBANK", "STRING")

					' VPNAME_ORIGIN and VISIBILITY are added only on the first pass and are not
					' set again afterwards.
					p_oHashAgencePayorValue.Add("VPNAME_ORIGIN", Entity_Name)
					p_oHashAgencePayorType.Add("VPNAME_ORIGIN", "STRING")

					p_oHashAgencePayorValue.Add("VISIBILITY", "1")
					p_oHashAgencePayorType.Add("VISIBILITY", "INTEGER")
				End If

				' A blank or whitespace-only identifier type becomes "0"; any other text is passed
				' to TranslateOtherIdentifierType, and its result replaces the text.
				If String.IsNullOrWhiteSpace(p_oHashAgencePayorValue("TYPE_AUTRE_IDENT").ToString()) Then
					p_oHashAgencePayorValue("TYPE_AUTRE_IDENT") = "0"
				Else
					p_oHashAgencePayorValue("TYPE_AUTRE_IDENT") = TranslateOtherIdentifierType(p_oHashAgencePayorValue("TYPE_AUTRE_IDENT").ToString())
				End If

				' The agency code is always a copy of the BIC, so a missing BIC leaves CODEAGENCE
				' blank.
				p_oHashAgencePayorValue("CODEAGENCE") = p_oHashAgencePayorValue("IDBIC")
				' Only files whose original format is JSON reject a blank BIC; for other formats
				' the empty CODEAGENCE is kept.
				If String.IsNullOrWhiteSpace(p_oHashAgencePayorValue("CODEAGENCE").ToString) AndAlso m_strFileOriFormat = "JSON" Then
					RaiseComException("DebtorAgentBIC is missing.")
				End If
			End If
		Catch ex As Exception
			' The shared WriteStackTrace flag lets only the first failure carry the stack trace,
			' wrapped in <!-- -->. It is set before raising, so later failures, including those in
			' m_GetMandatValue, send just the message with their code.
			If WriteStackTrace = False Then
				WriteStackTrace = True
				RaiseComException("[2022]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				RaiseComException("[2022]" & ex.Message)
			End If
		End Try
	End Sub
#End Region

#Region "Table MANDAT"
	''' <summary>
	''' FSII-6716 - Création de la table MANDAT
	''' </summary>
	Private Sub m_GetMandatValue(ByRef p_oHashMandatValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashMandatType As Hashtable)

		Try
			' Same two-pass pattern as the agency table: a non-empty table only has its XML-backed
			' mandate values set again, while the first pass below also registers types and adds
			' the fixed system columns.
			If p_oHashMandatValue.Count > 0 Then
				SetTagValue(p_oHashMandatValue, "IDMANDAT", "//payment_list/payment/transfer/mandate", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "IDCREAN", "//payment_list/payment/transfer/mandate_infos/mandate_ics", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "SCHEMASDD", "//payment_list/payment/transfer/mandate_infos/mandate_scheme", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "REFERENCE", "//payment_list/payment/transfer/mandate_infos/mandate_rum", p_objXmlDoc, True)
				' DATE_SIGN is read as text. Only the empty check below applies to it, and no date
				' format is verified in this method.
				SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//payment_list/payment/transfer/mandate_infos/mandate_signaturedate", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "PAYE", "//payment_list/payment/transfer/mandate_infos/mandate_creditorname", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "PAYEUR", "//payment_list/payment/transfer/mandate_infos/mandate_debtorcode", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "PAYEUR_LOCAL_RIB", "//payment_list/payment/transfer/mandate_infos/mandate_debtorlocalacctid", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "RECURRENCE", "//payment_list/payment/transfer/mandate_infos/mandate_recurrence", p_objXmlDoc, True)
				SetTagValue(p_oHashMandatValue, "MOTIF_LAST_MODIF", "//payment_list/payment/transfer/mandate_infos/mandate_modifreason", p_objXmlDoc, True)
			Else
				SetTagValue(p_oHashMandatValue, "IDMANDAT", "//payment_list/payment/transfer/mandate", p_objXmlDoc, False)
				p_oHashMandatType.Add("IDMANDAT", "STRING")

				SetTagValue(p_oHashMandatValue, "IDCREAN", "//payment_list/payment/transfer/mandate_infos/mandate_ics", p_objXmlDoc, False)
				p_oHashMandatType.Add("IDCREAN", "STRING")

				SetTagValue(p_oHashMandatValue, "SCHEMASDD", "//payment_list/payment/transfer/mandate_infos/mandate_scheme", p_objXmlDoc, False)
				' SCHEMASDD and RECURRENCE are read as text codes but typed INTEGER; the mapping
				' after this block turns them into digits.
				p_oHashMandatType.Add("SCHEMASDD", "INTEGER")

				SetTagValue(p_oHashMandatValue, "REFERENCE", "//payment_list/payment/transfer/mandate_infos/mandate_rum", p_objXmlDoc, False)
				p_oHashMandatType.Add("REFERENCE", "STRING")

				SetTagValue(p_oHashMandatValue, "DATE_SIGN", "//payment_list/payment/transfer/mandate_infos/mandate_signaturedate", p_objXmlDoc, False)
				p_oHashMandatType.Add("DATE_SIGN", "DATE")

				SetTagValue(p_oHashMandatValue, "PAYE", "//payment_list/payment/transfer/mandate_infos/mandate_creditorname", p_objXmlDoc, False)
				p_oHashMandatType.Add("PAYE", "STRING")

				SetTagValue(p_oHashMandatValue, "PAYEUR", "//payment_list/payment/transfer/mandate_infos/mandate_debtorcode", p_objXmlDoc, False)
				p_oHashMandatType.Add("PAYEUR", "STRING")

				SetTagValue(p_oHashMandatValue, "PAYEUR_LOCAL_RIB", "//payment_list/payment/transfer/mandate_infos/mandate_debtorlocalacctid", p_objXmlDoc, False)
				p_oHashMandatType.Add("PAYEUR_LOCAL_RIB", "STRING")

				SetTagValue(p_oHashMandatValue, "RECURRENCE", "//payment_list/payment/transfer/mandate_infos/mandate_recurrence", p_objXmlDoc, False)
				p_oHashMandatType.Add("RECURRENCE", "INTEGER")

				SetTagValue(p_oHashMandatValue, "MOTIF_LAST_MODIF", "//payment_list/payment/transfer/mandate_infos/mandate_modifreason", p_objXmlDoc, False)
				p_oHashMandatType.Add("MOTIF_LAST_MODIF", "STRING")

				' The remaining columns have no XML source and are added only on the first pass:
				' the entity name, a status, source and last-action id of 1, and $SYSTEM$ as the
				' creating and last acting user.
				p_oHashMandatValue.Add("VPNAME", Entity_Name)
				p_oHashMandatType.Add("VPNAME", "STRING")

				p_oHashMandatValue.Add("STATUS", "1")
				p_oHashMandatType.Add("STATUS", "INTEGER")

				p_oHashMandatValue.Add("SOURCE", "1")
				p_oHashMandatType.Add("SOURCE", "INTEGER")

				' {fn now()} is the ODBC escape for the current timestamp, stored as text under a
				' DATE type rather than as a literal date.
				p_oHashMandatValue.Add("DATE_TIME_CREA", "{fn now()}")
				p_oHashMandatType.Add("DATE_TIME_CREA", "DATE")

				p_oHashMandatValue.Add("VUNAME_CREA", "$SYSTEM$")
				p_oHashMandatType.Add("VUNAME_CREA", "STRING")

				p_oHashMandatValue.Add("FULLVUNAME_CREA", "$SYSTEM$")
				p_oHashMandatType.Add("FULLVUNAME_CREA", "STRING")

				p_oHashMandatValue.Add("VUNAME_LAST_ACTION", "$SYSTEM$")
				p_oHashMandatType.Add("VUNAME_LAST_ACTION", "STRING")

				p_oHashMandatValue.Add("FULLVUNAME_LAST_ACTION", "$SYSTEM$")
				p_oHashMandatType.Add("FULLVUNAME_LAST_ACTION", "STRING")

				p_oHashMandatValue.Add("ID_LAST_ACTION", "1")
				p_oHashMandatType.Add("ID_LAST_ACTION", "INTEGER")
			End If

			'Vérifier et corriger le type de schéma de mandat
			If p_oHashMandatValue("SCHEMASDD").ToString() = "CORE" Then
				' The mapping is exact and case-sensitive: "CORE" gives "0", "B2B" gives "1" and
				' "COR1" gives "2". For example, "core" or a blank scheme falls through to the
				' error below.
				p_oHashMandatValue("SCHEMASDD") = "0"
			ElseIf p_oHashMandatValue("SCHEMASDD").ToString() = "B2B" Then
				p_oHashMandatValue("SCHEMASDD") = "1"
			ElseIf p_oHashMandatValue("SCHEMASDD").ToString() = "COR1" Then
				p_oHashMandatValue("SCHEMASDD") = "2"
			Else
				RaiseComException("MandateScheme is incorrect [" & p_oHashMandatValue("SCHEMASDD").ToString() & "]. Only CORE, B2B and COR1 were supported.")
			End If

			'Vérifier et corriger le type de récurrence de mandat
			If p_oHashMandatValue("RECURRENCE").ToString() = "OOFF" Then
				' "OOFF" gives "0" and "RECUR" gives "1", again by exact match; any other value,
				' including an empty one, is rejected.
				p_oHashMandatValue("RECURRENCE") = "0"
			ElseIf p_oHashMandatValue("RECURRENCE").ToString() = "RECUR" Then
				p_oHashMandatValue("RECURRENCE") = "1"
			Else
				RaiseComException("MandateRecurrence is incorrect [" & p_oHashMandatValue("RECURRENCE").ToString() & "]. Only RECUR and OOFF were supported.")
			End If

			'Vérifier que le code mandat est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("IDMANDAT").ToString()) Then
				' These required-field checks use IsNullOrEmpty, so unlike the agency BIC check a
				' whitespace-only value passes. MOTIF_LAST_MODIF is the only XML-backed column
				' that is checked neither here nor by the mappings above.
				RaiseComException("Mandatecode was empty.")
			End If

			'Vérifier que le ICS du mandat est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("IDCREAN").ToString()) Then
				RaiseComException("MandateICS was empty.")
			End If

			'Vérifier que la reference RUM et renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("REFERENCE").ToString()) Then
				RaiseComException("MandateRUM was empty.")
			End If

			'Vérifier que la date de signature du mandat est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("DATE_SIGN").ToString()) Then
				RaiseComException("MandateSignatureDate was empty.")
			End If

			'Vérifier que la valeur de Mandate Creditor Name est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("PAYE").ToString()) Then
				RaiseComException("MandateCreditorName was empty.")
			End If

			'Vérifier que la valeur de Mandate Debtor Code est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("PAYEUR").ToString()) Then
				RaiseComException("MandateDebtorCode was empty.")
			End If

			'Vérifier que la valeur de Mandate Local Account Identification est renseigné
			If String.IsNullOrEmpty(p_oHashMandatValue("PAYEUR_LOCAL_RIB").ToString()) Then
				RaiseComException("MandateLocalAcctId was empty.")
			End If
		Catch ex As Exception
			' Same single stack-trace reporting as the agency method, with code [2039] so that
			' failures here can be told apart from [2022].
			If WriteStackTrace = False Then
				WriteStackTrace = True
				RaiseComException("[2039]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				RaiseComException("[2039]" & ex.Message)
			End If
		End Try
	End Sub
#End Region

End Class

' Two routines fill Hashtables of column values and column type names for a mandate-history row
' and an issuing-bank row, reading tags from an XPathNavigator over a payment_list document
' through SetTagValue. Each routine takes a value table and a type table. When the value table is
' empty, it reads every tag, registers each column's type and adds fixed or derived columns. When
' the value table already holds entries, it only re-reads the tag values with SetTagValue's flag
' set to True. Afterwards each routine checks or normalises some values. Both wrap any failure in
' a coded COM exception, and they share the WriteStackTrace flag, so only the first failure
' carries a stack trace.
Imports System.Xml
Imports System.Xml.XPath
Imports SevenZip

Imports DTSSYNCDATA
Imports DTSCOMMONPAY

Partial Public Class ImplIMP : Inherits BASE

#Region "Methodes"
   ''' <summary>
   ''' Fills the mandate-history row. It must run after p_oHashMandatValue holds the current mandate
   ''' row, because the first-fill branch copies VPNAME, STATUS and user names from it and every
   ''' blank history field falls back to it. The type table is only written on the first fill, so it
   ''' must start empty along with the value table.
   ''' </summary>
   Private Sub m_GetMandatHstValue(ByRef p_oHashMandatHstValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashMandatHstType As Hashtable, ByRef p_oHashMandatValue As Hashtable)
      Try
         ' A non-empty value table means the keys and types already exist, so only the values are
         ' re-read and no Add is attempted that would throw on a duplicate key.
         If p_oHashMandatHstValue.Count > 0 Then
            SetTagValue(p_oHashMandatHstValue, "IDMANDAT", "//payment_list/payment/transfer/mandate", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "IDCREAN", "//payment_list/payment/transfer/mandatehst_infos/mandate_ics", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "SCHEMASDD", "//payment_list/payment/transfer/mandatehst_infos/mandate_scheme", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "REFERENCE", "//payment_list/payment/transfer/mandatehst_infos/mandate_rum", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "DATE_SIGN", "//payment_list/payment/transfer/mandatehst_infos/mandate_signaturedate", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "PAYE", "//payment_list/payment/transfer/mandatehst_infos/mandate_creditorname", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "PAYEUR", "//payment_list/payment/transfer/mandatehst_infos/mandate_debtorcode", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "PAYEUR_LOCAL_RIB", "//payment_list/payment/transfer/mandatehst_infos/mandate_debtorlocalacctid", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "RECURRENCE", "//payment_list/payment/transfer/mandatehst_infos/mandate_recurrence", p_objXmlDoc, True)
            SetTagValue(p_oHashMandatHstValue, "MOTIF_LAST_MODIF", "//payment_list/payment/transfer/mandatehst_infos/mandate_modifreason", p_objXmlDoc, True)
         Else
            ' First fill: each read is followed by the matching type entry so both tables end up
            ' with the same set of keys.
            SetTagValue(p_oHashMandatHstValue, "IDMANDAT", "//payment_list/payment/transfer/mandate", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("IDMANDAT", "STRING")
            SetTagValue(p_oHashMandatHstValue, "IDCREAN", "//payment_list/payment/transfer/mandatehst_infos/mandate_ics", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("IDCREAN", "STRING")
            SetTagValue(p_oHashMandatHstValue, "SCHEMASDD", "//payment_list/payment/transfer/mandatehst_infos/mandate_scheme", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("SCHEMASDD", "INTEGER")
            SetTagValue(p_oHashMandatHstValue, "REFERENCE", "//payment_list/payment/transfer/mandatehst_infos/mandate_rum", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("REFERENCE", "STRING")
            SetTagValue(p_oHashMandatHstValue, "DATE_SIGN", "//payment_list/payment/transfer/mandatehst_infos/mandate_signaturedate", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("DATE_SIGN", "DATE")
            SetTagValue(p_oHashMandatHstValue, "PAYE", "//payment_list/payment/transfer/mandatehst_infos/mandate_creditorname", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("PAYE", "STRING")
            SetTagValue(p_oHashMandatHstValue, "PAYEUR", "//payment_list/payment/transfer/mandatehst_infos/mandate_debtorcode", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("PAYEUR", "STRING")
            SetTagValue(p_oHashMandatHstValue, "PAYEUR_LOCAL_RIB", "//payment_list/payment/transfer/mandatehst_infos/mandate_debtorlocalacctid", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("PAYEUR_LOCAL_RIB", "STRING")
            SetTagValue(p_oHashMandatHstValue, "RECURRENCE", "//payment_list/payment/transfer/mandatehst_infos/mandate_recurrence", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("RECURRENCE", "INTEGER")
            SetTagValue(p_oHashMandatHstValue, "MOTIF_LAST_MODIF", "//payment_list/payment/transfer/mandatehst_infos/mandate_modifreason", p_objXmlDoc, False)
            p_oHashMandatHstType.Add("MOTIF_LAST_MODIF", "STRING")

            ' These columns have no XML tag; they come from the mandate row already built for the
            ' same payment.
            p_oHashMandatHstValue.Add("VPNAME", p_oHashMandatValue.Item("VPNAME"))
            p_oHashMandatHstType.Add("VPNAME", "STRING")
            p_oHashMandatHstValue.Add("STATUS", p_oHashMandatValue.Item("STATUS"))
            p_oHashMandatHstType.Add("STATUS", "INTEGER")
            ' ODBC scalar escape for the current timestamp, stored as text and typed DATE so it is
            ' passed through to the SQL statement rather than parsed as a date.
            p_oHashMandatHstValue.Add("DATE_TIME_CREA", "{fn now()}")
            p_oHashMandatHstType.Add("DATE_TIME_CREA", "DATE")
            ' The history user columns take the names of the mandate's last action, not a value
            ' from the XML.
            p_oHashMandatHstValue.Add("VUNAME", p_oHashMandatValue.Item("VUNAME_LAST_ACTION"))
            p_oHashMandatHstType.Add("VUNAME", "STRING")
            p_oHashMandatHstValue.Add("FULLVUNAME", p_oHashMandatValue.Item("FULLVUNAME_LAST_ACTION"))
            p_oHashMandatHstType.Add("FULLVUNAME", "STRING")
            p_oHashMandatHstValue.Add("IDACTION", "2")
            p_oHashMandatHstType.Add("IDACTION", "INTEGER")
         End If

         ' Each key read below must already be present after the branch above, because Item on a
         ' missing key returns Nothing and ToString would then throw, ending in the [2040] error.
         ' An empty tag means the previous value is not supplied, so the current mandate's value
         ' is kept.
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("IDMANDAT").ToString) Then
            p_oHashMandatHstValue.Item("IDMANDAT") = p_oHashMandatValue.Item("IDMANDAT")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("IDCREAN").ToString) Then
            p_oHashMandatHstValue.Item("IDCREAN") = p_oHashMandatValue.Item("IDCREAN")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("REFERENCE").ToString) Then
            p_oHashMandatHstValue.Item("REFERENCE") = p_oHashMandatValue.Item("REFERENCE")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("DATE_SIGN").ToString) Then
            p_oHashMandatHstValue.Item("DATE_SIGN") = p_oHashMandatValue.Item("DATE_SIGN")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("PAYE").ToString) Then
            p_oHashMandatHstValue.Item("PAYE") = p_oHashMandatValue.Item("PAYE")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("PAYEUR").ToString) Then
            p_oHashMandatHstValue.Item("PAYEUR") = p_oHashMandatValue.Item("PAYEUR")
         End If
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("PAYEUR_LOCAL_RIB").ToString) Then
            p_oHashMandatHstValue.Item("PAYEUR_LOCAL_RIB") = p_oHashMandatValue.Item("PAYEUR_LOCAL_RIB")
         End If
         ' An empty scheme falls back to the mandate's stored value, which is taken as already
         ' numeric. A supplied scheme arrives as text and is turned into its code: for example
         ' "B2B" becomes "1", which suits the INTEGER type registered for SCHEMASDD.
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("SCHEMASDD").ToString) Then
            p_oHashMandatHstValue.Item("SCHEMASDD") = p_oHashMandatValue.Item("SCHEMASDD")
         Else
            ' Matching is exact and case-sensitive, so "core" is rejected.
            If (p_oHashMandatHstValue.Item("SCHEMASDD").ToString = "CORE") Then
               p_oHashMandatHstValue.Item("SCHEMASDD") = "0"
            ElseIf (p_oHashMandatHstValue.Item("SCHEMASDD").ToString = "B2B") Then
               p_oHashMandatHstValue.Item("SCHEMASDD") = "1"
            ElseIf (p_oHashMandatHstValue.Item("SCHEMASDD").ToString = "COR1") Then
               p_oHashMandatHstValue.Item("SCHEMASDD") = "2"
            Else
               RaiseComException("PreviuosMandateScheme is incorrect [" & p_oHashMandatHstValue.Item("SCHEMASDD").ToString & "]. Only CORE, B2B and COR1 were supported.")
            End If
         End If
         ' Same pattern as the scheme: blank falls back to the mandate; otherwise "OOFF" maps to
         ' "0" and "RECUR" to "1", and anything else is refused.
         If String.IsNullOrEmpty(p_oHashMandatHstValue.Item("RECURRENCE").ToString) Then
            p_oHashMandatHstValue.Item("RECURRENCE") = p_oHashMandatValue.Item("RECURRENCE")
         Else
            If (p_oHashMandatHstValue.Item("RECURRENCE").ToString = "OOFF") Then
               p_oHashMandatHstValue.Item("RECURRENCE") = "0"
            ElseIf (p_oHashMandatHstValue.Item("RECURRENCE").ToString = "RECUR") Then
               p_oHashMandatHstValue.Item("RECURRENCE") = "1"
            Else
               RaiseComException("PreviousMandateRecurrence is incorrect [" & p_oHashMandatHstValue.Item("RECURRENCE").ToString & "]. Only RECUR and OOFF were supported.")
            End If
         End If

      Catch ex As Exception
         ' Erreur lors du parcours de la table XML.
         If Not WriteStackTrace Then
            WriteStackTrace = True
            RaiseComException("[2040]" & ex.Message & "<!--" & ex.StackTrace & "-->")
         Else
            RaiseComException("[2040]" & ex.Message)
         End If
      End Try
   End Sub

   ''' <summary>
   ''' Fills the issuing-bank row with the same two-mode pattern as the mandate history. On the
   ''' first fill it adds fixed partner defaults. In both modes it then requires a bank name value.
   ''' </summary>
   Private Sub m_GetBankValue(ByRef p_oHashBankValue As Hashtable, ByRef p_objXmlDoc As XPathNavigator, ByRef p_oHashBankType As Hashtable)
      Try
         ' Refresh mode: keys and types exist, so only the tag values are re-read.
         If p_oHashBankValue.Count > 0 Then
            SetTagValue(p_oHashBankValue, "VPNAME", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "ENSEIGNE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_description", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "IDBIC", "//payment_list/payment/parties/issuingbank_infos/issuingbank_BIC", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "ID_ENTREPRISE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_nationalId", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/issuingbank_infos/issuingbank_phone", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "NUM_FAX", "//payment_list/payment/parties/issuingbank_infos/issuingbank_fax", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "VILLE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_town", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "ETAT", "//payment_list/payment/parties/issuingbank_infos/issuingbank_state", p_objXmlDoc, True)
            SetTagValue(p_oHashBankValue, "CODEPAYS", "//payment_list/payment/parties/issuingbank_infos/issuingbank_country", p_objXmlDoc, True)
         Else
            ' First fill: each column read from the parties section gets a STRING type registered
            ' next to it.
            SetTagValue(p_oHashBankValue, "VPNAME", "//payment_list/payment/parties/issuingbank_name", p_objXmlDoc, False)
            p_oHashBankType.Add("VPNAME", "STRING")
            SetTagValue(p_oHashBankValue, "ENSEIGNE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_description", p_objXmlDoc, False)
            p_oHashBankType.Add("ENSEIGNE", "STRING")
            SetTagValue(p_oHashBankValue, "IDBIC", "//payment_list/payment/parties/issuingbank_infos/issuingbank_BIC", p_objXmlDoc, False)
            p_oHashBankType.Add("IDBIC", "STRING")
            SetTagValue(p_oHashBankValue, "ID_ENTREPRISE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_nationalId", p_objXmlDoc, False)
            p_oHashBankType.Add("ID_ENTREPRISE", "STRING")
            SetTagValue(p_oHashBankValue, "NUM_TEL_TRAVAIL", "//payment_list/payment/parties/issuingbank_infos/issuingbank_phone", p_objXmlDoc, False)
            p_oHashBankType.Add("NUM_TEL_TRAVAIL", "STRING")
            SetTagValue(p_oHashBankValue, "NUM_FAX", "//payment_list/payment/parties/issuingbank_infos/issuingbank_fax", p_objXmlDoc, False)
            p_oHashBankType.Add("NUM_FAX", "STRING")
            SetTagValue(p_oHashBankValue, "VILLE", "//payment_list/payment/parties/issuingbank_infos/issuingbank_town", p_objXmlDoc, False)
            p_oHashBankType.Add("VILLE", "STRING")
            SetTagValue(p_oHashBankValue, "ETAT", "//payment_list/payment/parties/issuingbank_infos/issuingbank_state", p_objXmlDoc, False)
            p_oHashBankType.Add("ETAT", "STRING")
            SetTagValue(p_oHashBankValue, "CODEPAYS", "//payment_list/payment/parties/issuingbank_infos/issuingbank_country", p_objXmlDoc, False)
            p_oHashBankType.Add("CODEPAYS", "STRING")

            ' Constant columns with no XML source, added once so the partner row is complete; the
            ' numeric ones are typed INTEGER.
            p_oHashBankValue.Add("TYPE_PARTENAIRE", "1")
            p_oHashBankType.Add("TYPE_PARTENAIRE", "INTEGER")
            p_oHashBankValue.Add("AS_TRANSITION", "0")
            p_oHashBankType.Add("AS_TRANSITION", "INTEGER")
            p_oHashBankValue.Add("IS_CP", "0")
            p_oHashBankType.Add("IS_CP", "INTEGER")
            ' Marks the row as written by the import rather than by a named user.
            p_oHashBankValue.Add("ACTIONUSER", "$SYSTEM$")
            p_oHashBankType.Add("ACTIONUSER", "STRING")
            p_oHashBankValue.Add("NONRESIDENT", "0")
            p_oHashBankType.Add("NONRESIDENT", "INTEGER")
            p_oHashBankValue.Add("TYPE_AUTRE_IDENT", "0")
            p_oHashBankType.Add("TYPE_AUTRE_IDENT", "INTEGER")
            p_oHashBankValue.Add("EMET_INTERCHANGE", "0")
            p_oHashBankType.Add("EMET_INTERCHANGE", "INTEGER")

         End If

         ' VPNAME is read from issuingbank_name but reported as IssuingAgentBIC.
         ' IsNullOrWhiteSpace also rejects a value made only of spaces, unlike the IsNullOrEmpty
         ' checks used for the mandate history.
         If String.IsNullOrWhiteSpace(p_oHashBankValue.Item("VPNAME").ToString) Then
            RaiseComException("IssuingAgentBIC is missing.")
         Else
            Dim iSize As Integer
            iSize = p_oHashBankValue.Item("VPNAME").ToString.Length
            ' The length check applies only when the source file format was JSON: for example, a
            ' 10-character value fails there but passes for any other format, while 8 or 11
            ' characters always pass.
            If iSize <> 11 AndAlso iSize <> 8 AndAlso m_strFileOriFormat = "JSON" Then
               RaiseComException("IssuingAgentBIC is incorrect.")
            End If
         End If

      Catch ex As Exception
         ' Erreur lors du parcours de la table XML.
         If Not WriteStackTrace Then
            ' Same shared-flag handling as the mandate routine, with error code 2034 instead of
            ' 2040.
            WriteStackTrace = True
            RaiseComException("[2034]" & ex.Message & "<!--" & ex.StackTrace & "-->")
         Else
            RaiseComException("[2034]" & ex.Message)
         End If
      End Try
   End Sub
#End Region  'Methodes
End Class

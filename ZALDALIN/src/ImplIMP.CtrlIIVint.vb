Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' Methode de traitement des ordres de virement internationaux
    ''' </summary>
    Private Sub m_CtrlII_vint(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As ADODB.Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As IO.StreamWriter, ByRef p_hwdRptFile As IO.StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)
        ' Reused for every statement in the method: each one is appended, copied into
        ' p_oCmd.CommandText, executed, and then cleared with Remove(0, Length), so the builder
        ' must be empty before the next Append sequence starts. The exits that follow a failed
        ' Execute skip the clearing, since nothing else is appended afterwards.
        Dim l_strSql As New Text.StringBuilder("", 4096)         'chaine sql
        ' Filled, together with the values list below, during the final enumeration of p_hashVal;
        ' both lists are appended in the same pass, so the n-th column name lines up with the n-th
        ' value in the INSERT.
        Dim l_strSqlFieldsList As New Text.StringBuilder("", 4096)    'liste des colonnes
        Dim l_strSqlValuesList As New Text.StringBuilder("", 4096) 'liste des valeurs
        ' Scratch value reused by nearly every check: it holds the field currently being validated
        ' and, at the end, the text of each value being formatted for the INSERT.
        Dim l_strTmp As String = ""         'Valeur en cours de controle
        ' Profile name read from PROFORMNAME; every GetValueProfilEx call passes it, so no
        ' option-driven check can run before the category lookup sets it.
        Dim l_strPROF As String = Nothing             'Profil d'echange

        ' Non-resident flags of the paying party and of the beneficiary. They are compared as
        ' integers in some branches and as strings in the BE, DE and NL branches, to decide
        ' whether the economic reason and declared country checks apply.
        Dim l_strNONRESIDENT_DONNEUR_ORDRE As String = Nothing 'Flag donneur d'ordre non resident
        Dim l_strNONRESIDENT_BENEF As String = Nothing 'Flag beneficiaire non resident
        ' Beneficiary bank country and BIC (next line), captured from the beneficiary record; they
        ' feed the US threshold rule and m_IsAeEcoMotif, and the country variable is also handed
        ' to m_CtrlIIBenefFromVirImp.
        Dim l_strCODEPAYS_PAYE As String = Nothing
        Dim l_strBankIdentifierPayer As String = Nothing
        ' Country and bank label of the agency that holds the debit account; the country selects
        ' the declaration branch in CRG mode, and the bank label is matched against BANKEMET.
        Dim l_strCODEPAYS As String = Nothing
        Dim l_strLIBBANK As String = Nothing
        ' Account expected for the beneficiary: first the BENEF_RIB of the registered payee,
        ' replaced by a matching DTSPAYBENEFCPTE row when the order targets another account of the
        ' same payee.
        Dim l_strBenefIBAN As String = Nothing

        Dim l_rdsCOM As ADODB.Recordset = Nothing
        ' Read as an integer from DTSPAYOPT_IMPORT2, with a null column giving 0. The value 0
        ' requires a payee registered beforehand; any other value hands payee handling to
        ' m_CtrlIIBenefFromVirImp.
        Dim l_lngMAJAUTBENEF As Integer             'Maj automatique des domiciliations
        ' Set by m_CtrlIIBenefFromVirImp; when True the method stops with p_blnSuccess False.
        Dim l_blnInvalidRib As Boolean = False
        ' l_iLength holds successive length limits read from profile options, and i drives the
        ' MOTIF_ECO/AMOUNT/DATE series loops over indices 1 to 12.
        Dim l_iLength, i As Integer
        ' Maximum payee label length; it stays 0 until the Vithpnamemaxlength option is read after
        ' the duplicate check.
        Dim l_iMaxLengthPayeeName As Integer = 0 'Longueur maximale du nomn du bénéficiaire/tiers

        Dim l_blnGenError(12) As Boolean        ' Seulement les elements l_blnGenError(1) à l_blnGenError(ViBEseries) sont utilisés dans cette fonction. 
        'Si l_blnGenError(i) = true  => Il y a une erreur sur un des éléments MOTIF_ECO i, Amount i ou Date i => on refuse la transaction
        'Si l_blnGenError(i) = false => MOTIF_ECO i, Amount i et Date i absents

        Dim lngIdTrans As Long
        ' Enumerator over p_hashVal used to build the column and value lists of the INSERT.
        Dim l_rcdResult As IDictionaryEnumerator = Nothing
        ' Options from DTSPAYOPT_IMPORT2. CONVRIBTIERS and DEDUCTCODEBIC are only passed on to
        ' m_CtrlIIBenefFromVirImp. CODEBENEFONLY chooses whether payee data is read from
        ' DTSPAYBENEF_TMP (value 0) or from DTSPAYBENEF.
        Dim l_lngCONVRIBTIERS, l_lngDEDUCTCODEBIC, l_lngCODEBENEFONLY As Integer
        ' Beneficiary label, address and town taken from the beneficiary record. They start empty,
        ' so when no record is read the US threshold checks see length 0 and reject.
        Dim l_strBenefLabel As String = ""
        Dim l_strBenefAddress As String = ""
        Dim l_strBenefTown As String = ""

        ' Any exception not caught by the inner handlers reaches the outer Catch, which raises it
        ' as a COM error instead of writing a rejection. This covers failed conversions, p_hashVal
        ' keys that are missing and read with ToString, and the INSERT and DELETE statements.
        Try
            'Test de la categorie de traitement
            '-----------------------------------
            l_strTmp = p_hashVal("VIR_TYPE").ToString
            ' VIR_TYPE must be exactly the text "3", the transaction type also used as TYPETRANS
            ' in the category and profile joins. An empty value and any other value, such as "03",
            ' get different rejection codes.
            If String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "vint")
                Exit Sub
            ElseIf String.Compare(l_strTmp, "3") <> 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Test validite banque de l'emetteur
            '-----------------------------------
            l_strTmp = p_hashVal("BANKEMET").ToString
            ' The issuing bank named in BANKEMET must exist in DTSPAYPARTIES with TYPE_PARTENAIRE
            ' = 1. It is trimmed and its single quotes are doubled, so a name containing an
            ' apostrophe stays inside the SQL literal.
            If Not String.IsNullOrEmpty(l_strTmp) Then
                l_strSql.Append("SELECT VPNAME from DTSPAYPARTIES where VPNAME = '")
                l_strSql.Append(l_strTmp.Trim.Replace("'", "''"))
                l_strSql.Append("' and TYPE_PARTENAIRE = 1")
                ' Query failures are not raised. They become an IDS_ERREUR_DE_R rejection carrying
                ' the driver's message, and the same pattern wraps every lookup below.
                Try
                    p_oCmd.CommandText = l_strSql.ToString
                    l_rdsCOM = p_oCmd.Execute
                    ' The builder is cleared only after a successful Execute; CommandText already
                    ' holds the copy of the text.
                    l_strSql.Remove(0, l_strSql.Length)
                Catch ex As Exception
                    l_rdsCOM = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                    Exit Sub
                End Try

                ' An empty result exits without closing the recordset; the Finally block closes
                ' it, because l_rdsCOM is still set and open.
                If l_rdsCOM.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    l_rdsCOM.Close()
                    l_rdsCOM = Nothing
                End If
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Ecart sur idcat null
            If String.IsNullOrEmpty(p_hashVal("IDCAT").ToString) Then p_hashVal("IDCAT") = ""

            'Test existence profil et categorie
            '-----------------------------------
            l_strSql.Append("SELECT	DTSPAYCAT_TRANS_PAY.IDCAT,DTSPAYPROFIL_PAY.IDPROFIL,DTSPAYPROFIL_PAY.PROFORMNAME,DTSPAYOPT_IMPORT2.MAJAUTBENEF,DTSPAYOPT_IMPORT2.CONVRIBTIERS,DTSPAYOPT_IMPORT2.DEDUCTCODEBIC,DTSPAYOPT_IMPORT2.CODEBENEFONLY,DTSPAYBENEF.BENEF_NON_RESIDENT,DTSPAYBENEF.BENEF_RIB FROM DTSPAYPARTIES LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY ON (DTSPAYPARTIES.VPNAME=DTSPAYCAT_TRANS_PAY.VPNAME AND TYPETRANS=3 and IDCAT=")
            l_strSql.Append(m_SqlNumericLiteral(p_hashVal("IDCAT")))
            l_strSql.Append(") LEFT OUTER JOIN DTSPAYPROFIL_PAY ON (DTSPAYPROFIL_PAY.TYPETRANS=3 and DTSPAYPARTIES.VPNAME=DTSPAYPROFIL_PAY.VPNAME AND CODEAGENCE=N'")
            l_strSql.Append(p_hashVal("BANKEMET").ToString.Trim.Replace("'", "''"))
            l_strSql.Append("'  OR CODEAGENCE=N'*') ")
            l_strSql.Append("LEFT OUTER JOIN DTSPAYOPT_IMPORT2 ON (DTSPAYPARTIES.VPNAME=DTSPAYOPT_IMPORT2.VPNAME AND DTSPAYOPT_IMPORT2.IDCAT=DTSPAYCAT_TRANS_PAY.IDCAT) LEFT OUTER JOIN DTSPAYBENEF ON (DTSPAYPARTIES.VPNAME=DTSPAYBENEF.VPNAME and DTSPAYBENEF.BENEF_NAME=N'")
            l_strSql.Append(p_hashVal("PAYE").ToString.Replace("'", "''").Trim)
            l_strSql.Append("') WHERE DTSPAYPARTIES.VPNAME='")
            l_strSql.Append(Entity_Name)
            ' Only the first row is read below, and the query has no ORDER BY. When both a
            ' bank-specific and a '*' profile match, the statement does not fix which one is read.
            l_strSql.Append("'AND DTSPAYPROFIL_PAY.CATEGORIE=DTSPAYCAT_TRANS_PAY.IDCAT")
            Try
                p_oCmd.CommandText = l_strSql.ToString
                l_rdsCOM = p_oCmd.Execute
                l_strSql.Remove(0, l_strSql.Length)
            Catch ex As Exception
                l_rdsCOM = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                Exit Sub
            End Try

            ' No row means the category is unknown for type 3 or has no profile for this bank; a
            ' row whose PROFORMNAME is empty is rejected separately.
            If l_rdsCOM.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vint")
                Exit Sub
            Else
                l_strPROF = l_rdsCOM.Fields("PROFORMNAME").Value.ToString
                ' IDPROFIL is written back into p_hashVal, so it becomes one of the columns
                ' inserted into DTSPAYVIR at the end.
                p_hashVal("IDPROFIL") = l_rdsCOM.Fields("IDPROFIL").Value.ToString
                If String.IsNullOrEmpty(l_strPROF) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    ' A null column reads as an empty string through DBNull.ToString and maps to
                    ' 0. A non-empty value is converted with CType, so a non-numeric value raises
                    ' an exception that reaches the outer Catch. The same pattern applies to the
                    ' three options below.
                    If String.IsNullOrEmpty(l_rdsCOM.Fields("MAJAUTBENEF").Value.ToString) Then
                        l_lngMAJAUTBENEF = 0
                    Else
                        l_lngMAJAUTBENEF = CType(l_rdsCOM.Fields("MAJAUTBENEF").Value, Integer)
                    End If

                    If String.IsNullOrEmpty(l_rdsCOM.Fields("CONVRIBTIERS").Value.ToString) Then
                        l_lngCONVRIBTIERS = 0
                    Else
                        l_lngCONVRIBTIERS = CType(l_rdsCOM.Fields("CONVRIBTIERS").Value, Integer)
                    End If

                    If String.IsNullOrEmpty(l_rdsCOM.Fields("DEDUCTCODEBIC").Value.ToString) Then
                        l_lngDEDUCTCODEBIC = 0
                    Else
                        l_lngDEDUCTCODEBIC = CType(l_rdsCOM.Fields("DEDUCTCODEBIC").Value, Integer)
                    End If

                    If String.IsNullOrEmpty(l_rdsCOM.Fields("CODEBENEFONLY").Value.ToString) Then
                        l_lngCODEBENEFONLY = 0
                    Else
                        l_lngCODEBENEFONLY = CType(l_rdsCOM.Fields("CODEBENEFONLY").Value, Integer)
                    End If

                    ' Both values come from the DTSPAYBENEF outer join and are empty strings when
                    ' no payee called PAYE is registered for the entity.
                    l_strNONRESIDENT_BENEF = l_rdsCOM.Fields("BENEF_NON_RESIDENT").Value.ToString
                    l_strBenefIBAN = l_rdsCOM.Fields("BENEF_RIB").Value.ToString
                End If
            End If
            ' Closing here releases the recordset before l_rdsCOM is reused by the next lookup.
            l_rdsCOM.Close()
            l_rdsCOM = Nothing

            'Test validite IBAN bénéficiaire
            'Ne pas tester l'IBAN du bénéficiare sur le sens de la cinématique (importation ou saisie), incidence sur la maj de la table des bénéficiaires
            '----------------------------------------------------------------------------------------------------------------------------
            If String.Compare(l_strBenefIBAN, p_hashVal("ACCT_TO").ToString) <> 0 Then

                ' Runs only when ACCT_TO differs from the payee's main BENEF_RIB: DTSPAYBENEFCPTE
                ' is searched for that account under the same payee and entity. Example: main RIB
                ' A, ACCT_TO B. If DTSPAYBENEFCPTE lists B for the payee, l_strBenefIBAN becomes B
                ' and the later comparison with the staged RIB expects B; otherwise it still
                ' expects A.
                l_strSql.Append(" SELECT BENEF_RIB FROM DTSPAYBENEFCPTE WHERE BENEF_NAME=N'")
                l_strSql.Append(p_hashVal("PAYE").ToString.Replace("'", "''").Trim)
                l_strSql.Append("' AND VPNAME='")
                l_strSql.Append(Entity_Name)
                l_strSql.Append("' AND BENEF_RIB='")
                ' ACCT_TO is not trimmed here, unlike PAYE, so any surrounding spaces must match
                ' the stored value exactly.
                l_strSql.Append(p_hashVal("ACCT_TO").ToString.Replace("'", "''"))
                l_strSql.Append("'")

                Try
                    p_oCmd.CommandText = l_strSql.ToString
                    l_rdsCOM = p_oCmd.Execute
                    l_strSql.Remove(0, l_strSql.Length)
                Catch ex As Exception
                    l_rdsCOM = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                    ' This rejection also sets p_blnSuccess to False. Several other rejection
                    ' paths in the method return without touching p_blnSuccess, which then keeps
                    ' the caller's value.
                    p_blnSuccess = False
                    Exit Sub
                End Try

                ' Finding no row is not a rejection here; the mismatch surfaces later, when the
                ' staged RIB is compared with l_strBenefIBAN.
                If Not l_rdsCOM.EOF Then
                    'IBAN existant
                    l_strBenefIBAN = l_rdsCOM.Fields("BENEF_RIB").Value.ToString
                End If
                l_rdsCOM.Close()
                l_rdsCOM = Nothing
            End If

            'Controle des dublicata sur le montant, la devise, le payé, la date d'opération et le compte débit
            If m_blnCtrlDublicateTrn Then
                ' Runs only when the shared flag m_blnCtrlDublicateTrn is set. Six profile options
                ' choose which criteria m_CheckDuplicateTrn compares: reference (read with False
                ' as last argument), then amount, currency, payee, operation date and debit
                ' account (read with True), with transaction type "3". A True result rejects the
                ' order and puts REFERENCE in the rejection detail.
                If m_CheckDuplicateTrn(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicateref", False), GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicateamount", True), GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicatecur", True), GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicatepaye", True), GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicatedateope", True), GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Victrlduplicatecptedeb", True), "3", p_oCmd, p_hashVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DUPLICATE_TRN", p_hashVal("REFERENCE").ToString, p_hwdRjFile, "vint")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' Read once the profile is known and before any payee label check, with 35 as the last
            ' argument. The limit is applied to BENEF_LABEL below and is also handed to
            ' m_CtrlIIBenefFromVirImp.
            l_iMaxLengthPayeeName = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vithpnamemaxlength", 35)

            ' DONORDRE, the ordering party, must exist in DTSPAYPARTIES; its NONRESIDENT flag is
            ' kept for the residency comparisons in the declaration checks.
            l_strTmp = p_hashVal("DONORDRE").ToString
            If Not String.IsNullOrEmpty(l_strTmp) Then
                l_strSql.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                l_strSql.Append(l_strTmp.Trim.Replace("'", "''"))
                l_strSql.Append("'")
                Try
                    p_oCmd.CommandText = l_strSql.ToString
                    l_rdsCOM = p_oCmd.Execute
                    l_strSql.Remove(0, l_strSql.Length)
                Catch ex As Exception
                    l_rdsCOM = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                    Exit Sub
                End Try

                If l_rdsCOM.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    ' The flag is converted to Integer and back to text, so a stored 1 becomes
                    ' "1". A null NONRESIDENT cannot be converted and raises an exception that the
                    ' outer Catch reports.
                    l_strNONRESIDENT_DONNEUR_ORDRE = CType(l_rdsCOM.Fields("NONRESIDENT").Value, Integer).ToString
                    If String.IsNullOrEmpty(l_strNONRESIDENT_DONNEUR_ORDRE) Then l_strNONRESIDENT_DONNEUR_ORDRE = "0"
                    l_rdsCOM.Close()
                    l_rdsCOM = Nothing
                End If
            Else
                ' An empty DONORDRE gets IDS_DONNEUR_DORD, while an unknown one got
                ' IDS_DONNEUR_DOR above.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Un payeur reference en tant que beneficiaire ?
            If l_lngMAJAUTBENEF = 0 Then
                '--------------------------------------------------------

                'Verif non vide et validite du champ "Paye"
                If String.IsNullOrEmpty(p_hashVal("PAYE").ToString) Then
                    ' With MAJAUTBENEF = 0 the payee must already be registered: PAYE must be
                    ' filled, and the lookups above must have found a RIB for it.
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "vint")
                    Exit Sub
                ElseIf String.IsNullOrEmpty(l_strBenefIBAN) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    ' CODEBENEFONLY = 0 reads the payee data staged with this order in
                    ' DTSPAYBENEF_TMP, keyed by IDTRSVIR. Any other value reads the registered
                    ' payee in DTSPAYBENEF by name and entity; PAYE is not trimmed there, unlike
                    ' in the category query.
                    If l_lngCODEBENEFONLY = 0 Then
                        l_strSql.Append("SELECT BENEF_LABEL,BENEF_ADDRESS,BENEF_TOWN,BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
                        l_strSql.Append(m_SqlNumericLiteral(p_hashVal("IDTRSVIR")))
                    Else
                        l_strSql.Append("SELECT BENEF_LABEL,BENEF_ADDRESS,BENEF_TOWN,BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                        l_strSql.Append(p_hashVal("PAYE").ToString.Replace("'", "''"))
                        l_strSql.Append("' AND VPNAME = '")
                        l_strSql.Append(Entity_Name)
                        l_strSql.Append("'")
                    End If

                    Try
                        p_oCmd.CommandText = l_strSql.ToString
                        l_rdsCOM = p_oCmd.Execute
                        l_strSql.Remove(0, l_strSql.Length)
                    Catch ex As Exception
                        l_rdsCOM = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End Try
                    ' No payee row leaves l_strTmp empty, which triggers the IDS_IDENTIFIANT_BA
                    ' rejection after the recordset is closed.
                    If l_rdsCOM.EOF Then
                        l_strTmp = ""
                    Else
                        ' The RIB is taken before the SEPA checks, so it is available for the
                        ' comparison with l_strBenefIBAN further down.
                        l_strTmp = l_rdsCOM.Fields("BENEF_RIB").Value.ToString
                        ' In SEPA mode three rules apply to the payee. Its bank country must be in
                        ' the SEPA zone. Its account type must be 1 (IBAN, per the inline note).
                        ' Its BIC must be absent, which is allowed unless IsBicMandatory requires
                        ' it for the DEBTOR role under Vibiccontrol, or exactly 8 or 11 characters
                        ' long. Example: a 10-character BIC is rejected with IDS_CODEBIC_BK_TIERS.
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") = 0 Then
                            If Not IsCountryInSEPAZone(l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value.ToString) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            ' A null BENEF_RIB_TYPE cannot be converted to Integer and raises an
                            ' exception, handled by the outer Catch rather than written as a
                            ' rejection.
                            If CType(l_rdsCOM.Fields("BENEF_RIB_TYPE").Value, Integer) <> 1 Then 'IBAN
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            If l_rdsCOM.Fields("BENEF_BIC_CODE").Value Is System.DBNull.Value OrElse String.IsNullOrEmpty(l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString) Then
                                If IsBicMandatory(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibiccontrol", 0), "DEBTOR") Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Else
                                ' The BIC length is measured untrimmed here, whereas the debit
                                ' account's IDBIC is trimmed before the same test.
                                If (l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 8 AndAlso
                                 l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 11) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            End If
                        End If
                        'Récupération des données du bénéficiaire
                        If Not l_rdsCOM.Fields("BENEF_LABEL").Value Is System.DBNull.Value Then
                            ' Only the label is length-checked in this branch. Example: with a
                            ' limit of 35, a 36-character label is rejected, and "35" is passed as
                            ' the rejection detail.
                            l_strBenefLabel = l_rdsCOM.Fields("BENEF_LABEL").Value.ToString
                            If l_strBenefLabel.Length > l_iMaxLengthPayeeName Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_iMaxLengthPayeeName.ToString, p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If

                        ' Address, town, bank country and BIC are kept only when not null. They
                        ' feed the US threshold checks after the currency test and the
                        ' economic-reason choice made through m_IsAeEcoMotif.
                        If Not l_rdsCOM.Fields("BENEF_ADDRESS").Value Is System.DBNull.Value Then
                            l_strBenefAddress = l_rdsCOM.Fields("BENEF_ADDRESS").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_TOWN").Value Is System.DBNull.Value Then
                            l_strBenefTown = l_rdsCOM.Fields("BENEF_TOWN").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value Is System.DBNull.Value Then
                            l_strCODEPAYS_PAYE = l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_BIC_CODE").Value Is System.DBNull.Value Then
                            l_strBankIdentifierPayer = l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString
                        End If

                    End If
                    l_rdsCOM.Close()
                    l_rdsCOM = Nothing

                    ' The staged RIB must equal l_strBenefIBAN exactly. String.Compare is
                    ' case-sensitive, so a lower-case account text does not match an upper-case
                    ' stored one.
                    If String.IsNullOrEmpty(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BA", "", p_hwdRjFile, "vint")
                        Exit Sub
                    ElseIf String.Compare(l_strTmp, l_strBenefIBAN) <> 0 Then
                        ' This catches a staged RIB that is neither the payee's main account nor
                        ' the alternate account found in DTSPAYBENEFCPTE.
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANCA", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If

                End If

            Else
                'Rib bene( non existant )
                m_CtrlIIBenefFromVirImp(p_hashVal, l_blnInvalidRib, p_oCmd, p_i, l_lngCONVRIBTIERS, l_lngDEDUCTCODEBIC, p_hwdRjFile, "vint", l_strNONRESIDENT_BENEF, p_hwdRptFile, l_strCODEPAYS_PAYE, l_iMaxLengthPayeeName)

                ' The call above receives the import options, the non-resident flag, the report
                ' stream, the beneficiary country variable and the label limit, and sets
                ' l_blnInvalidRib. True ends processing with p_blnSuccess False.
                If l_blnInvalidRib Then
                    p_blnSuccess = False
                    Exit Sub
                End If

                ' The registered payee is reloaded only when SEPA mode or the US threshold control
                ' (VicontrolUSthp = 1) needs its data. The SEPA checks repeat those of the
                ' pre-registered branch, but the label length is not tested here.
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") = 0 OrElse GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "VicontrolUSthp", 0) = 1 Then
                    'Récupération des données du bénéficiaire
                    l_strSql.Append("SELECT BENEF_LABEL,BENEF_ADDRESS,BENEF_TOWN,BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                    l_strSql.Append(p_hashVal("PAYE").ToString.Replace("'", "''"))
                    l_strSql.Append("' AND VPNAME = '")
                    l_strSql.Append(Entity_Name)
                    l_strSql.Append("'")
                    Try
                        p_oCmd.CommandText = l_strSql.ToString
                        l_rdsCOM = p_oCmd.Execute
                        l_strSql.Remove(0, l_strSql.Length)
                    Catch ex As Exception
                        l_rdsCOM = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End Try
                    ' With no row, every SEPA check is skipped and this lookup captures no
                    ' beneficiary values, so label, address and town keep whatever they held
                    ' before.
                    If Not l_rdsCOM.EOF Then
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") = 0 Then
                            If Not IsCountryInSEPAZone(l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value.ToString) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            If CType(l_rdsCOM.Fields("BENEF_RIB_TYPE").Value, Integer) <> 1 Then 'IBAN
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            If l_rdsCOM.Fields("BENEF_BIC_CODE").Value Is System.DBNull.Value OrElse String.IsNullOrEmpty(l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString) Then
                                If IsBicMandatory(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibiccontrol", 0), "DEBTOR") Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Else
                                If (l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 8 AndAlso
                                 l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 11) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            End If
                        End If

                        If Not l_rdsCOM.Fields("BENEF_LABEL").Value Is System.DBNull.Value Then
                            l_strBenefLabel = l_rdsCOM.Fields("BENEF_LABEL").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_ADDRESS").Value Is System.DBNull.Value Then
                            l_strBenefAddress = l_rdsCOM.Fields("BENEF_ADDRESS").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_TOWN").Value Is System.DBNull.Value Then
                            l_strBenefTown = l_rdsCOM.Fields("BENEF_TOWN").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value Is System.DBNull.Value Then
                            l_strCODEPAYS_PAYE = l_rdsCOM.Fields("BENEF_BANK_COUNTRY").Value.ToString
                        End If
                        If Not l_rdsCOM.Fields("BENEF_BIC_CODE").Value Is System.DBNull.Value Then
                            l_strBankIdentifierPayer = l_rdsCOM.Fields("BENEF_BIC_CODE").Value.ToString
                        End If

                    End If
                    l_rdsCOM.Close()
                    l_rdsCOM = Nothing
                End If

            End If

            'la gestion des comptes de donneurs d'ordre multiples
            '---------------------------------------------------------------------------------------------------------------------

            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vionbehalfof", "NO"), "YES") = 0 Then
                '-----------------------
                'Verif non vide et validite du champ "Payeur"
                'Le payeur prend la valeur du donneur d'ordre s'il n'est pas renseigné
                '--------------------------------------------
                l_strTmp = p_hashVal("PAYEUR").ToString
                ' With Vionbehalfof = YES, an order may be paid on behalf of another party. A
                ' PAYEUR that differs from DONORDRE (both trimmed) must exist in DTSPAYPARTIES,
                ' and its NONRESIDENT flag replaces the ordering party's flag in the residency
                ' comparisons.
                If Not String.IsNullOrEmpty(l_strTmp) Then
                    If (String.Compare(l_strTmp.Trim, p_hashVal("DONORDRE").ToString.Trim) <> 0) Then
                        l_strSql.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                        l_strSql.Append(l_strTmp.Trim.Replace("'", "''"))
                        l_strSql.Append("'")

                        Try
                            p_oCmd.CommandText = l_strSql.ToString
                            l_rdsCOM = p_oCmd.Execute
                            l_strSql.Remove(0, l_strSql.Length)
                        Catch ex As Exception
                            l_rdsCOM = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                            Exit Sub
                        End Try

                        If l_rdsCOM.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "vint")
                            Exit Sub
                        Else
                            ' Same conversion as for DONORDRE; from here on, the paying party's
                            ' flag is the one compared with the beneficiary's.
                            l_strNONRESIDENT_DONNEUR_ORDRE = CType(l_rdsCOM.Fields("NONRESIDENT").Value, Integer).ToString
                            If String.IsNullOrEmpty(l_strNONRESIDENT_DONNEUR_ORDRE) Then l_strNONRESIDENT_DONNEUR_ORDRE = "0"
                            l_rdsCOM.Close()
                            l_rdsCOM = Nothing
                        End If
                    End If
                Else
                    ' An empty PAYEUR defaults to DONORDRE, which is known to be non-empty, so the
                    ' debit account lookup always has a party name.
                    p_hashVal("PAYEUR") = p_hashVal("DONORDRE").ToString
                End If

            Else
                ' Without the option, any imported PAYEUR is overwritten, so the debit account
                ' must belong to DONORDRE.
                p_hashVal("PAYEUR") = p_hashVal("DONORDRE").ToString

            End If

            'Verif non vide du champ "Compte"
            'Verif validite du champ
            'Verif appartenance du compte au payeur
            '--------------------------------------
            l_strSql.Append("SELECT DTSPAYAGENCE.IDBIC,CODEPAYS,LIBBANK,DTSPAYCPTE.FORMAT_COMPTE,DTSPAYCPTE.COMPTE from DTSPAYCPTE,DTSPAYAGENCE where DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and VPNAME = '")
            l_strSql.Append(p_hashVal("PAYEUR").ToString.Replace("'", "''"))
            l_strSql.Append("' and (COMPTE=N'")
            l_strSql.Append(p_hashVal("ACCT_FROM").ToString.Replace("'", "''"))
            l_strSql.Append("' OR CRITERE_ECLATEMENT=N'")
            l_strSql.Append(p_hashVal("ACCT_FROM").ToString.Trim.Replace("'", "''"))
            l_strSql.Append("')")

            Try
                p_oCmd.CommandText = l_strSql.ToString
                l_rdsCOM = p_oCmd.Execute
                l_strSql.Remove(0, l_strSql.Length)
            Catch ex As Exception
                l_rdsCOM = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                Exit Sub
            End Try

            ' No matching account rejects with IDS_COMPTE_A_DEBIT; when several rows match, only
            ' the first is used.
            If l_rdsCOM.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "vint")
                Exit Sub
            Else
                ' ACCT_FROM is replaced by the stored COMPTE. An order matched through
                ' CRITERE_ECLATEMENT is therefore saved with the stored account number, which is
                ' also the default FRAIS_ACCOUNT later.
                p_hashVal("ACCT_FROM") = l_rdsCOM.Fields("COMPTE").Value.ToString.Trim
                ' The agency country drives the CRG declaration branches and the ES/FR
                ' economic-reason choice; the bank label is compared with BANKEMET just below.
                l_strCODEPAYS = l_rdsCOM.Fields("CODEPAYS").Value.ToString.Trim
                l_strLIBBANK = l_rdsCOM.Fields("LIBBANK").Value.ToString.Trim

                ' SEPA mode also constrains the debit side. The agency country must be in the SEPA
                ' zone. FORMAT_COMPTE must equal 2 (IBAN, per the inline note, whereas the payee
                ' side uses 1 for that meaning). The agency BIC must be absent, unless
                ' IsBicMandatory requires it for the ENTITY role, or be 8 or 11 characters after
                ' trimming.
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") = 0 Then
                    If Not IsCountryInSEPAZone(l_strCODEPAYS) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    If CType(l_rdsCOM.Fields("FORMAT_COMPTE").Value, Integer) <> 2 Then 'IBAN
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    If l_rdsCOM.Fields("IDBIC").Value Is System.DBNull.Value OrElse String.IsNullOrEmpty(l_rdsCOM.Fields("IDBIC").Value.ToString) Then
                        If IsBicMandatory(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibiccontrol", 0), "ENTITY") Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        If (l_rdsCOM.Fields("IDBIC").Value.ToString.Trim.Length <> 8 AndAlso
                         l_rdsCOM.Fields("IDBIC").Value.ToString.Trim.Length <> 11) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                End If
            End If
            ' Closed on the success path only; the rejections above leave the closing to the
            ' Finally block.
            l_rdsCOM.Close()

            l_rdsCOM = Nothing

            'Si pas option "Vialldebitaccount", le compte donneur d'ordre doit appartenir à la banque emettrice
            '-------------------------------------------------------------------
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vialldebitaccount", "NO"), "NO") = 0 AndAlso
             String.Compare(l_strLIBBANK, p_hashVal("BANKEMET").ToString.Trim) <> 0 Then
                ' When Vialldebitaccount resolves to NO, the debit account's bank label must equal
                ' BANKEMET after trimming, so an order cannot debit an account held at a bank
                ' other than the issuing one.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DEBITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Verif non vide de BENEF_NAME
            'Verif validite de BENEF_NAME 
            'Verif PAYE<>BENEF_NAME
            '------------------------
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibeneficiary", "NO"), "YES") = 0 Then
                'Si BENEF_NAME non renseigné, alors BENEF_NAME = BENEF_LABEL
                If String.IsNullOrEmpty(p_hashVal("BENEF_NAME").ToString) Then
                    ' With Vibeneficiary = YES and no BENEF_NAME, BENEF_NAME is filled from
                    ' BENEF_LABEL cut to 35 characters. Example: a 40-character label keeps its
                    ' first 35 characters; a 20-character label is copied whole.
                    If p_hashVal("BENEF_LABEL").ToString.Length <= 35 Then
                        p_hashVal("BENEF_NAME") = p_hashVal("BENEF_LABEL").ToString
                    Else
                        p_hashVal("BENEF_NAME") = p_hashVal("BENEF_LABEL").ToString.Substring(0, 35)
                    End If
                End If
                ' If BENEF_LABEL was empty too, BENEF_NAME falls back to PAYE.
                l_strTmp = p_hashVal("BENEF_NAME").ToString
                If String.IsNullOrEmpty(l_strTmp) Then
                    'Cas où le champ BENEF_NAME n'existe pas, on affecte la valeur du beneficiaire a celui-ci
                    p_hashVal("BENEF_NAME") = p_hashVal("PAYE").ToString
                Else
                    ' A BENEF_NAME different from PAYE names a second party, which must be
                    ' registered in DTSPAYBENEF for the entity, with a label no longer than the
                    ' payee name limit. Only BENEF_NAME is trimmed before the comparison.
                    If (String.Compare(l_strTmp.Trim, p_hashVal("PAYE").ToString) <> 0) Then
                        l_strSql.Append("SELECT BENEF_NON_RESIDENT,BENEF_LABEL from DTSPAYBENEF where BENEF_NAME = N'")
                        l_strSql.Append(l_strTmp.Replace("'", "''").Trim)
                        l_strSql.Append("' and VPNAME = '")
                        l_strSql.Append(Entity_Name)
                        l_strSql.Append("'")

                        Try
                            p_oCmd.CommandText = l_strSql.ToString
                            l_rdsCOM = p_oCmd.Execute
                            l_strSql.Remove(0, l_strSql.Length)
                        Catch ex As Exception
                            l_rdsCOM = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vint")
                            Exit Sub
                        End Try

                        If l_rdsCOM.EOF Then
                            ' The rejection exits with the recordset open; the Finally block
                            ' closes it.
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_TIERS_INEXISTANT", "", p_hwdRjFile, "vint")
                            Exit Sub
                        End If
                        ' This party's BENEF_LABEL is read without a null test; DBNull.ToString
                        ' gives an empty string, which passes the length test.
                        If l_rdsCOM.Fields("BENEF_LABEL").Value.ToString.Length > l_iMaxLengthPayeeName Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_iMaxLengthPayeeName.ToString, p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                        l_rdsCOM.Close()
                        l_rdsCOM = Nothing
                    End If
                End If
            Else
                'Cas où le champ BENEF_NAME n'existe pas, on affecte la valeur du beneficiaire a celui-ci
                p_hashVal("BENEF_NAME") = p_hashVal("PAYE").ToString
            End If

            'Test d'existence et de longueur des zones intermediaires
            '-----------------------------------------------------------------------
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viintermediary", "NO"), "YES") = 0 Then

                ' Bic
                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viintermediarybic", "NO") = "YES" Then
                    ' The intermediary bank BIC is checked only when Viintermediary and
                    ' Viintermediarybic are both YES. It is optional, but when present it must be
                    ' 8 or 11 characters long. Example: a 9-character value is rejected with
                    ' IDS_LONGUEUR_CODE_.
                    l_strTmp = p_hashVal("INT_BANK_BIC_CODE").ToString
                    If l_strTmp.Length > 0 AndAlso (Not (l_strTmp.Length = 8) And Not (l_strTmp.Length = 11)) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CODE_", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                End If

                'Coordonnees
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viintermediaryadress", "NO"), "YES") = 0 Then
                    ' Intermediary coordinates are limited to 140 characters when
                    ' Viintermediaryadress is YES, and blanked otherwise.
                    If p_hashVal("COORDONES").ToString.Length > 140 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_COO", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                Else
                    p_hashVal("COORDONES") = ""
                End If

                'Pays
                l_strTmp = p_hashVal("BANK_INTER_COUNTRY_CODE").ToString
                ' The intermediary bank country is validated by IsCountryCode only when
                ' Vibkintercountry is YES and a value is present; in every other case it is
                ' blanked. None of the intermediary fields is touched when Viintermediary is not
                ' YES.
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibkintercountry", "NO"), "YES") = 0 And l_strTmp.Length > 0 Then
                    If Not IsCountryCode(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_PAYS_BANQUE_INTERMEDIAIRE_INCONNU", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                Else
                    p_hashVal("BANK_INTER_COUNTRY_CODE") = ""
                End If

            End If

            'Controle format reference donnee par le client
            '----------------------------------------------
            l_strTmp = p_hashVal("USER_REFERENCE").ToString
            ' Viuserreference, read with 128 as last argument, is both a presence rule and a
            ' length limit: a positive limit makes USER_REFERENCE mandatory, and a limit of 0 lets
            ' only an empty value through. Example: limit 0 with "A" gives length 1 > 0, which is
            ' rejected with IDS_LONGUEUR_RE and detail "0".
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viuserreference", 128)
            If l_iLength > 0 And String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "vint")
                Exit Sub
            ElseIf l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_iLength.ToString, p_hwdRjFile, "vint")
                Exit Sub
            End If


            'Controle format reference
            '------------------------------------------------------------------------------------
            l_strTmp = p_hashVal("REFERENCE").ToString
            ' Same rule for REFERENCE, read with 16 as last argument. Example: with a limit of 16,
            ' a 17-character reference is rejected with detail "16", and an empty one is rejected
            ' as missing.
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vireference", 16)
            If l_iLength > 0 And String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "vint")
                Exit Sub
            ElseIf l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_iLength.ToString, p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Controle format reference Bénéficiaire
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibeneficiaryreference", 0)
            ' REFERENCE_BENEF is optional but bounded by Vibeneficiaryreference; if that resolves
            ' to 0, any non-empty value is rejected.
            l_strTmp = p_hashVal("REFERENCE_BENEF").ToString
            If l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_BENEF_CTRLERR", l_iLength.ToString, p_hwdRjFile, "vint")
                p_blnSuccess = False
                Exit Sub
            End If

            'Controle format montant
            '------------------
            l_strTmp = p_hashVal("AMOUNT").ToString
            ' Viamount is the maximum length of the normalised amount text. If it resolves to 0,
            ' every amount that parses is rejected with IDS_LONGUEUR_MO, because its text has at
            ' least one character.
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viamount", 0)
            If String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vint")
                Exit Sub
            Else
                ' AMOUNT is converted to Double and back in the current culture before its length
                ' is measured, so the limit applies to the normalised text. Example: in a culture
                ' using a point, "0012.50" becomes "12.5", length 4. Text that does not convert,
                ' such as letters, is rejected as IDS_MONTANT_DE_T. IsValidAmount also sees the
                ' normalised text, while m_CtrlMaxAmount below receives AMOUNT as imported.
                Dim l_dblAmount As Double
                If Not Double.TryParse(l_strTmp, l_dblAmount) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
                l_strTmp = l_dblAmount.ToString
                If l_strTmp.Length > l_iLength Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", l_iLength.ToString, p_hwdRjFile, "vint")
                    Exit Sub
                ElseIf Not IsValidAmount(l_strTmp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    ' m_CtrlMaxAmount receives the Videfaultmaxamount option, the issuing bank and
                    ' the raw AMOUNT. Result 1 rejects with IDS_PAY_MONT_SUP_PAYS, result 2
                    ' rejects with IDS_PAY_MONT_SUP, and any other result lets the order continue.
                    Select Case m_CtrlMaxAmount(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videfaultmaxamount", 0), p_hashVal("BANKEMET").ToString, p_oCmd, p_hashVal("AMOUNT").ToString)
                        Case 1
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_MONT_SUP_PAYS", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        Case 2
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_MONT_SUP", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                    End Select
                End If
            End If

            'Controle format devise
            '----------------------
            l_strTmp = p_hashVal("CURRENCY_AMOUNT").ToString
            ' CURRENCY_AMOUNT must be present and accepted by IsCurrencyCode; in SEPA mode it must
            ' also be exactly "EUR".
            If String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "vint")
                Exit Sub
            Else
                If Not IsCurrencyCode(l_strTmp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
                'CSFR00022707 Controle que la devise de l'instruction doit etre en euro en mode SEPA
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") = 0 Then
                    If String.Compare(l_strTmp, "EUR") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CURRENCY_AMOUNT_SEPA", "", p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

                'US THRESHOLD
                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "VicontrolUSthp", 0) = 1 Then
                    ' The US rule applies when the currency is USD or the beneficiary bank country
                    ' captured earlier is US. The beneficiary label then needs at least 4
                    ' characters, and the address and town at least 3 each. Example: a 3-character
                    ' label is rejected with IDS_AML_ERR1, and an empty address, as left when no
                    ' beneficiary row was read, is rejected with IDS_AML_ERR2.
                    If String.Compare(p_hashVal("CURRENCY_AMOUNT").ToString, "USD") = 0 OrElse String.Compare(l_strCODEPAYS_PAYE, "US") = 0 Then
                        If l_strBenefLabel.Length < 4 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR1", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                        If l_strBenefAddress.Length < 3 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR2", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                        If l_strBenefTown.Length < 3 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR3", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If

                End If

                'CSFR00020931 – BO DT / Devise - Opération de change intégrée 
                'Controle conditions de la transcription du montant en debitant l'expression
                Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vicurrencytransfert", "NO")
                    ' With Vicurrencytransfert = YES, MONTANTENDEVT must be "0" or "1", so an
                    ' empty value is rejected. Otherwise it is forced to "0", except that strict
                    ' control (m_blnStrictCtrl) rejects any non-empty value other than "0".
                    Case "YES"

                        Select Case p_hashVal("MONTANTENDEVT").ToString
                            Case "1", "0" ' 1 = True , 0 = False
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_EXPRESSION_D", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Case Else

                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MONTANTENDEVT").ToString) AndAlso (String.Compare(p_hashVal("MONTANTENDEVT").ToString, "0") <> 0) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_EXPRESSION_DU", "", p_hwdRjFile, "vint")
                            Exit Sub
                        Else
                            ' With the option off, MONTANTENDEVT ends as "0" whenever the order is
                            ' not rejected.
                            p_hashVal("MONTANTENDEVT") = "0"
                        End If

                End Select
            End If

            'Controle Date Execution
            '------------------------
            l_strTmp = p_hashVal("OP_DATE").ToString
            ' OP_DATE must be present and pass IsValidDate before m_CtrlOpDate sees it.
            If String.IsNullOrEmpty(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vint")
                Exit Sub
            End If

            If Not IsValidDate(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vint")
                Exit Sub
            End If
            ' m_CtrlOpDate receives the rejection stream and the row index. A True result ends
            ' processing with p_blnSuccess False, without a further rejection call from this
            ' method.
            If m_CtrlOpDate(l_strTmp, p_oCmd, p_hashVal, p_i, p_hwdRjFile, "vint") Then
                p_blnSuccess = False
                Exit Sub
            End If
            'Controle Date Valeur
            '---------------------
            l_strTmp = p_hashVal("VAL_DATE").ToString
            ' VAL_DATE is passed to IsValidDate even when empty, so IsValidDate alone decides
            ' whether an empty value date passes.
            If Not IsValidDate(l_strTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "vint")
                p_blnSuccess = False
                Exit Sub
            End If

            'Controle Motif
            '--------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vireason", 0)
            ' MOTIF may be empty unless Vireasonmandatory is YES. A non-empty value longer than
            ' Vireason is rejected, so if Vireason resolves to 0, any non-empty reason is
            ' rejected.
            l_strTmp = p_hashVal("MOTIF").ToString
            If String.IsNullOrEmpty(l_strTmp) Then
                'Ecart specifique motif obligatoire dans la gestion des VI
                '---------------------------------------------------------
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vireasonmandatory", "NO"), "YES") = 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_OBLIG", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            ElseIf l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", l_iLength.ToString, p_hwdRjFile, "vint")
                Exit Sub
            End If

            'Controle Frais
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifees", "NO")
                ' With Vifees = YES, IMP_FRAIS must be "1", "2", "3" or "5", and the matching
                ' option (Vifeespayor, Vifeespayee, Vifeesshare or Vifeesagreement) must not be
                ' NO; an empty or other value is rejected. Example: "2" with Vifeespayee = NO is
                ' rejected with IDS_IMPUTATION_DES.
                Case "YES"
                    l_strTmp = p_hashVal("IMP_FRAIS").ToString
                    If String.IsNullOrEmpty(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        Select Case l_strTmp
                            Case "1" 'ouinonsourcedestin
                                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifeespayor", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "2" 'destesucentrale
                                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifeespayee", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "3" 'partagedesfrais
                                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifeesshare", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "5" 'chargeautro
                                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifeesagreement", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    End If
                Case Else
                    ' When fees are not enabled, strict control rejects any imported value;
                    ' otherwise IMP_FRAIS becomes "0", which the fee account check below relies
                    ' on.
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("IMP_FRAIS").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES_", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("IMP_FRAIS") = "0"
                    End If
            End Select

            'Controle compte frais / clé de frais
            '------------------------------------
            If String.Compare(p_hashVal("IMP_FRAIS").ToString, "0") <> 0 Then
                ' FRAIS_ACCOUNT depends on the allocation. For "1" and "3", an empty value
                ' defaults to ACCT_FROM, which already holds the stored account number. For the
                ' other non-zero allocations it must be empty, and with "0" it must be empty as
                ' well.
                l_strTmp = p_hashVal("FRAIS_ACCOUNT").ToString
                Select Case p_hashVal("IMP_FRAIS").ToString
                    Case "1", "3" 'ouinonsourcedestin et partagedesfrais
                        If String.IsNullOrEmpty(l_strTmp) Then
                            p_hashVal("FRAIS_ACCOUNT") = p_hashVal("ACCT_FROM").ToString
                        End If
                    Case Else
                        If Not String.IsNullOrEmpty(l_strTmp) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS", "", p_hwdRjFile, "vint")
                            Exit Sub
                        End If
                End Select
            Else
                If Not String.IsNullOrEmpty(p_hashVal("FRAIS_ACCOUNT").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS_M", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            End If

            'Controle finalité
            '------------------
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinality", "NO"), "YES") = 0 Then
                ' With Vifinality = YES, FINALITY must be one of the listed codes, and that code's
                ' own option must not be NO; empty and unlisted values are rejected. Without the
                ' option FINALITY is forced to "0". Example: "30" is accepted only if
                ' Vifinalitycash is not NO.
                Select Case p_hashVal("FINALITY").ToString
                    Case "1" 'salary
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitysalary", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "3" 'pension
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitypension", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "11" 'othersfinini
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityothers", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "30" 'cash
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitycash", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "31" 'cort
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitycort", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "32" 'divigenerales
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitydivi", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "33" 'hedg
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityhedg", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "34" 'intc
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityintc", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "35" 'inte
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityinte", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "36" 'loan
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityloan", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "37" 'secu
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitysecu", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "38" 'ssbe
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityssbe", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "39" 'taxs
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitytaxs", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "40" 'trad
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitytrad", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "41" 'vatx
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalityvatx", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "42" 'whld
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitywhld", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "43" 'govt
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitygovt", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "44" 'Supp
                        If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifinalitysupp", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                            p_blnSuccess = False
                            Exit Sub
                        End If

                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                End Select
            Else
                p_hashVal("FINALITY") = "0"
            End If

            'Controle type de reglement
            '--------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipaymentmode", "NO")
                Case "YES"
                    ' With Vipaymentmode = YES, REG_MODE must be "1", "2", "3" or "13", each
                    ' allowed by its own option; empty and other values are rejected.
                    l_strTmp = p_hashVal("REG_MODE").ToString
                    If String.IsNullOrEmpty(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGL", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        Select Case l_strTmp
                            Case "1" 'bkorder
                                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipaymentmodest", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "2"
                                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipaymentmodechqour", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "3"
                                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipaymentmodechqben", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Case "13"
                                If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipaymentmodemisd", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vint")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    End If
                Case Else
                    ' REG_MODE "0" matches neither "2" nor "3" in the combination checks below.
                    p_hashVal("REG_MODE") = "0"
            End Select

            'Controle achat devise
            '----------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viachatdevises", "NO")
                ' ACHAT_PREALABLE must be "0" or "1" when Viachatdevises is YES. When the option
                ' is off the value is not normalised: strict control rejects any value, but
                ' without strict control an imported "1" is kept and still turns on the contract
                ' reference, purchase date and rate checks below.
                Case "YES"
                    Select Case p_hashVal("ACHAT_PREALABLE").ToString
                        Case "0", "1" ' 1 = True , 0 = False
                        Case Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACHAT_DE_DEV", "", p_hwdRjFile, "vint")
                            Exit Sub
                    End Select
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ACHAT_PREALABLE").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACHAT_DE_DE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
            End Select

            'Controle reference numeros contrat (si achat devises)
            '------------------------------------------------------
            Select Case p_hashVal("ACHAT_PREALABLE").ToString
                Case "1" ' 1 = True 
                    ' For a prior currency purchase ("1"), REF_CONTRACTCHANGE is bounded by
                    ' Viachatdevisesreference; for any other value it must be empty.
                    l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viachatdevisesreference", 0)
                    If p_hashVal("REF_CONTRACTCHANGE").ToString.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFER", l_iLength.ToString, p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(p_hashVal("REF_CONTRACTCHANGE").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_CON", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
            End Select

            'Controle Date achat (si achat devises)
            '---------------------------------------
            Select Case p_hashVal("ACHAT_PREALABLE").ToString
                Case "1" ' 1 = True 
                    ' For a prior purchase the purchase date is optional but must pass IsValidDate
                    ' when given; without a prior purchase it must be empty.
                    l_strTmp = p_hashVal("DATE_ACHAT").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        If Not IsValidDate(l_strTmp) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_D", "", p_hwdRjFile, "vint")
                            Exit Sub
                        End If
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(p_hashVal("DATE_ACHAT").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DACHAT_", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
            End Select

            'Controle Taux (si achat devises)
            '---------------------------------
            Select Case p_hashVal("ACHAT_PREALABLE").ToString
                Case "1" ' 1 = True 
                    l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vitauxdechange", 0)
                    ' TAUX_CHANGE is converted with CType to Double, so an empty or non-numeric
                    ' rate raises an exception handled by the outer Catch instead of a rejection.
                    ' The converted text is measured against Vitauxdechange, and any comma is
                    ' turned into a point for IsValidRate. Example: in a culture with a decimal
                    ' comma, 1.25 prints as "1,25" (length 4) and is checked as "1.25".
                    l_strTmp = CType(p_hashVal("TAUX_CHANGE"), Double).ToString
                    If (l_strTmp.Length > l_iLength) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TA", l_iLength.ToString, p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        If Not IsValidRate(l_strTmp.Replace(",", ".")) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TAUX_DE_CHANG", "", p_hwdRjFile, "vint")
                            Exit Sub
                        End If
                    End If
                Case Else
                    ' Without a prior purchase, the rate must be empty.
                    If Not String.IsNullOrEmpty(p_hashVal("TAUX_CHANGE").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TAUX_DE_CHANGE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
            End Select

            'Controle facture(invoices)
            '--------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viinvoiceref", 0)
            ' Invoice reference and detail are optional; a non-empty value longer than
            ' Viinvoiceref or Viinvoicesdetail is rejected, with the limit passed as detail.
            l_strTmp = p_hashVal("INVOICEREF").ToString
            If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFERENCE_FACTURE", l_iLength.ToString, p_hwdRjFile, "vint")
                Exit Sub
            End If
            l_strTmp = p_hashVal("INVOICEDETAIL").ToString
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viinvoicesdetail", 0)
            If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_DETAIL_FACTURE", l_iLength.ToString, p_hwdRjFile, "vint")
                p_blnSuccess = False
                Exit Sub
            End If
            ' With Viinvoicedate = YES, an empty invoice date is rejected only under strict
            ' control, and a given date must pass IsValidDate; without the option the date is
            ' blanked.
            If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viinvoicedate", "NO") = "YES" Then
                l_strTmp = p_hashVal("INVOICEDATE").ToString
                If String.IsNullOrEmpty(l_strTmp) Then
                    If (m_blnStrictCtrl) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_FACTURE_NON_SAISIE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                ElseIf Not IsValidDate(l_strTmp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_FACTURE_INCORRECT", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            Else
                p_hashVal("INVOICEDATE") = ""
            End If

            '----------------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viamountpaid", 0)
            ' A positive Viamountpaid makes AMOUNTPAID a bounded amount. Its length is checked
            ' first, then IsValidAmount runs on the raw text, which is not normalised as AMOUNT
            ' is. A limit of 0 blanks the field. ORIGINAMOUNT and DISCOUNTAMOUNT follow the same
            ' scheme.
            If l_iLength > 0 Then
                l_strTmp = p_hashVal("AMOUNTPAID").ToString
                If Not String.IsNullOrEmpty(l_strTmp) Then
                    If l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_PAYE_SUPERIEUR_A", l_iLength.ToString, p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                    If Not IsValidAmount(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_PAYE_INCORRECT", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal("AMOUNTPAID") = ""
            End If
            '----------------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vioriginamount", 0)
            If l_iLength > 0 Then
                l_strTmp = p_hashVal("ORIGINAMOUNT").ToString
                If Not String.IsNullOrEmpty(l_strTmp) Then
                    If l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_ORIGINE_SUPERIEUR_A", l_iLength.ToString, p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                    If Not IsValidAmount(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_ORIGINE_INCORRECT", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal("ORIGINAMOUNT") = ""
            End If
            '----------------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vidiscountamount", 0)
            If l_iLength > 0 Then
                l_strTmp = p_hashVal("DISCOUNTAMOUNT").ToString
                If Not String.IsNullOrEmpty(l_strTmp) Then
                    If l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_REMISE_SUPERIEUR_A", l_iLength.ToString, p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                    If Not IsValidAmount(l_strTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_REMISE_INCORRECT", "", p_hwdRjFile, "vint")
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal("DISCOUNTAMOUNT") = ""
            End If

            'Controle avertissement beneficiaire et support avertissement
            '------------------------------------------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipayeenotice", "NO")
                ' The payee notice is normalised in three dependent steps that must stay in this
                ' order. First, ALERTBENEF becomes "0" or "1". Next, ALERTBENEFMODE must be "1" to
                ' "5" when the notice is "1", and otherwise must be empty, in which case it is set
                ' to "0". Last, ALERTBENEFWITH is required when the mode is not "0" and forbidden
                ' when it is. Example: ALERTBENEF "1", mode "3" and an empty ALERTBENEFWITH is
                ' rejected with IDS_NUMERO_DAVE.
                Case "YES"
                    l_strTmp = p_hashVal("ALERTBENEF").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'Non ou Oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEME", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("ALERTBENEF") = "0"
                    End If
                Case Else
                    ' With the option off, strict control rejects any value, "0" included;
                    ' otherwise the flag is forced to "0", which then requires the mode and
                    ' contact to be empty.
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ALERTBENEF").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMEN", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("ALERTBENEF") = "0"
                    End If
            End Select

            If String.Compare(p_hashVal("ALERTBENEF").ToString, "1") = 0 Then 'oui
                Select Case p_hashVal("ALERTBENEFMODE").ToString
                    Case "1", "2", "3", "4", "5" 'avoprio, avonorm, mcrprio, mcrnorm, telecopie
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_AVERTI", "", p_hwdRjFile, "vint")
                        Exit Sub
                End Select
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFMODE").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DAVERT", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    p_hashVal("ALERTBENEFMODE") = "0"
                End If
            End If

            If String.Compare(p_hashVal("ALERTBENEFMODE").ToString, "0") <> 0 Then 'different de none
                If String.IsNullOrEmpty(p_hashVal("ALERTBENEFWITH").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVE", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFWITH").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVER", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            End If

            'Controle avertissement banque du beneficiaire et support avertissement
            '------------------------------------------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vibqpayeenotice", "NO")
                ' Same three-step scheme for the notice to the payee's bank, using the
                ' ALERTBENEFBQ fields and Vibqpayeenotice.
                Case "YES"
                    l_strTmp = p_hashVal("ALERTBENEFBQ").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'Non ou Oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMENT", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("ALERTBENEFBQ") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFBQ").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMENT_", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("ALERTBENEFBQ") = "0"
                    End If
            End Select

            If String.Compare(p_hashVal("ALERTBENEFBQ").ToString, "1") = 0 Then 'oui
                Select Case p_hashVal("ALERTBENEFBQMODE").ToString
                    Case "1", "2", "3", "4", "5" 'avoprio, avonorm, mcrprio, mcrnorm, telecopie
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_AVERTIS", "", p_hwdRjFile, "vint")
                        Exit Sub
                End Select
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFBQMODE").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DAVERTI", "", p_hwdRjFile, "vint")
                    Exit Sub
                Else
                    p_hashVal("ALERTBENEFBQMODE") = "0"
                End If
            End If

            If String.Compare(p_hashVal("ALERTBENEFBQMODE").ToString, "0") <> 0 Then 'different de none
                If String.IsNullOrEmpty(p_hashVal("ALERTBENEFBQWITH").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVERT", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFBQWITH").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVERTI", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            End If

            'Controle client en instruction committente
            '-------------------------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vicorptrade", "NO")
                ' Each yes/no instruction flag below follows one scheme: with its option YES the
                ' value must be "0" or "1", and an empty value becomes "0"; with the option off it
                ' becomes "0", subject to strict control. For REGCONTRAT, strict control rejects
                ' any non-empty value, whereas for REGINCONTRAT, PAYACOMPENS, EXECPRIORIT and
                ' EXECRTGS it accepts "0".
                Case "YES"
                    l_strTmp = p_hashVal("REGCONTRAT").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'NONoui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_D", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("REGCONTRAT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("REGCONTRAT").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_DE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("REGCONTRAT") = "0"
                    End If
            End Select

            'Controle paye pendant execution comptable
            '-----------------------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viintracompanypayment", "NO")
                Case "YES"
                    l_strTmp = p_hashVal("REGINCONTRAT").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'NON ou oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_P", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("REGINCONTRAT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("REGINCONTRAT").ToString) AndAlso (String.Compare(p_hashVal("REGINCONTRAT").ToString, "0") <> 0) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PA", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("REGINCONTRAT") = "0"
                    End If
            End Select

            'Controle paye a compenser
            '-------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viacompenser", "NO")
                Case "YES"
                    l_strTmp = p_hashVal("PAYACOMPENS").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'NONoui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PAI", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("PAYACOMPENS") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("PAYACOMPENS").ToString) AndAlso (String.Compare(p_hashVal("PAYACOMPENS").ToString, "0") <> 0) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PAIE", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("PAYACOMPENS") = "0"
                    End If
            End Select

            'Controle reglement execution prioritaire
            '----------------------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viexecutionprioritary", "NO")
                Case "YES"
                    l_strTmp = p_hashVal("EXECPRIORIT").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'non ou oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_E", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("EXECPRIORIT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("EXECPRIORIT").ToString) AndAlso String.Compare(p_hashVal("EXECPRIORIT").ToString, "0") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EX", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("EXECPRIORIT") = "0"
                    End If
            End Select
            'Controle execution RTGS
            '------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViexecutionRTGS", "NO")
                Case "YES"
                    l_strTmp = p_hashVal("EXECRTGS").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'NON ou oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXE", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("EXECRTGS") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("EXECRTGS").ToString) AndAlso (String.Compare(p_hashVal("EXECRTGS").ToString, "0") <> 0) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXEC", "", p_hwdRjFile, "vint")
                        Exit Sub
                    Else
                        p_hashVal("EXECRTGS") = "0"
                    End If
            End Select

            'Controle paiement direct CCC
            '-----------------------------
            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "VidirectpaymentCCC", "NO")
                ' PAYMENT_CCC differs from the flags above: with the option off it is forced to
                ' "0", with no strict-control rejection.
                Case "YES"
                    l_strTmp = p_hashVal("PAYMENT_CCC").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'NON ou oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYMENT_CCC_CTRLERR", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("PAYMENT_CCC") = "0"
                    End If
                Case Else
                    p_hashVal("PAYMENT_CCC") = "0"
            End Select

            ' A voir si l'utilisateur a coché Execution RTGS et Paye a compenser   
            '-------------------------------------------------------------------
            If String.Compare(p_hashVal("EXECRTGS").ToString, "1") = 0 And String.Compare(p_hashVal("PAYACOMPENS").ToString, "1") = 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_A", "", p_hwdRjFile, "vint")
                Exit Sub
            Else
                If String.Compare(p_hashVal("PAYACOMPENS").ToString, "1") = 0 And (String.Compare(p_hashVal("REG_MODE").ToString, "2") = 0 Or String.Compare(p_hashVal("REG_MODE").ToString, "3") = 0) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_A_", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
                If String.Compare(p_hashVal("ALERTBENEF").ToString, "1") = 0 And (String.Compare(p_hashVal("REG_MODE").ToString, "2") = 0 Or String.Compare(p_hashVal("REG_MODE").ToString, "3") = 0) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_AV", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
                If String.Compare(p_hashVal("EXECRTGS").ToString, "1") = 0 And (String.Compare(p_hashVal("REG_MODE").ToString, "2") = 0 Or String.Compare(p_hashVal("REG_MODE").ToString, "3") = 0) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXECU", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
                If String.Compare(p_hashVal("EXECPRIORIT").ToString, "1") = 0 And (String.Compare(p_hashVal("REG_MODE").ToString, "2") = 0 Or String.Compare(p_hashVal("REG_MODE").ToString, "3") = 0) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXECUT", "", p_hwdRjFile, "vint")
                    Exit Sub
                End If
            End If
            '-------------------------------------------------------------------

            'Controle instruction bilaterale
            '--------------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viinstrbilaterale", 0)
            ' INSTBILAT is optional and bounded by Viinstrbilaterale; with a limit of 0, any
            ' non-empty value is rejected.
            l_strTmp = p_hashVal("INSTBILAT").ToString
            If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_INS", l_iLength.ToString, p_hwdRjFile, "vint")
                Exit Sub
            End If

            '------------------------------------------------
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipmtadviceref", 0)
            ' AVP_REF is kept and bounded only when Vipmtadviceref is positive; otherwise it is
            ' blanked.
            If l_iLength > 0 Then
                l_strTmp = p_hashVal("AVP_REF").ToString
                If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AVP_REF_SUPERIEUR_A", l_iLength.ToString, p_hwdRjFile, "vint")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal("AVP_REF") = ""
            End If
            '------------------------------------------------

            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vipmtadvicemode", "NO")
                ' With Vipmtadvicemode = YES, the advice type decides which advice fields survive.
                ' Types "0", "1", "2", "3" and "5" blank the name, address lines and country but
                ' keep AVP_MISD_TEXT. Type "4" blanks the text and keeps the name and address.
                ' Other values are rejected, and an empty type becomes "0" without blanking
                ' anything. With the option off, the type is "0" and every advice field is
                ' blanked.
                Case "YES"
                    l_strTmp = p_hashVal("AVP_MISD_TYPE").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1", "2", "3", "5" 'none, post, fax, e-mail ,without
                                p_hashVal("AVP_MISD_NAME") = ""
                                p_hashVal("AVP_MISD_ADDR1") = ""
                                p_hashVal("AVP_MISD_ADDR2") = ""
                                p_hashVal("AVP_MISD_ISOPAYS") = ""
                            Case "4" 'free text
                                p_hashVal("AVP_MISD_TEXT") = ""
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MISDTYPE_CODE_CTRLERR", "", p_hwdRjFile, "vint")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("AVP_MISD_TYPE") = "0"
                    End If
                Case Else
                    p_hashVal("AVP_MISD_TYPE") = "0"
                    p_hashVal("AVP_MISD_TEXT") = ""
                    p_hashVal("AVP_MISD_NAME") = ""
                    p_hashVal("AVP_MISD_ADDR1") = ""
                    p_hashVal("AVP_MISD_ADDR2") = ""
                    p_hashVal("AVP_MISD_ISOPAYS") = ""
            End Select

            ' DOCREF follows the same scheme as AVP_REF, using Vidocref.
            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vidocref", 0)
            If l_iLength > 0 Then
                l_strTmp = p_hashVal("DOCREF").ToString
                If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DOCREF_ERR", l_iLength.ToString, p_hwdRjFile, "vint")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal("DOCREF") = ""
            End If

            ' Declaration data depends on the PAYMUL mode. In any mode other than CRG, a single
            ' economic reason ECO_MOTIF, a declared country, free text, the goods flag and
            ' NIF/NOF/ISIN are checked, and the detailed declaration fields are blanked at the
            ' end. In CRG mode the checks follow the debit account country instead.
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "CRG") <> 0 Then
                'Controle motif économique si Pays de B = Pays du bénéficiaire
                '--------------------------------------------------------------
                Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")
                    Case "YES"
                        ' The economic reason is checked only when the payer's and beneficiary's
                        ' non-resident flags differ, both converted to Integer. The validator
                        ' depends on the debit account country. ES outside SEPA uses IsEcomotifES.
                        ' FR outside SEPA, with m_IsAeEcoMotif true for the beneficiary's bank
                        ' country and BIC, uses IsEcomotifAE. Every other case uses IsEcomotif.
                        ' Each validator also gets the viopenecoreason option.
                        If CType(l_strNONRESIDENT_DONNEUR_ORDRE, Integer) <> CType(l_strNONRESIDENT_BENEF, Integer) Then

                            l_strTmp = p_hashVal("ECO_MOTIF").ToString
                            If Not String.IsNullOrEmpty(l_strTmp) Then
                                If String.Compare(l_strCODEPAYS, "ES") = 0 AndAlso String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") <> 0 Then
                                    If IsEcomotifES(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                ElseIf String.Compare(l_strCODEPAYS, "FR") = 0 AndAlso String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViPAYMULmode", ""), "SEPA") <> 0 AndAlso m_IsAeEcoMotif(l_strCODEPAYS_PAYE, l_strBankIdentifierPayer) Then
                                    If IsEcomotifAE(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If

                                Else
                                    If IsEcomotif(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                End If
                            Else
                                ' An empty reason is normalised to an empty string; when the flags
                                ' are equal, ECO_MOTIF is left as imported.
                                p_hashVal("ECO_MOTIF") = ""
                            End If
                        End If
                    Case Else
                        ' With the option off, strict control rejects any reason; otherwise
                        ' ECO_MOTIF is blanked.
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ECO_MOTIF").ToString) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                            Exit Sub
                        Else
                            p_hashVal("ECO_MOTIF") = ""
                        End If
                End Select

                'Controle pays donné par le client
                'Cree un ecart pour verifier si le pays est a saisir
                '---------------------------------------------------
                Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vicountry", "NO")
                    Case "YES"
                        ' With Vicountry = YES, a given COUNTRY is validated by IsCountryCode only
                        ' when the residency flags differ, and blanked when they are equal. With
                        ' the option off, a value is kept unless strict control rejects it.
                        l_strTmp = p_hashVal("COUNTRY").ToString
                        If Not String.IsNullOrEmpty(l_strTmp) Then
                            If (CType(l_strNONRESIDENT_DONNEUR_ORDRE, Integer) <> CType(l_strNONRESIDENT_BENEF, Integer)) Then
                                If Not IsCountryCode(l_strTmp) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If
                            Else
                                p_hashVal("COUNTRY") = ""
                            End If
                        End If
                    Case Else
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vint")
                            Exit Sub
                        End If
                End Select


                ' ****************************************************
                '             Controle Texte libre 
                l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifreetext", 0)
                ' TEXTELIBRE is bounded by Vifreetext; with a limit of 0, any non-empty text is
                ' rejected.
                l_strTmp = p_hashVal("TEXTELIBRE").ToString
                If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_iLength.ToString, p_hwdRjFile, "vint")
                    Exit Sub
                End If

                'Ecart declaration de marchandises
                Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videclarationgoods", "NO")
                    ' GOODS_BUY is never rejected: an unexpected value, an empty value and a
                    ' disabled option all end as "0".
                    Case "YES"
                        l_strTmp = p_hashVal("GOODS_BUY").ToString
                        If Not String.IsNullOrEmpty(l_strTmp) Then
                            Select Case l_strTmp
                                Case "0", "1" 'non ou oui
                                Case Else
                                    p_hashVal("GOODS_BUY") = "0"
                            End Select
                        Else
                            p_hashVal("GOODS_BUY") = "0"
                        End If
                    Case Else
                        p_hashVal("GOODS_BUY") = "0"
                End Select

                'NIF du mandataire de paiement
                l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videclarationnif", 0)
                ' NIF, NOF and ISIN each follow the same rule: a positive limit bounds a non-empty
                ' value, and a limit of 0 blanks the field.
                If l_iLength > 0 Then
                    l_strTmp = p_hashVal("NIF").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_NIF_CTRLERR", l_iLength.ToString, p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal("NIF") = ""
                End If


                'NOF du mandataire de paiement
                l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videclarationnof", 0)
                If l_iLength > 0 Then
                    l_strTmp = p_hashVal("NOF").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_NOF_CTRLERR", l_iLength.ToString, p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal("NOF") = ""
                End If


                'ISIN
                l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videclarationisin", 0)
                If l_iLength > 0 Then
                    l_strTmp = p_hashVal("ISIN").ToString
                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_ISIN_CTRLERR", l_iLength.ToString, p_hwdRjFile, "vint")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal("ISIN") = ""
                End If

                ' Outside CRG mode, the detailed declaration fields are cleared before the insert.
                ' DIRECT_DECLARANT becomes "0", AMOUNT1 and DATE1 are blanked while MOTIF_ECO1 is
                ' kept, and series 2 to 12 and the LZB, purchase, sale, stocking, expiry, action
                ' and capital fields are emptied.
                p_hashVal("DIRECT_DECLARANT") = "0"

                p_hashVal("AMOUNT1") = ""
                p_hashVal("DATE1") = ""

                For i = 2 To 12
                    p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                    p_hashVal("AMOUNT" & i.ToString() & "") = ""
                    p_hashVal("DATE" & i.ToString() & "") = ""
                Next

                p_hashVal("ID_LZB") = ""
                p_hashVal("BRANCH_ID_LZB") = ""
                p_hashVal("PAYOR_ID_LZB") = ""
                p_hashVal("BUY_TEXT") = ""
                p_hashVal("BUY_CODE") = ""
                p_hashVal("BUY_COUNTRY_CODE") = ""
                p_hashVal("BUY_AMOUNT") = ""
                p_hashVal("SELL_TEXT") = ""
                p_hashVal("SELL_CODE") = ""
                p_hashVal("SELL_COUNTRY_CODE") = ""
                p_hashVal("SELL_AMOUNT") = ""
                p_hashVal("STOCKING_PLACE") = ""
                p_hashVal("SELL_PLACE") = ""
                p_hashVal("EXPIRATION_DATE") = ""
                p_hashVal("ACTION_TYPE") = ""
                p_hashVal("ACTION_CODE") = ""
                p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                p_hashVal("CAPITAL_DEST_COUNTRY") = ""

            Else

                'Declaration directe sert à templeir le champs DIRECT_DECLARANT quand option presente.
                If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Videcdirect", "NO"), "YES") = 0 Then

                    'Controle Declaration directe des devises
                    '----------------------------------------
                    l_strTmp = p_hashVal("DIRECT_DECLARANT").ToString
                    ' In CRG mode, DIRECT_DECLARANT must be "0" or "1" when Videcdirect is YES,
                    ' with an empty value becoming "0"; otherwise it is "0". A direct declarant
                    ' ("1") skips all per-country checks, and every declaration field is blanked
                    ' further down.
                    If Not String.IsNullOrEmpty(l_strTmp) Then
                        Select Case l_strTmp
                            Case "0", "1" 'non ou oui
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VALEUR_DECLARANT_DIRECT_INCORRECTE", "", p_hwdRjFile, "vint")
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("DIRECT_DECLARANT") = "0"
                    End If
                Else
                    p_hashVal("DIRECT_DECLARANT") = "0"
                End If

                ' Non-direct declarants are checked according to the debit account country
                ' captured from the agency lookup.
                If String.Compare(p_hashVal("DIRECT_DECLARANT").ToString, "0") = 0 Then 'non
                    ' FR: when the residency flags differ, MOTIF_ECO1 is checked with IsEcomotifAE
                    ' if m_IsAeEcoMotif accepts the beneficiary's bank country and BIC, and with
                    ' IsEcomotif otherwise. COUNTRY is then validated as in the non-CRG path.
                    If String.Compare(l_strCODEPAYS, "FR") = 0 Then
                        'Cree un ecart pour verifier si le motif est a saisir
                        '----------------------------------------------------
                        Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")
                            Case "YES"
                                If CType(l_strNONRESIDENT_DONNEUR_ORDRE, Integer) <> CType(l_strNONRESIDENT_BENEF, Integer) Then
                                    l_strTmp = p_hashVal("MOTIF_ECO1").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If m_IsAeEcoMotif(l_strCODEPAYS_PAYE, l_strBankIdentifierPayer) Then
                                            If IsEcomotifAE(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        Else
                                            If IsEcomotif(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        End If
                                    Else
                                        p_hashVal("MOTIF_ECO1") = ""
                                    End If
                                End If
                            Case Else
                                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                Else
                                    p_hashVal("MOTIF_ECO1") = ""
                                End If
                        End Select

                        Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vicountry", "NO")
                            Case "YES"
                                l_strTmp = p_hashVal("COUNTRY").ToString
                                If Not String.IsNullOrEmpty(l_strTmp) Then
                                    If CType(l_strNONRESIDENT_DONNEUR_ORDRE, Integer) <> CType(l_strNONRESIDENT_BENEF, Integer) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    Else
                                        p_hashVal("COUNTRY") = ""
                                    End If
                                End If
                            Case Else
                                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vint")
                                    Exit Sub
                                End If

                        End Select

                        ' For FR, series 2 to 12, the detail fields and TEXTELIBRE are blanked,
                        ' while COUNTRY and the first series (reason, amount and date) are kept.
                        For i = 2 To 12
                            p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                            p_hashVal("AMOUNT" & i.ToString() & "") = ""
                            p_hashVal("DATE" & i.ToString() & "") = ""
                        Next
                        p_hashVal("ID_LZB") = ""
                        p_hashVal("BRANCH_ID_LZB") = ""
                        p_hashVal("PAYOR_ID_LZB") = ""
                        p_hashVal("BUY_TEXT") = ""
                        p_hashVal("BUY_CODE") = ""
                        p_hashVal("BUY_COUNTRY_CODE") = ""
                        p_hashVal("BUY_AMOUNT") = ""
                        p_hashVal("SELL_TEXT") = ""
                        p_hashVal("SELL_CODE") = ""
                        p_hashVal("SELL_COUNTRY_CODE") = ""
                        p_hashVal("SELL_AMOUNT") = ""
                        p_hashVal("STOCKING_PLACE") = ""
                        p_hashVal("SELL_PLACE") = ""
                        p_hashVal("EXPIRATION_DATE") = ""
                        p_hashVal("ACTION_TYPE") = ""
                        p_hashVal("ACTION_CODE") = ""
                        p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                        p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                        p_hashVal("TEXTELIBRE") = ""
                    Else


                        ' ES: when the residency flags differ, MOTIF_ECO1 is checked with
                        ' IsEcomotifES. Unlike FR, COUNTRY is then blanked along with series 2 to
                        ' 12, the detail fields and TEXTELIBRE.
                        If String.Compare(l_strCODEPAYS, "ES") = 0 Then
                            'Cree un ecart pour verifier si le motif est a saisir
                            '----------------------------------------------------
                            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")
                                Case "YES"
                                    If CType(l_strNONRESIDENT_DONNEUR_ORDRE, Integer) <> CType(l_strNONRESIDENT_BENEF, Integer) Then
                                        l_strTmp = p_hashVal("MOTIF_ECO1").ToString
                                        If Not String.IsNullOrEmpty(l_strTmp) Then
                                            If IsEcomotifES(l_strTmp, GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viopenecoreason", "NO")) = False Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        Else
                                            p_hashVal("MOTIF_ECO1") = ""
                                        End If
                                    End If
                                Case Else
                                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    Else
                                        p_hashVal("MOTIF_ECO1") = ""
                                    End If
                            End Select

                            For i = 2 To 12
                                p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                                p_hashVal("AMOUNT" & i.ToString() & "") = ""
                                p_hashVal("DATE" & i.ToString() & "") = ""
                            Next
                            p_hashVal("COUNTRY") = ""
                            p_hashVal("ID_LZB") = ""
                            p_hashVal("BRANCH_ID_LZB") = ""
                            p_hashVal("PAYOR_ID_LZB") = ""
                            p_hashVal("BUY_TEXT") = ""
                            p_hashVal("BUY_CODE") = ""
                            p_hashVal("BUY_COUNTRY_CODE") = ""
                            p_hashVal("BUY_AMOUNT") = ""
                            p_hashVal("SELL_TEXT") = ""
                            p_hashVal("SELL_CODE") = ""
                            p_hashVal("SELL_COUNTRY_CODE") = ""
                            p_hashVal("SELL_AMOUNT") = ""
                            p_hashVal("STOCKING_PLACE") = ""
                            p_hashVal("SELL_PLACE") = ""
                            p_hashVal("EXPIRATION_DATE") = ""
                            p_hashVal("ACTION_TYPE") = ""
                            p_hashVal("ACTION_CODE") = ""
                            p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                            p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                            p_hashVal("TEXTELIBRE") = ""

                        ElseIf String.Compare(l_strCODEPAYS, "BE") = 0 Then

                            ' BE: the first pass marks each series i, from 1 to ViBEseries, that
                            ' has MOTIF_ECOi, AMOUNTi or DATEi filled. Example: with ViBEseries =
                            ' 2 and only AMOUNT1 given, series 1 is marked and series 2 is not.
                            ' Every key up to ViBEseries must be present in p_hashVal, since each
                            ' value is read with ToString.
                            For i = 1 To GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEseries", 0)

                                If String.IsNullOrEmpty(p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()) And String.IsNullOrEmpty(p_hashVal("AMOUNT" & i.ToString() & "").ToString()) And String.IsNullOrEmpty(p_hashVal("DATE" & i.ToString() & "").ToString()) Then
                                    l_blnGenError(i) = False
                                Else
                                    l_blnGenError(i) = True
                                End If
                            Next

                            'Cree un ecart pour verifier si le motif est a saisir

                            For i = 1 To GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEseries", 0)

                                ' Each marked series is checked on its own. A filled reason must
                                ' pass IsEcomotifBLIC when the residency flags differ as strings;
                                ' no open-reason option is used. With ViBEamount YES the amount is
                                ' required and must pass IsValidAmount. With ViBEdate YES the date
                                ' is required and must pass IsValidDate; otherwise it is blanked.
                                ' A marked series with an empty reason passes the reason check.
                                If l_blnGenError(i) = True Then
                                    Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")

                                        Case "YES"
                                            If String.Compare(l_strNONRESIDENT_DONNEUR_ORDRE, l_strNONRESIDENT_BENEF) <> 0 Then
                                                l_strTmp = p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()
                                                If Not String.IsNullOrEmpty(l_strTmp) Then
                                                    If IsEcomotifBLIC(l_strTmp) = False Then
                                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        Case Else
                                            If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                    End Select

                                    If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEamount", "NO"), "YES") = 0 Then

                                        l_strTmp = p_hashVal("AMOUNT" & i.ToString() & "").ToString()
                                        If String.IsNullOrEmpty(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        Else
                                            If Not IsValidAmount(l_strTmp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        End If

                                    End If

                                    If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEdate", "NO"), "YES") = 0 Then

                                        'Controle Date Execution
                                        '------------------------
                                        l_strTmp = p_hashVal("DATE" & i.ToString() & "").ToString()
                                        If String.IsNullOrEmpty(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        Else
                                            If Not IsValidDate(l_strTmp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        End If
                                    Else
                                        p_hashVal("DATE" & i.ToString() & "") = ""

                                    End If

                                End If

                            Next

                            ' Series after ViBEseries are blanked: the loop runs i from ViBEseries
                            ' to 11 and clears index i + 1. Example: ViBEseries = 3 clears series
                            ' 4 to 12, and ViBEseries = 0 clears all twelve. ViBEseries = 12 makes
                            ' the test 11 < 11 false, so nothing is cleared.
                            If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEseries", 0) - 1 < 11 Then
                                For i = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "ViBEseries", 0) To 11
                                    p_hashVal("MOTIF_ECO" & (i + 1).ToString() & "") = ""
                                    p_hashVal("AMOUNT" & (i + 1).ToString() & "") = ""
                                    p_hashVal("DATE" & (i + 1).ToString() & "") = ""
                                Next
                            End If

                            ' BE keeps only the series; COUNTRY, every detail field and TEXTELIBRE
                            ' are blanked.
                            p_hashVal("COUNTRY") = ""
                            p_hashVal("ID_LZB") = ""
                            p_hashVal("BRANCH_ID_LZB") = ""
                            p_hashVal("PAYOR_ID_LZB") = ""
                            p_hashVal("BUY_TEXT") = ""
                            p_hashVal("BUY_CODE") = ""
                            p_hashVal("BUY_COUNTRY_CODE") = ""
                            p_hashVal("BUY_AMOUNT") = ""
                            p_hashVal("SELL_TEXT") = ""
                            p_hashVal("SELL_CODE") = ""
                            p_hashVal("SELL_COUNTRY_CODE") = ""
                            p_hashVal("SELL_AMOUNT") = ""
                            p_hashVal("STOCKING_PLACE") = ""
                            p_hashVal("SELL_PLACE") = ""
                            p_hashVal("EXPIRATION_DATE") = ""
                            p_hashVal("ACTION_TYPE") = ""
                            p_hashVal("ACTION_CODE") = ""
                            p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                            p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                            p_hashVal("TEXTELIBRE") = ""

                        ElseIf String.Compare(l_strCODEPAYS, "DE") = 0 Then

                            ' DE: only series 1 is used, so series 2 to 12 are blanked first. A
                            ' filled MOTIF_ECO1 must pass IsEcomotifDE when the residency flags
                            ' differ as strings.
                            For i = 2 To 12
                                p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                                p_hashVal("AMOUNT" & i.ToString() & "") = ""
                                p_hashVal("DATE" & i.ToString() & "") = ""
                            Next

                            'Cree un ecart pour verifier si le motif est a saisir
                            '----------------------------------------------------
                            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")
                                Case "YES"
                                    If String.Compare(l_strNONRESIDENT_DONNEUR_ORDRE, l_strNONRESIDENT_BENEF) <> 0 Then
                                        l_strTmp = p_hashVal("MOTIF_ECO1").ToString
                                        If Not String.IsNullOrEmpty(l_strTmp) AndAlso IsEcomotifDE(l_strTmp) = False Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If
                                Case Else
                                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                            End Select

                            'CSFR00023539 – RUBRIQUE COMMERCE EXTERIEUR - Décl_douanière  
                            'La déclaration douanière de commerce concerne tous les motifs renseignés

                            If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "") <> 0 Then
                                'Cree un ecart pour verifier si le pays est a saisir
                                '---------------------------------------------------
                                Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vicountry", "NO")
                                    ' With a reason present, the checks cover the declared
                                    ' country, then the ID_LZB, BRANCH_ID_LZB and PAYOR_ID_LZB
                                    ' codes (at most 2, 3 and 5 characters when given), then the
                                    ' fields that belong to reason U, V or W.
                                    Case "YES"
                                        l_strTmp = p_hashVal("COUNTRY").ToString
                                        If (Not String.IsNullOrEmpty(l_strTmp)) AndAlso (String.Compare(l_strNONRESIDENT_DONNEUR_ORDRE, l_strNONRESIDENT_BENEF) <> 0) Then

                                            If Not IsCountryCode(l_strTmp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        End If
                                    Case Else
                                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                End Select

                                'controle que code du bureau est de 2 digits
                                '--------------------------------------------
                                l_strTmp = p_hashVal("ID_LZB").ToString

                                ' Only the length is tested, not whether the value is made of
                                ' digits. Example: "123" is rejected with LZB_number, while "12"
                                ' passes.
                                If Not String.IsNullOrEmpty(l_strTmp) Then
                                    If l_strTmp.Length > 2 Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "LZB_number", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                                End If

                                'controle que code de branche du bureau est de 3 digit
                                '------------------------------------------------------

                                l_strTmp = p_hashVal("BRANCH_ID_LZB").ToString

                                If Not String.IsNullOrEmpty(l_strTmp) Then
                                    If l_strTmp.Length > 3 Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "Branchcode_LZB", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                                End If

                                'controle payor id n° LZB
                                '------------------------

                                l_strTmp = p_hashVal("PAYOR_ID_LZB").ToString

                                If Not String.IsNullOrEmpty(l_strTmp) Then
                                    If l_strTmp.Length > 5 Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "Payor_LZBnumber", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                                End If

                                ' Reason U: only the purchase country and purchase amount are
                                ' checked and kept, and every other purchase, sale, action and
                                ' capital field is blanked, TEXTELIBRE included. A reason other
                                ' than U, V or W leaves all these fields as imported.
                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "U") = 0 Then
                                    'controle code pays à l'achat
                                    '-----------------------------
                                    l_strTmp = p_hashVal("BUY_COUNTRY_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Montant à l'achat
                                    '-----------------
                                    l_strTmp = p_hashVal("BUY_AMOUNT").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsValidAmount(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    p_hashVal("BUY_TEXT") = ""
                                    p_hashVal("BUY_CODE") = ""
                                    p_hashVal("SELL_TEXT") = ""
                                    p_hashVal("SELL_CODE") = ""
                                    p_hashVal("SELL_COUNTRY_CODE") = ""
                                    p_hashVal("SELL_AMOUNT") = ""
                                    p_hashVal("STOCKING_PLACE") = ""
                                    p_hashVal("SELL_PLACE") = ""
                                    p_hashVal("EXPIRATION_DATE") = ""
                                    p_hashVal("ACTION_TYPE") = ""
                                    p_hashVal("ACTION_CODE") = ""
                                    p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                                    p_hashVal("CAPITAL_DEST_COUNTRY") = ""

                                    'CSFR00023606 – RUBRIQUE COMMERCE EXTERIEUR - texte_libre_mention_spéciale
                                    p_hashVal("TEXTELIBRE") = ""

                                ElseIf String.Compare(p_hashVal("MOTIF_ECO1").ToString, "V") = 0 Then

                                    'Texte lié à l'achat
                                    '-------------------
                                    l_strTmp = p_hashVal("BUY_TEXT").ToString

                                    ' Reason V covers both sides. The purchase text may have at
                                    ' most 27 characters and the purchase code at most 9; the
                                    ' purchase country goes through IsCountryCode and the purchase
                                    ' amount through IsValidAmount. The sale side follows the same
                                    ' rules, and then come the stocking and sale modes, the expiry
                                    ' date and a blanked TEXTELIBRE.
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 27 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Buyingside_text", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code lié à l'achat
                                    '-------------------
                                    l_strTmp = p_hashVal("BUY_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 9 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Buyingside_code", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code pays lié à l'achat
                                    '------------------------
                                    l_strTmp = p_hashVal("BUY_COUNTRY_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Montant lié à l'achat
                                    '---------------------
                                    l_strTmp = p_hashVal("BUY_AMOUNT").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsValidAmount(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Texte lié à la vente
                                    '--------------------
                                    l_strTmp = p_hashVal("SELL_TEXT").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 27 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_text", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code lié à la vente
                                    '-------------------
                                    l_strTmp = p_hashVal("SELL_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 9 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_code", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code pays lié à la vente
                                    '-------------------------
                                    l_strTmp = p_hashVal("SELL_COUNTRY_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Montant lié à la vente
                                    '----------------------
                                    l_strTmp = p_hashVal("SELL_AMOUNT").ToString

                                    ' SELL_AMOUNT is limited to 14 characters. Unlike the other
                                    ' optional fields here, it goes to IsValidAmount without an
                                    ' emptiness test, so an empty value passes only if
                                    ' IsValidAmount accepts empty text.
                                    If l_strTmp.Length > 14 Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_amount", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    If Not IsValidAmount(l_strTmp) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    'Contrôle de Mode de stockage
                                    '----------------------------
                                    l_strTmp = p_hashVal("STOCKING_PLACE").ToString

                                    ' Stocking and sale modes accept only an empty value, "0" or
                                    ' "1".
                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso (l_strTmp <> "0" AndAlso l_strTmp <> "1") Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_STOCKAGE_INCORRECT", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    'Contrôle Mode de vente
                                    '-------------------------
                                    l_strTmp = p_hashVal("SELL_PLACE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso (l_strTmp <> "0" AndAlso l_strTmp <> "1") Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_VENTE_INCORRECT", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    'Date d'expiration
                                    '-------------------------
                                    l_strTmp = p_hashVal("EXPIRATION_DATE").ToString

                                    ' An expiry date is optional but must pass IsValidDate when
                                    ' given.
                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso (Not IsValidDate(l_strTmp)) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    'CSFR00023606 – RUBRIQUE COMMERCE EXTERIEUR - texte_libre_mention_spéciale
                                    p_hashVal("TEXTELIBRE") = ""

                                ElseIf String.Compare(p_hashVal("MOTIF_ECO1").ToString, "W") = 0 Then
                                    'CSFR00023847	Contrôles sur la nomenclature des actions
                                    '-----------------------------------------------------
                                    'Type Action Obligatoire et contrôle Action 0/1
                                    l_strTmp = p_hashVal("ACTION_TYPE").ToString

                                    ' Reason W has these rules: ACTION_TYPE must be empty, "0" or
                                    ' "1"; ACTION_CODE has at most 3 characters; both capital
                                    ' countries must pass IsCountryCode; BUY_AMOUNT must pass
                                    ' IsValidAmount; TEXTELIBRE is capped at a fixed 140
                                    ' characters regardless of Vifreetext. The purchase and sale
                                    ' fields other than BUY_AMOUNT are then blanked.
                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso (l_strTmp <> "0" AndAlso l_strTmp <> "1") Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_ACTION_INCORRECT", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    'Code Action
                                    '-----------------------------
                                    l_strTmp = p_hashVal("ACTION_CODE").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 3 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Action_code", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code Pays d'origine du capital
                                    '-----------------------------
                                    l_strTmp = p_hashVal("CAPITAL_ORIG_COUNTRY").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Code Pays de destination du capital
                                    '-----------------------------
                                    l_strTmp = p_hashVal("CAPITAL_DEST_COUNTRY").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsCountryCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Montant lié à l'opération
                                    '---------------------
                                    l_strTmp = p_hashVal("BUY_AMOUNT").ToString

                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsValidAmount(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Controle Texte libre à 140 caractères avec motif W
                                    '----------------------------------------------
                                    l_strTmp = p_hashVal("TEXTELIBRE").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso p_hashVal("TEXTELIBRE").ToString.Length > 140 Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", CStr(140), p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                                    p_hashVal("BUY_TEXT") = ""
                                    p_hashVal("BUY_CODE") = ""
                                    p_hashVal("BUY_COUNTRY_CODE") = ""
                                    p_hashVal("SELL_TEXT") = ""
                                    p_hashVal("SELL_CODE") = ""
                                    p_hashVal("SELL_COUNTRY_CODE") = ""
                                    p_hashVal("SELL_AMOUNT") = ""
                                    p_hashVal("STOCKING_PLACE") = ""
                                    p_hashVal("SELL_PLACE") = ""
                                    p_hashVal("EXPIRATION_DATE") = ""

                                End If


                            Else

                                ' DE without a reason: every series and every declaration field,
                                ' COUNTRY and TEXTELIBRE included, is blanked.
                                For i = 1 To 12
                                    p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                                    p_hashVal("AMOUNT" & i.ToString() & "") = ""
                                    p_hashVal("DATE" & i.ToString() & "") = ""
                                Next

                                p_hashVal("COUNTRY") = ""
                                p_hashVal("ID_LZB") = ""
                                p_hashVal("BRANCH_ID_LZB") = ""
                                p_hashVal("PAYOR_ID_LZB") = ""
                                p_hashVal("BUY_TEXT") = ""
                                p_hashVal("BUY_CODE") = ""
                                p_hashVal("BUY_COUNTRY_CODE") = ""
                                p_hashVal("BUY_AMOUNT") = ""
                                p_hashVal("SELL_TEXT") = ""
                                p_hashVal("SELL_CODE") = ""
                                p_hashVal("SELL_COUNTRY_CODE") = ""
                                p_hashVal("SELL_AMOUNT") = ""
                                p_hashVal("STOCKING_PLACE") = ""
                                p_hashVal("SELL_PLACE") = ""
                                p_hashVal("EXPIRATION_DATE") = ""
                                p_hashVal("ACTION_TYPE") = ""
                                p_hashVal("ACTION_CODE") = ""
                                p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                                p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                                p_hashVal("TEXTELIBRE") = ""

                            End If

                        ElseIf String.Compare(l_strCODEPAYS, "NL") = 0 Then

                            'Messages d'erreur MOA + CIK
                            'Motif d'état économique
                            'Code produit - spécifie l'instrument financier impliqué
                            'BEZ-Code registre des transactions
                            '-----------------------------------
                            Select Case GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Viecoreason", "NO")
                                ' NL: a filled MOTIF_ECO1 must pass IsEcomotifNL when the
                                ' residency flags differ as strings.
                                Case "YES"
                                    If String.Compare(l_strNONRESIDENT_DONNEUR_ORDRE, l_strNONRESIDENT_BENEF) <> 0 Then
                                        l_strTmp = p_hashVal("MOTIF_ECO1").ToString
                                        If Not String.IsNullOrEmpty(l_strTmp) AndAlso IsEcomotifNL(l_strTmp) = False Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If
                                Case Else
                                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If

                            End Select

                            If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "") <> 0 Then

                                ' PRODUCT_CODE depends on the reason: GO requires a code accepted
                                ' by IsProductCode, DK blanks the code, and any other reason
                                ' validates it only when given.
                                l_strTmp = p_hashVal("PRODUCT_CODE").ToString
                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "GO") = 0 Then
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If Not IsProductCode(l_strTmp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    Else
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                                Else
                                    If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "DK") = 0 Then
                                        p_hashVal("PRODUCT_CODE") = ""
                                    Else
                                        If Not String.IsNullOrEmpty(l_strTmp) Then
                                            If Not IsProductCode(l_strTmp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vint")
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                End If

                                ' For reasons other than GO, three codes are checked. The trading
                                ' transit code has at most 4 characters and is required for TR.
                                ' The record number has at most 8 and is required for OV or ER.
                                ' The goods transit code has at most 2 and is required for TR. GO
                                ' blanks all three. Example: reason TR with an empty trading
                                ' transit code is rejected with DNB_trading_transit_code2.
                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "GO") <> 0 Then
                                    'Controle code de la transite commerciale
                                    '-----------------------------------------
                                    l_strTmp = p_hashVal("DNB_TRADING_TRANSIT_CODE").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 4 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_trading_transit_code1", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    Else
                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "TR") = 0 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_trading_transit_code2", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Controle Nombre d'enregistrement de de la déclaration antérieure
                                    '----------------------------------------------------------------
                                    l_strTmp = p_hashVal("DNB_RECORD_NUMBER_CODE").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 8 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_record_number_code1", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    Else
                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "OV") = 0 Or String.Compare(p_hashVal("MOTIF_ECO1").ToString, "ER") = 0 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_record_number_code2", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If

                                    'Controle Code des produits utilisés pour le transit de remise de la banque concernée
                                    '-------------------------------------------------------------------------------------
                                    l_strTmp = p_hashVal("DNB_GOODS_TRANSIT_CODE").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) Then
                                        If l_strTmp.Length > 2 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_goods_transit_code1", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    Else
                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "TR") = 0 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "DNB_goods_transit_code2", "", p_hwdRjFile, "vint")
                                            Exit Sub
                                        End If
                                    End If
                                Else
                                    p_hashVal("DNB_TRADING_TRANSIT_CODE") = ""
                                    p_hashVal("DNB_RECORD_NUMBER_CODE") = ""
                                    p_hashVal("DNB_GOODS_TRANSIT_CODE") = ""
                                End If

                                ' Reason DK gets an 80-character free-text limit.
                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "DK") = 0 Then
                                    l_iLength = 80
                                Else
                                    If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "TR") <> 0 Or String.Compare(p_hashVal("MOTIF_ECO1").ToString, "SE") <> 0 Then
                                        l_iLength = 40
                                    Else
                                        l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifreetext", 0)
                                    End If
                                End If

                                ' For reasons other than TR and SE, the free text is checked
                                ' against the limit chosen above; for TR and SE it is blanked.
                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString, "TR") <> 0 And String.Compare(p_hashVal("MOTIF_ECO1").ToString, "SE") <> 0 Then
                                    l_strTmp = p_hashVal("TEXTELIBRE").ToString
                                    If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_iLength.ToString, p_hwdRjFile, "vint")
                                        Exit Sub
                                    End If
                                Else
                                    p_hashVal("TEXTELIBRE") = ""
                                End If

                            Else
                                ' NL without a reason: every series, COUNTRY, the detail fields
                                ' and TEXTELIBRE are blanked.
                                For i = 1 To 12
                                    p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                                    p_hashVal("AMOUNT" & i.ToString() & "") = ""
                                    p_hashVal("DATE" & i.ToString() & "") = ""
                                Next

                                p_hashVal("COUNTRY") = ""
                                p_hashVal("ID_LZB") = ""
                                p_hashVal("BRANCH_ID_LZB") = ""
                                p_hashVal("PAYOR_ID_LZB") = ""
                                p_hashVal("BUY_TEXT") = ""
                                p_hashVal("BUY_CODE") = ""
                                p_hashVal("BUY_COUNTRY_CODE") = ""
                                p_hashVal("BUY_AMOUNT") = ""
                                p_hashVal("SELL_TEXT") = ""
                                p_hashVal("SELL_CODE") = ""
                                p_hashVal("SELL_COUNTRY_CODE") = ""
                                p_hashVal("SELL_AMOUNT") = ""
                                p_hashVal("STOCKING_PLACE") = ""
                                p_hashVal("SELL_PLACE") = ""
                                p_hashVal("EXPIRATION_DATE") = ""
                                p_hashVal("ACTION_TYPE") = ""
                                p_hashVal("ACTION_CODE") = ""
                                p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                                p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                                p_hashVal("TEXTELIBRE") = ""
                            End If

                        Else
                            ' Any other debit account country only bounds TEXTELIBRE by Vifreetext
                            ' and keeps the declaration fields as imported.
                            l_iLength = GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "Vifreetext", 0)
                            l_strTmp = p_hashVal("TEXTELIBRE").ToString
                            If Not String.IsNullOrEmpty(l_strTmp) AndAlso l_strTmp.Length > l_iLength Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_iLength.ToString, p_hwdRjFile, "vint")
                                Exit Sub
                            End If
                        End If
                    End If
                Else

                    ' Direct declarant: all twelve series, COUNTRY, every detail field, the NL
                    ' product and transit codes and TEXTELIBRE are blanked.
                    For i = 1 To 12
                        p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                        p_hashVal("AMOUNT" & i.ToString() & "") = ""
                        p_hashVal("DATE" & i.ToString() & "") = ""
                    Next

                    p_hashVal("COUNTRY") = ""
                    p_hashVal("ID_LZB") = ""
                    p_hashVal("BRANCH_ID_LZB") = ""
                    p_hashVal("PAYOR_ID_LZB") = ""
                    p_hashVal("BUY_TEXT") = ""
                    p_hashVal("BUY_CODE") = ""
                    p_hashVal("BUY_COUNTRY_CODE") = ""
                    p_hashVal("BUY_AMOUNT") = ""
                    p_hashVal("SELL_TEXT") = ""
                    p_hashVal("SELL_CODE") = ""
                    p_hashVal("SELL_COUNTRY_CODE") = ""
                    p_hashVal("SELL_AMOUNT") = ""
                    p_hashVal("STOCKING_PLACE") = ""
                    p_hashVal("SELL_PLACE") = ""
                    p_hashVal("EXPIRATION_DATE") = ""
                    p_hashVal("ACTION_TYPE") = ""
                    p_hashVal("ACTION_CODE") = ""
                    p_hashVal("CAPITAL_ORIG_COUNTRY") = ""
                    p_hashVal("CAPITAL_DEST_COUNTRY") = ""
                    p_hashVal("PRODUCT_CODE") = ""
                    p_hashVal("DNB_TRADING_TRANSIT_CODE") = ""
                    p_hashVal("DNB_RECORD_NUMBER_CODE") = ""
                    p_hashVal("DNB_GOODS_TRANSIT_CODE") = ""
                    p_hashVal("TEXTELIBRE") = ""

                End If
            End If

            ' Each call advances the shared m_objDateTime by one second before formatting it. Two
            ' orders processed one after another by this method therefore get different
            ' DATE_TIME_CREAT values, which the id lookup after the insert depends on.
            m_objDateTime = m_objDateTime.AddSeconds(1)
            ' The format string, applied with the invariant culture, yields the ODBC timestamp
            ' escape {ts 'yyyy-MM-dd HH:mm:ss'}. The value can go into SQL as it is, and both the
            ' INSERT and the id lookup use it unformatted.
            p_hashVal("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)


            ' Every p_hashVal entry becomes one INSERT column, except IDTRSVIR, PAYEE_GROUP,
            ' NUMTRN, LIB_REMISE and BENEF_LABEL. Hashtable order is unspecified, but names and
            ' values are appended in the same pass, so they stay aligned.
            l_rcdResult = p_hashVal.GetEnumerator
            While l_rcdResult.MoveNext
                If String.Compare(l_rcdResult.Key.ToString, "IDTRSVIR") <> 0 Then
                    If String.Compare(l_rcdResult.Key.ToString, "PAYEE_GROUP") <> 0 Then
                        If String.Compare(l_rcdResult.Key.ToString, "NUMTRN") <> 0 Then
                            If String.Compare(l_rcdResult.Key.ToString, "LIB_REMISE") <> 0 Then
                                If String.Compare(l_rcdResult.Key.ToString, "BENEF_LABEL") <> 0 Then

                                    l_strTmp = ""

                                    ' A separating comma is added only from the second column on,
                                    ' and the values list follows the same rule.
                                    If l_strSqlFieldsList.Length = 0 Then
                                        l_strSqlFieldsList.Append(l_rcdResult.Key.ToString)
                                    Else
                                        l_strSqlFieldsList.Append(",")
                                        l_strSqlFieldsList.Append(l_rcdResult.Key.ToString)
                                    End If

                                    ' REC_DATE is not taken from the order: the ODBC scalar
                                    ' function {fn now()} lets the database supply the current
                                    ' time.
                                    If String.Compare(l_rcdResult.Key.ToString, "REC_DATE") = 0 Then
                                        l_strTmp = "{fn now()}"
                                    Else

                                        ' DATE_TIME_CREAT is already an SQL literal and has to
                                        ' bypass FormatValue.
                                        If String.Compare(l_rcdResult.Key.ToString, "DATE_TIME_CREAT") = 0 Then
                                            l_strTmp = l_rcdResult.Value.ToString
                                        Else
                                            ' Every other value is passed to FormatValue together
                                            ' with its type from p_hashType, and the text appended
                                            ' is l_strTmp as it stands after that call. p_hashType
                                            ' needs an entry for every inserted key: for a missing
                                            ' one, Item returns Nothing and its ToString raises an
                                            ' exception caught by the outer handler.
                                            l_strTmp = l_rcdResult.Value.ToString
                                            FormatValue(l_strTmp, p_hashType.Item(l_rcdResult.Key.ToString).ToString)
                                        End If

                                    End If

                                    If l_strSqlValuesList.Length = 0 Then
                                        l_strSqlValuesList.Append(l_strTmp.ToString)
                                    Else
                                        l_strSqlValuesList.Append(",")
                                        l_strSqlValuesList.Append(l_strTmp.ToString)
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            End While

            ' The INSERT has no local Try, so a database error here goes to the outer Catch and is
            ' raised as a COM error rather than written as a rejection.
            l_strSql.Append(" INSERT INTO DTSPAYVIR (")
            l_strSql.Append(l_strSqlFieldsList.ToString)
            l_strSql.Append(") VALUES (")
            l_strSql.Append(l_strSqlValuesList)
            l_strSql.Append(")")

            p_oCmd.CommandText = l_strSql.ToString
            ' adExecuteNoRecords tells ADO not to build a recordset for a statement that returns
            ' no rows.
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_strSql.Remove(0, l_strSql.Length)

            ' The new IDTRSVIR is found again by RANDOM, the batch id and DATE_TIME_CREAT. The
            ' lookup relies on RANDOM as stored in p_hashVal and on DATE_TIME_CREAT differing
            ' between consecutive orders.
            l_strSql.Append("select IDTRSVIR from DTSPAYVIR where RANDOM = ")
            l_strSql.Append(m_SqlNumericLiteral(p_hashVal("RANDOM")))
            l_strSql.Append(" AND IDBATCH = ")
            l_strSql.Append(p_lngIdBatch.ToString)
            l_strSql.Append(" AND DATE_TIME_CREAT = ")
            l_strSql.Append(p_hashVal("DATE_TIME_CREAT").ToString)

            p_oCmd.CommandText = l_strSql.ToString

            l_rdsCOM = p_oCmd.Execute

            l_strSql.Remove(0, l_strSql.Length)

            ' Reading the first row assumes the lookup found one; on an empty result the field
            ' access raises an error, handled by the outer Catch.
            lngIdTrans = CType(l_rdsCOM.Fields("IDTRSVIR").Value, Long)


            Call l_rdsCOM.Close()
            l_rdsCOM = Nothing

            ' m_UpdateStatus gets the new transaction id along with the normalised status, debit
            ' account, amount, currency, dates and names. It must therefore run after the insert
            ' and after ACCT_FROM and BENEF_NAME have been rewritten.
            m_UpdateStatus(p_oCmd, lngIdTrans.ToString, p_hashVal("STATUS").ToString, p_hashVal("ACCT_FROM").ToString, p_hashVal("AMOUNT").ToString, p_hashVal("CURRENCY_AMOUNT").ToString, p_hashVal("OP_DATE").ToString, p_hashVal("BENEF_NAME").ToString, p_hashVal("PAYE").ToString, p_hashVal("OP_DATE_INIT").ToString, "")

            'Controle URL complementaire de document
            '------------------------------------------
            If GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viurldoc", 0) = 1 Then
                ' When viurldoc is 1, p_blnSuccess is set True and handed to m_CtrlII_urlvir along
                ' with the new id. A False result makes the method return before the staging rows
                ' are deleted.
                p_blnSuccess = True
                m_CtrlII_urlvir(p_oCmd, p_hashVal, "vint", lngIdTrans, p_hwdRjFile, p_blnSuccess, p_i)
                If p_blnSuccess = False Then
                    Exit Sub
                End If
            End If

            'insertion des donnees invoices dans la table DTSPAYINVOICE
            '------------------------------------------------------------
            If String.Compare(GetValueProfilEx(Me.Service_Name, Me.Dsn_App, l_strPROF, "viinvoicestructuredmode", "NO"), "YES") = 0 Then
                ' Pairs of names handed to m_CtrlII_invoices, each vx name paired with a vi name;
                ' the last pair maps to viurldoc, the option read just above.
                Dim l_hashInvoices As New Hashtable
                l_hashInvoices.Add("vxinvoicelibstructured", "viinvoicelibstructured")
                l_hashInvoices.Add("vxinvoicerefstructured", "viinvoicerefstructured")
                l_hashInvoices.Add("vxinvoicedatestructured", "viinvoicedatestructured")
                l_hashInvoices.Add("vxinvoiceamountstructured", "viinvoiceamountstructured")
                l_hashInvoices.Add("vxinvoicebenefrefstructured", "viinvoicebenefrefstructured")
                l_hashInvoices.Add("vxinvoicexmltype", "viinvoicexmltype")
                l_hashInvoices.Add("vxinvoicexmltypeforpayee", "viinvoicexmltypeforpayee")
                l_hashInvoices.Add("vxinvoiceaddinfo", "viinvoiceaddinfo")
                l_hashInvoices.Add("vxurldoc", "viurldoc")

                p_blnSuccess = True
                ' m_CtrlII_invoices runs only in structured invoice mode and gets the profile name
                ' and the new id. As with the URL step, a failure returns before the deletes.
                m_CtrlII_invoices(l_hashInvoices, p_hashVal, p_oCmd, p_blnSuccess, p_hwdRjFile, p_i, p_lngIdBatch, "vint", l_strPROF, lngIdTrans)
                l_hashInvoices = Nothing

                If p_blnSuccess = False Then
                    Exit Sub
                End If
            End If

            ' The temporary beneficiary row and then the temporary order row are removed only
            ' after the order, its status and any invoices have been written.
            ' The staging payee row stays as the stored order's payee row.
            m_KeepBenefTmp(p_oCmd, p_hashVal("IDTRSVIR").ToString, lngIdTrans, "IS_PAYE_TIERS_OCC")
            ' The beneficiary staging row is deleted first, then the staged order. Here
            ' CommandText is set before the builder is cleared, which is enough because the text
            ' has already been copied.
            l_strSql.Append("DELETE FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
            l_strSql.Append(m_SqlNumericLiteral(p_hashVal("IDTRSVIR")))
            p_oCmd.CommandText = l_strSql.ToString
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_strSql.Append("DELETE FROM DTSPAYVIR_TMP WHERE IDTRSVIR = ")
            l_strSql.Append(m_SqlNumericLiteral(p_hashVal("IDTRSVIR")))

            p_oCmd.CommandText = l_strSql.ToString

            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' Success is reported only once the order has been inserted and both staging deletes
            ' have run.
            p_blnSuccess = True

        Catch ex As Exception
            ' Unexpected errors free the recordset through FreeDbContext and are raised again with
            ' a fixed prefix. The shared WriteStackTrace flag lets the first raised error carry
            ' the stack trace inside an HTML-style comment; once the flag is set, later errors
            ' carry only the message.
            FreeDbContext(l_rdsCOM, Nothing, Nothing, 0)
            l_rdsCOM = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3010]" & ex.Message)
            End If

        Finally
            ' Closes any recordset still open (State 0 is ADO's closed state), which covers the
            ' rejection paths that exit right after an EOF test.
            If l_rdsCOM IsNot Nothing AndAlso l_rdsCOM.State <> 0 Then l_rdsCOM.Close()
            l_rdsCOM = Nothing
            l_rcdResult = Nothing

            l_strSqlFieldsList = Nothing
            l_strSqlValuesList = Nothing

            l_strTmp = Nothing
            l_strPROF = Nothing
            l_strNONRESIDENT_DONNEUR_ORDRE = Nothing
            l_strNONRESIDENT_BENEF = Nothing
            l_strCODEPAYS = Nothing
            l_strLIBBANK = Nothing
            l_strCODEPAYS_PAYE = Nothing
            l_strBankIdentifierPayer = Nothing
            l_strBenefLabel = Nothing
            l_strBenefAddress = Nothing
            l_strBenefTown = Nothing
        End Try

    End Sub



End Class

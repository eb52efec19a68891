' Validates one imported transfer record held in p_hashVal and, if it passes, inserts it into
' DTSPAYVIR, records its history and removes its staging rows. The first queries resolve the
' issuing bank, the category with its profile name, and the beneficiary. That profile name then
' keys every GetValueProfilEx setting, so those queries must run first. Each later step either
' rejects through m_GenXmlRptRejet, sets p_blnSuccess to False and returns, or normalises fields
' in p_hashVal that the INSERT then stores. The new IDTRSVIR is read back for the history,
' attachment and invoice steps, and m_SqlNumericLiteral renders staging ids for SQL.
Imports ADODB
Imports System.IO
Imports System.Text

Partial Public Class ImplIMP
    Inherits BASE

    ''' <summary>
    ''' Checks one record and, if every check passes, inserts it. p_hashVal is both input and
    ''' output: many steps overwrite or default its entries, and every entry except a few excluded
    ''' keys becomes a DTSPAYVIR column, so a key added to it earlier changes the INSERT. p_hashType
    ''' gives the type passed to FormatValue for each inserted key. p_oCmd is reused for every
    ''' statement. p_i and p_hwdRjFile are forwarded to the rejection reporter and the sub-checks,
    ''' p_hwdRptFile goes only to m_CtrlIIBenefFromVirImp, and p_lngIdBatch goes only to the
    ''' read-back and invoice steps. p_blnSuccess ends True only after the staging deletes.
    ''' </summary>
    Private Sub m_CtrlII_vdom(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As StreamWriter, ByRef p_hwdRptFile As StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)

        ' Holds the text of each SQL statement in turn. After every successful Execute it is
        ' emptied with Remove, so the next query starts from an empty builder. A query that throws
        ' leaves it filled, but every such path returns at once. The 4096 figure is only an
        ' initial capacity.
        Dim ostrInsert As New System.Text.StringBuilder("", 4096)
        ' ostrField and ostrValue collect the column list and the matching value list for the
        ' final INSERT. Both are filled in the same loop, so their positions stay aligned.
        Dim ostrField As New System.Text.StringBuilder("", 4096)
        Dim ostrValue As New System.Text.StringBuilder("", 4096)
        Dim strVal As String = ""
        ' Profile name read from PROFORMNAME. Every GetValueProfilEx call after the category query
        ' passes it, so no profile setting can be read before that query succeeds.
        Dim strProfil As String = Nothing
        ' Residency flags of the ordering party (from DTSPAYPARTIES.NONRESIDENT) and of the
        ' beneficiary (from DTSPAYBENEF.BENEF_NON_RESIDENT). They are compared as integers in the
        ' economic-reason and declaration-country checks.
        Dim strDebNR As String = Nothing
        Dim strBenefNR As String = Nothing
        ' Debit account country and creditor bank country. The pair feeds IsDomesticPayment, and
        ' strDebCtry also selects the per-country finality, reason-length and free-text settings.
        Dim strDebCtry As String = Nothing
        Dim strCdtCtry As String = Nothing
        ' Bank label of the debit account, compared with BANKEMET when Vdalldebitaccount is NO.
        Dim strDebBank As String = Nothing
        ' Beneficiary account taken from DTSPAYBENEF, or from DTSPAYBENEFCPTE when that table
        ' holds the account given in ACCT_TO. It is the reference that the non-automatic
        ' beneficiary path compares against.
        Dim strBenefRIB As String = Nothing
        ' Debit account currency and the currency returned for the debit account's country. Both
        ' are used only by the bonification-currency rule.
        Dim strAcctCurr As String = Nothing
        Dim strFrCurr As String = Nothing
        ' Single recordset variable reused by every query. Paths that return while it is still
        ' open rely on the Finally block to close it.
        Dim oRs As Recordset = Nothing
        Dim lngIdTrn As Long
        ' Import options read from DTSPAYOPT_IMPORT2 for the category; a NULL column, as when
        ' there is no option row, becomes 0. intMajAutBenef picks the beneficiary path and
        ' intCodeBenefOnly picks which table the non-automatic path reads. intConvRibTiers and
        ' intDeduCodeBic are passed to m_CtrlIIBenefFromVirImp, and intDeduCodeBic is later reused
        ' as a reason-length limit.
        Dim intMajAutBenef As Integer
        Dim intConvRibTiers As Integer
        Dim intDeduCodeBic As Integer
        Dim intCodeBenefOnly As Integer
        ' Set by m_CtrlIIBenefFromVirImp when the automatic beneficiary update fails.
        Dim blnErrBeneficiary As Boolean = False
        ' Holds whichever length limit or numeric profile value the current step needs. It is
        ' reloaded before each use.
        Dim nmRes As Integer
        Dim oEnum As IDictionaryEnumerator = Nothing
        ' Maximum beneficiary label length, read from Vdthpnamemaxlength with 35 as default once
        ' the profile is known.
        Dim intBeneflabelMaxLength As Integer = 0

        ' Inner Try blocks around each query turn database errors into IDS_ERREUR_DE_R rejections.
        ' Any other exception reaches the outer Catch and is raised as a COM exception. That
        ' includes the NullReferenceException from ToString on a key that p_hashVal lacks, since
        ' Hashtable.Item returns Nothing for a missing key.
        Try

            'type de virement
            strVal = p_hashVal.Item("VIR_TYPE").ToString()
            ' An empty VIR_TYPE and any value other than the exact text "2" are rejected with two
            ' different keys. The comparison is case-sensitive and the value is not trimmed, so "
            ' 2" also fails.
            If String.IsNullOrEmpty(strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                If String.Compare(strVal, "2") <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'banque emetteur
            strVal = p_hashVal.Item("BANKEMET").ToString()
            ' The issuing bank must exist in DTSPAYPARTIES with TYPE_PARTENAIRE = 1. The value is
            ' trimmed and its single quotes are doubled before it goes into the literal, so ab'c
            ' becomes ab''c in the SQL.
            If Not String.IsNullOrEmpty(strVal) Then
                ostrInsert.Append("SELECT VPNAME from DTSPAYPARTIES where VPNAME = '")
                ostrInsert.Append(strVal.Trim().Replace("'", "''"))
                ostrInsert.Append("' and TYPE_PARTENAIRE = 1")
                Try
                    p_oCmd.CommandText = ostrInsert.ToString()
                    oRs = p_oCmd.Execute()
                    ' Cleared only after Execute returns. The Catch branch returns immediately, so
                    ' a half-used builder is never reused.
                    ostrInsert.Remove(0, ostrInsert.Length)
                Catch ex As Exception
                    ' Setting oRs to Nothing lets the Finally block skip a recordset that was
                    ' never opened.
                    oRs = Nothing
                    ' The database message is passed as the rejection detail.
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' No row means the bank is unknown or is not of partner type 1.
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    oRs.Close()
                    oRs = Nothing
                End If
            Else
                ' A missing issuing bank is rejected with a key distinct from the unknown-bank
                ' case.
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            ' Normalises an empty or DBNull IDCAT before the category query. ToString on DBNull
            ' already gives "", so the stored value becomes an empty string either way.
            If String.IsNullOrEmpty(p_hashVal.Item("IDCAT").ToString()) Then
                p_hashVal.Item("IDCAT") = ""
            End If
            ' One query resolves category, profile, import options and beneficiary together. The
            ' WHERE clause requires DTSPAYPROFIL_PAY.CATEGORIE to equal DTSPAYCAT_TRANS_PAY.IDCAT,
            ' so any row where the category or profile join found nothing compares NULL and is
            ' dropped. An empty result therefore means no usable category and profile pair. The
            ' option and beneficiary joins stay optional and give NULL columns when absent.
            ostrInsert.Append("SELECT DTSPAYCAT_TRANS_PAY.IDCAT,DTSPAYPROFIL_PAY.IDPROFIL,DTSPAYPROFIL_PAY.PROFORMNAME,DTSPAYOPT_IMPORT2.MAJAUTBENEF,DTSPAYOPT_IMPORT2.CONVRIBTIERS,DTSPAYOPT_IMPORT2.DEDUCTCODEBIC,DTSPAYOPT_IMPORT2.CODEBENEFONLY,DTSPAYBENEF.BENEF_NON_RESIDENT,DTSPAYBENEF.BENEF_RIB,DTSPAYBENEF.BENEF_BANK_COUNTRY FROM DTSPAYPARTIES LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY ON (DTSPAYPARTIES.VPNAME=DTSPAYCAT_TRANS_PAY.VPNAME AND TYPETRANS=2 and IDCAT=")
            Dim lngIdCat As Long
            ' IDCAT is embedded only if it parses as a Long; otherwise the literal NULL is used.
            ' Example: "12" gives IDCAT=12, while "" or "A1" gives IDCAT=NULL. That matches no
            ' category row, so the query returns nothing and the record is rejected as
            ' IDS_CATEGORIE_DE_TRA.
            If Long.TryParse(p_hashVal.Item("IDCAT").ToString(), lngIdCat) Then
                ostrInsert.Append(lngIdCat.ToString())
            Else
                ostrInsert.Append("NULL")
            End If
            ' Profile rows are taken for the issuing bank's agency code or for the '*' code. When
            ' several rows come back, only the first returned row is read.
            ostrInsert.Append(") LEFT OUTER JOIN DTSPAYPROFIL_PAY ON (DTSPAYPROFIL_PAY.TYPETRANS=2 and DTSPAYPARTIES.VPNAME=DTSPAYPROFIL_PAY.VPNAME AND CODEAGENCE=N'")
            ostrInsert.Append(p_hashVal.Item("BANKEMET").ToString().Trim().Replace("'", "''"))
            ostrInsert.Append("' OR CODEAGENCE=N'*') LEFT OUTER JOIN DTSPAYOPT_IMPORT2 ON (DTSPAYPARTIES.VPNAME=DTSPAYOPT_IMPORT2.VPNAME AND DTSPAYOPT_IMPORT2.IDCAT=DTSPAYCAT_TRANS_PAY.IDCAT) LEFT OUTER JOIN DTSPAYBENEF ON (DTSPAYPARTIES.VPNAME=DTSPAYBENEF.VPNAME and DTSPAYBENEF.BENEF_NAME=N'")
            ' The beneficiary is matched on DTSPAYBENEF.BENEF_NAME equal to the trimmed PAYE text,
            ' which later steps also use as the beneficiary key.
            ostrInsert.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''").Trim())
            ostrInsert.Append("') WHERE DTSPAYPARTIES.VPNAME='")
            ostrInsert.Append(Entity_Name)
            ostrInsert.Append("'AND DTSPAYPROFIL_PAY.CATEGORIE=DTSPAYCAT_TRANS_PAY.IDCAT")
            Try
                p_oCmd.CommandText = ostrInsert.ToString()
                oRs = p_oCmd.Execute()
                ostrInsert.Remove(0, ostrInsert.Length)
            Catch ex As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End Try
            ' No row covers an entity missing from DTSPAYPARTIES, a missing category and a missing
            ' profile alike. All of them are reported as IDS_CATEGORIE_DE_TRA.
            If oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                ' A category row without a profile form name is rejected, since strProfil is
                ' needed by every later profile lookup.
                If String.IsNullOrEmpty(oRs.Fields("PROFORMNAME").Value.ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    strProfil = oRs.Fields("PROFORMNAME").Value.ToString()
                End If
                ' IDPROFIL is written into p_hashVal and so becomes a DTSPAYVIR column in the
                ' final INSERT.
                p_hashVal("IDPROFIL") = oRs.Fields("IDPROFIL").Value.ToString()
                ' Each option column is tested through ToString because DBNull turns into "". A
                ' missing DTSPAYOPT_IMPORT2 row therefore leaves all four options at 0, and a
                ' present value is converted with CInt.
                If String.IsNullOrEmpty(oRs.Fields("MAJAUTBENEF").Value.ToString()) Then
                    intMajAutBenef = 0
                Else
                    intMajAutBenef = CInt(oRs.Fields("MAJAUTBENEF").Value)
                End If
                If String.IsNullOrEmpty(oRs.Fields("CONVRIBTIERS").Value.ToString()) Then
                    intConvRibTiers = 0
                Else
                    intConvRibTiers = CInt(oRs.Fields("CONVRIBTIERS").Value)
                End If
                If String.IsNullOrEmpty(oRs.Fields("DEDUCTCODEBIC").Value.ToString()) Then
                    intDeduCodeBic = 0
                Else
                    intDeduCodeBic = CInt(oRs.Fields("DEDUCTCODEBIC").Value)
                End If
                If String.IsNullOrEmpty(oRs.Fields("CODEBENEFONLY").Value.ToString()) Then
                    intCodeBenefOnly = 0
                Else
                    intCodeBenefOnly = CInt(oRs.Fields("CODEBENEFONLY").Value)
                End If
                ' These three columns come from the optional DTSPAYBENEF join and are "" when no
                ' beneficiary of that name exists for the entity.
                strBenefNR = oRs.Fields("BENEF_NON_RESIDENT").Value.ToString()
                strBenefRIB = oRs.Fields("BENEF_RIB").Value.ToString()
                strCdtCtry = oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString()
            End If
            ' Closed here on the success path; the early returns above leave the recordset to the
            ' Finally block.
            oRs.Close()
            oRs = Nothing
            ' When ACCT_TO is not the beneficiary's main account, DTSPAYBENEFCPTE is searched for
            ' that name and account. Example: main account "A", ACCT_TO "B", and a DTSPAYBENEFCPTE
            ' row for B with country DE give strBenefRIB = "B" and strCdtCtry = "DE". With no such
            ' row, the main account and country are kept. The comparison is case-sensitive and
            ' ACCT_TO is not trimmed.
            If String.Compare(strBenefRIB, p_hashVal.Item("ACCT_TO").ToString()) <> 0 Then
                ostrInsert.Append(" SELECT BENEF_RIB, BENEF_BANK_COUNTRY FROM DTSPAYBENEFCPTE WHERE BENEF_NAME=N'")
                ostrInsert.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''").Trim())
                ostrInsert.Append("' AND VPNAME='")
                ostrInsert.Append(Entity_Name)
                ostrInsert.Append("' AND BENEF_RIB='")
                ostrInsert.Append(p_hashVal.Item("ACCT_TO").ToString().Replace("'", "''"))
                ostrInsert.Append("'")
                Try
                    p_oCmd.CommandText = ostrInsert.ToString()
                    oRs = p_oCmd.Execute()
                    ostrInsert.Remove(0, ostrInsert.Length)
                Catch ex As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' An empty result is not an error here; the later beneficiary checks then work
                ' with the main account instead.
                If Not oRs.EOF Then
                    strBenefRIB = oRs.Fields("BENEF_RIB").Value.ToString()
                    strCdtCtry = oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString()
                End If
                oRs.Close()
                oRs = Nothing
            End If

            'Controle duplique 
            If m_blnCtrlDublicateTrn Then
                ' Each flag is read from a Vdctrlduplicate setting and passed to
                ' m_CheckDuplicateTrn together with the transfer type "2". The ref setting
                ' defaults to False and the other five default to True.
                Dim blnClRefVir As Boolean
                Dim blnClAmountVir As Boolean
                Dim blnClCurrencyVir As Boolean
                Dim blnClResignerVir As Boolean
                Dim blnClOpDateVir As Boolean
                Dim blnClCptDeb As Boolean
                blnClRefVir = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicateref", False)
                blnClAmountVir = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicateamount", True)
                blnClCurrencyVir = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicatecur", True)
                blnClResignerVir = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicatepaye", True)
                blnClOpDateVir = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicatedateope", True)
                blnClCptDeb = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdctrlduplicatecptedeb", True)
                ' A True result rejects the record, with its REFERENCE passed as the rejection
                ' detail.
                If m_CheckDuplicateTrn(blnClRefVir, blnClAmountVir, blnClCurrencyVir, _
                                       blnClResignerVir, blnClOpDateVir, blnClCptDeb, "2", p_oCmd, p_hashVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DUPLICATE_TRN", p_hashVal.Item("REFERENCE").ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' Read once strProfil is known, and used by the label checks in both beneficiary paths
            ' and by the third-party check. Example: with no setting, a 36-character label is
            ' rejected and a 35-character one passes.
            intBeneflabelMaxLength = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdthpnamemaxlength", 35)

            ' donneur d ordres
            strVal = p_hashVal.Item("DONORDRE").ToString()
            ' The ordering party must exist in DTSPAYPARTIES, and its NONRESIDENT value becomes
            ' strDebNR. A missing DONORDRE and an unknown one are rejected with separate keys.
            If Not String.IsNullOrEmpty(strVal) Then
                ostrInsert.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                ostrInsert.Append(strVal.Trim().Replace("'", "''"))
                ostrInsert.Append("'")
                Try
                    p_oCmd.CommandText = ostrInsert.ToString()
                    oRs = p_oCmd.Execute()
                    ostrInsert.Remove(0, ostrInsert.Length)
                Catch ex As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    ' CInt fails on DBNull, and that exception reaches the outer Catch rather than
                    ' producing a rejection.
                    strDebNR = CInt(oRs.Fields("NONRESIDENT").Value).ToString()
                    If String.IsNullOrEmpty(strDebNR) Then strDebNR = "0"
                    oRs.Close()
                    oRs = Nothing
                End If
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            ' beneficiary ( payee )  contorles
            If intMajAutBenef = 0 Then  ' update automatique du beneficiaire non activee
                ' beneficiaire
                If String.IsNullOrEmpty(p_hashVal.Item("PAYE").ToString()) Then
                    ' With automatic beneficiary update off, the payee must already be fully set
                    ' up, starting with a non-empty PAYE.
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    ' Vérification de l'existence du beneficiaire
                    If String.IsNullOrEmpty(strBenefRIB) Then
                        ' An empty strBenefRIB means the category query found no DTSPAYBENEF row
                        ' for PAYE, or the row had no account, so the payee is treated as unknown.
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    ' verifie si tous  les champs du beneficiaire ( payee ) exist et a jour sinon mettre à jour
                    If intCodeBenefOnly = 0 Then
                        ' With CODEBENEFONLY at 0, the staging beneficiary row linked to this
                        ' record's IDTRSVIR is read; otherwise the stored beneficiary is read by
                        ' name. IDTRSVIR passes through m_SqlNumericLiteral, so a non-numeric
                        ' value produces IDTRSVIR = NULL. That finds no row and leads to the
                        ' IDS_IDENTIFIANT_BANC rejection below.
                        ostrInsert.Append("SELECT BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY,BENEF_LABEL FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
                        ostrInsert.Append(m_SqlNumericLiteral(p_hashVal.Item("IDTRSVIR")))
                    Else
                        ostrInsert.Append("SELECT BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY,BENEF_LABEL FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                        ostrInsert.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''"))
                        ostrInsert.Append("' AND VPNAME = '")
                        ostrInsert.Append(Entity_Name)
                        ostrInsert.Append("'")
                    End If


                    Try
                        p_oCmd.CommandText = ostrInsert.ToString()
                        oRs = p_oCmd.Execute()
                        ostrInsert.Remove(0, ostrInsert.Length)
                    Catch ex As Exception
                        oRs = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End Try
                    ' No row leaves strVal empty; the rejection for that case is issued after the
                    ' recordset is closed.
                    If oRs.EOF Then
                        strVal = ""
                    Else
                        strVal = oRs.Fields("BENEF_RIB").Value.ToString()
                        ' In SEPA mode the account read must be in a SEPA-zone country, have
                        ' BENEF_RIB_TYPE 1, and carry a BIC of 8 or 11 characters. A missing BIC
                        ' is rejected only when IsBicMandatory returns True for the Vdbiccontrol
                        ' setting with the "DEBTOR" argument. CInt on a NULL BENEF_RIB_TYPE throws
                        ' into the outer Catch.
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "SEPA") = 0 Then
                            If Not IsCountryInSEPAZone(oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString()) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            If CInt(oRs.Fields("BENEF_RIB_TYPE").Value) <> 1 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            ' DBNull is tested first, and ToString would also give "" for it, so
                            ' both forms of an absent BIC reach the IsBicMandatory test.
                            If oRs.Fields("BENEF_BIC_CODE").Value Is DBNull.Value OrElse String.IsNullOrEmpty(oRs.Fields("BENEF_BIC_CODE").Value.ToString()) Then
                                If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbiccontrol", 0), "DEBTOR") Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            ElseIf oRs.Fields("BENEF_BIC_CODE").Value.ToString().Length <> 8 AndAlso oRs.Fields("BENEF_BIC_CODE").Value.ToString().Length <> 11 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                        ' This label check runs in every mode, not only SEPA. Example: with a
                        ' limit of 35, a 40-character BENEF_LABEL is rejected and "35" is passed
                        ' as the detail.
                        If Not oRs.Fields("BENEF_LABEL").Value Is DBNull.Value Then
                            If oRs.Fields("BENEF_LABEL").Value.ToString.Length > intBeneflabelMaxLength Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", intBeneflabelMaxLength.ToString(), p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    End If
                    oRs.Close()
                    oRs = Nothing
                    ' The account read must exist and must equal strBenefRIB exactly. Example: a
                    ' staging account "X1" against a stored "X2" is rejected as
                    ' IDS_IDENTIFIANT_BANCA, and no row at all is rejected as
                    ' IDS_IDENTIFIANT_BANC.
                    If String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANC", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        If String.Compare(strVal, strBenefRIB) <> 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANCA", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                End If

            Else
                ' update automatique du beneficiaire  activee
                m_CtrlIIBenefFromVirImp(p_hashVal, blnErrBeneficiary, p_oCmd, p_i, _
                                        intConvRibTiers, intDeduCodeBic, p_hwdRjFile, "vdom", strBenefNR, p_hwdRptFile, strCdtCtry, intBeneflabelMaxLength)
                ' With automatic update on, m_CtrlIIBenefFromVirImp receives the conversion and
                ' BIC options, the beneficiary residency and country, the label limit and both
                ' writers. It signals failure through blnErrBeneficiary, and no rejection is
                ' issued here in that case.
                If blnErrBeneficiary Then
                    p_blnSuccess = False
                    Exit Sub
                End If

                ' After the automatic update, SEPA mode re-reads the stored beneficiary by name
                ' and applies the same zone, account-type and BIC rules as the other path. If no
                ' row is found, the checks are skipped rather than failing.
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "SEPA") = 0 Then
                    ostrInsert.Append("SELECT BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                    ostrInsert.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''"))
                    ostrInsert.Append("' AND VPNAME = '")
                    ostrInsert.Append(Entity_Name)
                    ostrInsert.Append("'")
                    Try
                        p_oCmd.CommandText = ostrInsert.ToString()
                        oRs = p_oCmd.Execute()
                        ostrInsert.Remove(0, ostrInsert.Length)
                    Catch ex As Exception
                        oRs = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End Try
                    If Not oRs.EOF Then
                        If Not IsCountryInSEPAZone(oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                        If CInt(oRs.Fields("BENEF_RIB_TYPE").Value) <> 1 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                        If oRs.Fields("BENEF_BIC_CODE").Value Is DBNull.Value OrElse String.IsNullOrEmpty(oRs.Fields("BENEF_BIC_CODE").Value.ToString()) Then
                            If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbiccontrol", 0), "DEBTOR") Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        ElseIf oRs.Fields("BENEF_BIC_CODE").Value.ToString().Length <> 8 AndAlso oRs.Fields("BENEF_BIC_CODE").Value.ToString().Length <> 11 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                    oRs.Close()
                    oRs = Nothing
                End If
            End If

            ' PAYMUL - DB - Contrôle d'un émetteur unique

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdonbehalfof", "NO"), "YES") = 0 Then

                ' recupere l'emetteur 
                strVal = p_hashVal.Item("PAYEUR").ToString()

                ' With Vdonbehalfof YES a separate payer may be named. A PAYEUR equal to DONORDRE
                ' after trimming needs no lookup. A different one must exist in DTSPAYPARTIES, and
                ' its NONRESIDENT value replaces strDebNR. Example: DONORDRE "A" and PAYEUR "B"
                ' take strDebNR from B.
                If Not String.IsNullOrEmpty(strVal) Then

                    'l'emetteur est differend du donneur d'ordres ( for compatibility if payeur = donneur d ordre rien à controler)
                    If String.Compare(strVal.Trim(), p_hashVal.Item("DONORDRE").ToString().Trim()) <> 0 Then
                        ostrInsert.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                        ostrInsert.Append(strVal.Trim().Replace("'", "''"))
                        ostrInsert.Append("'")
                        Try
                            p_oCmd.CommandText = ostrInsert.ToString()
                            oRs = p_oCmd.Execute()
                            ostrInsert.Remove(0, ostrInsert.Length)
                        Catch ex As Exception
                            oRs = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End Try
                        If oRs.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            strDebNR = CInt(oRs.Fields("NONRESIDENT").Value).ToString()
                            If String.IsNullOrEmpty(strDebNR) Then strDebNR = "0"

                            oRs.Close()
                            oRs = Nothing
                        End If
                    End If
                Else
                    'l'emetteur n'existe pas forcer l'emetteur à la valeur du donneur d'ordre
                    p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString()
                End If
            Else
                ' Without that option PAYEUR becomes DONORDRE, overwriting any value supplied, so
                ' the debit account below is looked up under the ordering party.
                p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString()
            End If

            ' Debiteur
            ostrInsert.Append("SELECT DTSPAYAGENCE.IDBIC,CODEPAYS,DTSPAYCPTE.DEVISE,LIBBANK,DTSPAYCPTE.FORMAT_COMPTE,DTSPAYCPTE.COMPTE from DTSPAYCPTE,DTSPAYAGENCE where DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and VPNAME = '")
            ostrInsert.Append(p_hashVal.Item("PAYEUR").ToString().Replace("'", "''"))
            ostrInsert.Append("' and (COMPTE=N'")
            ostrInsert.Append(p_hashVal.Item("ACCT_FROM").ToString().Replace("'", "''"))
            ostrInsert.Append("' OR CRITERE_ECLATEMENT=N'")
            ostrInsert.Append(p_hashVal.Item("ACCT_FROM").ToString().Trim().Replace("'", "''"))
            ostrInsert.Append("')")

            Try
                p_oCmd.CommandText = ostrInsert.ToString()
                oRs = p_oCmd.Execute()
                ostrInsert.Remove(0, ostrInsert.Length)
            Catch ex As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End Try
            If oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                ' ACCT_FROM is replaced by the stored COMPTE. A record that named the account
                ' through CRITERE_ECLATEMENT therefore carries the real account number from here
                ' on, including into the fee-account default, the history call and the INSERT.
                ' Example: ACCT_FROM "K1" matching an account whose COMPTE is "123" becomes "123".
                p_hashVal.Item("ACCT_FROM") = oRs.Fields("COMPTE").Value.ToString().Trim()
                strDebCtry = oRs.Fields("CODEPAYS").Value.ToString().Trim()
                ' strFrCurr is the currency GetDeviseCodeFromCountryCode gives for the account's
                ' country. It is kept apart from the account's own currency for the bonification
                ' rule.
                strFrCurr = GetDeviseCodeFromCountryCode(oRs.Fields("CODEPAYS").Value.ToString().Trim())
                strAcctCurr = oRs.Fields("DEVISE").Value.ToString().Trim()
                strDebBank = oRs.Fields("LIBBANK").Value.ToString().Trim()

                ' In SEPA mode the debit country must be in the zone and FORMAT_COMPTE must equal
                ' 2. The agency BIC follows the same presence and length rule as the
                ' beneficiary's, with "ENTITY" passed to IsBicMandatory and the value trimmed
                ' before its length is measured.
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "SEPA") = 0 Then

                    If Not IsCountryInSEPAZone(strDebCtry) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    ' type Iban ou formattage Iban
                    If CInt(oRs.Fields("FORMAT_COMPTE").Value) <> 2 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    If oRs.Fields("IDBIC").Value Is DBNull.Value OrElse String.IsNullOrEmpty(oRs.Fields("IDBIC").Value.ToString()) Then
                        If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbiccontrol", 0), "ENTITY") Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    ElseIf oRs.Fields("IDBIC").Value.ToString().Trim().Length <> 8 AndAlso oRs.Fields("IDBIC").Value.ToString().Trim().Length <> 11 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

            End If
            ' Reached on success and when SEPA mode is off; the earlier returns in this block
            ' leave the open recordset to Finally.
            oRs.Close()
            oRs = Nothing

            ' verifie si la banque du compte à debiter est la même que la banque du beneficiaire donneur d'ordre
            '  VdAllDebitAccounts to YES or correspond feature as configured in the BPS file

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdalldebitaccount", "NO"), "NO") = 0 Then
                If String.Compare(strDebBank, p_hashVal.Item("BANKEMET").ToString().Trim()) <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DEBITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' Equal countries pass without calling IsDomesticPayment. Different ones are decided
            ' by IsDomesticPayment with the VdDebitedCreditedAccountCountryRules setting, and that
            ' includes an empty creditor country when no beneficiary country was found.
            If String.Compare(strDebCtry, strCdtCtry) <> 0 Then
                If Not IsDomesticPayment(strDebCtry, strCdtCtry, GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdDebitedCreditedAccountCountryRules", "")) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' tiers 
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbeneficiary", "NO"), "YES") = 0 Then
                ' With Vdbeneficiary YES, an empty BENEF_NAME is filled from BENEF_LABEL cut to
                ' its first 35 characters; this fixed 35 is separate from intBeneflabelMaxLength.
                ' Example: a 50-character label gives a 35-character BENEF_NAME.
                If String.IsNullOrEmpty(p_hashVal.Item("BENEF_NAME").ToString()) Then
                    If (p_hashVal.Item("BENEF_LABEL").ToString().Length <= 35) Then
                        p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("BENEF_LABEL").ToString()
                    Else
                        p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("BENEF_LABEL").ToString().Substring(0, 35)
                    End If
                End If
                ' If both were empty, BENEF_NAME falls back to PAYE. A name that differs from PAYE
                ' once trimmed must be a beneficiary of the entity, and its stored label must fit
                ' intBeneflabelMaxLength.
                strVal = p_hashVal.Item("BENEF_NAME").ToString()
                If String.IsNullOrEmpty(strVal) Then
                    p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("PAYE").ToString()
                Else
                    If String.Compare(strVal.Trim(), p_hashVal.Item("PAYE").ToString()) <> 0 Then
                        ostrInsert.Append("SELECT BENEF_NON_RESIDENT,BENEF_LABEL from DTSPAYBENEF where BENEF_NAME = N'")
                        ostrInsert.Append(strVal.Replace("'", "''").Trim())
                        ostrInsert.Append("' and VPNAME = '")
                        ostrInsert.Append(Entity_Name)
                        ostrInsert.Append("'")
                        Try
                            p_oCmd.CommandText = ostrInsert.ToString()
                            oRs = p_oCmd.Execute()
                            ostrInsert.Remove(0, ostrInsert.Length)
                        Catch ex As Exception
                            oRs = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End Try
                        If oRs.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_TIERS_INEXISTANT", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            ' There is no DBNull test here; a NULL label gives "" and passes the
                            ' length check.
                            If oRs.Fields("BENEF_LABEL").Value.ToString.Length > intBeneflabelMaxLength Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", intBeneflabelMaxLength.ToString(), p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            oRs.Close()
                            oRs = Nothing
                        End If
                    End If
                End If
            Else
                ' With the option off, BENEF_NAME is set to PAYE, discarding any supplied value.
                p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("PAYE").ToString()
            End If

            'refernce utilisateur
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vduserreference", 128)
            ' The user reference limit defaults to 128. A positive limit makes the field
            ' mandatory. A limit of 0 skips the mandatory test, but the length test then rejects
            ' any non-empty value.
            strVal = p_hashVal.Item("USER_REFERENCE").ToString()
            If (nmRes > 0) And (String.IsNullOrEmpty(strVal)) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                If strVal.Length > nmRes Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' reference
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdreference", 16)
            ' Same rule as the user reference, with a default of 16 and the same IDS_LONGUEUR_RE
            ' key for the length error. Example: a 17-character REFERENCE is rejected with "16" as
            ' the detail.
            strVal = p_hashVal.Item("REFERENCE").ToString()
            If (nmRes > 0) And (String.IsNullOrEmpty(strVal)) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                If (strVal.Length > nmRes) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' beneficiary reference
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbeneficiaryreference", 0)
            ' With its default limit of 0, any non-empty beneficiary reference is rejected. An
            ' empty one always passes, because there is no mandatory test for this field.
            strVal = p_hashVal.Item("REFERENCE_BENEF").ToString()
            If (strVal.Length > nmRes) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_BENEF_CTRLERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            'Payment Number 
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdpaymentnumber", 0)
            ' Same pattern as the beneficiary reference: optional, and limited to Vdpaymentnumber
            ' characters, which is 0 unless set.
            strVal = p_hashVal.Item("PAYMENTNUMBER").ToString()
            If (strVal.Length > nmRes) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYMENT_NUMBER_CTRLERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            'montant
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdamount", 0)
            strVal = p_hashVal.Item("AMOUNT").ToString()
            ' AMOUNT is mandatory; an empty value is rejected before any conversion.
            If String.IsNullOrEmpty(strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                ' The length limit applies to the normalised double text. For example, "00012.50"
                ' becomes "12.5" (4 characters) under a culture that uses '.' as the decimal
                ' separator. CDbl follows the current culture, and text it cannot convert is
                ' rejected as IDS_MONTANT_DE_T.
                Try
                    strVal = CDbl(strVal).ToString()
                Catch Exp As InvalidCastException
                    ' Only InvalidCastException is caught, which is what CDbl raises for text it
                    ' cannot read. Other exceptions from the conversion go to the outer Catch.
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                ' Vdamount defaults to 0 and CDbl never yields empty text, so without that setting
                ' every amount fails this length test.
                If (strVal.Length > nmRes) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
                ' IsValidAmount checks the normalised text, not the original field.
                If Not IsValidAmount(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
                ' verifie si le montant ne depasse pas le montant maximum  pour la banque de reference
                ' configurer dans le profil
                Select Case m_CtrlMaxAmount(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddefaultmaxamount", 0), _
                                            p_hashVal.Item("BANKEMET").ToString(), p_oCmd, p_hashVal.Item("AMOUNT").ToString())
                    ' m_CtrlMaxAmount receives the Vddefaultmaxamount setting, the issuing bank,
                    ' the command and the original, unnormalised AMOUNT. Results 1 and 2 are
                    ' rejected with two different keys, and any other result lets the amount
                    ' through.
                    Case 1
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_MONT_SUP_PAYS", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Case 2
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_MONT_SUP", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                End Select
            End If

            ' CURRENCY_AMOUNT must be present and accepted by IsCurrencyCode; strVal keeps it for
            ' the SEPA test that follows.
            strVal = p_hashVal.Item("CURRENCY_AMOUNT").ToString()
            If String.IsNullOrEmpty(strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                If Not IsCurrencyCode(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "SEPA") = 0 Then
                ' In SEPA mode only the exact text "EUR" is accepted; a lower-case or padded value
                ' fails the comparison.
                If String.Compare(strVal, "EUR") <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CURRENCY_AMOUNT_SEPA", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If


            ' on controle les date de virement
            ' date d'execution
            strVal = p_hashVal.Item("OP_DATE").ToString()
            ' OP_DATE is mandatory and must pass IsValidDate before m_CtrlOpDate runs.
            If String.IsNullOrEmpty(strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            Else
                If Not IsValidDate(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    ' m_CtrlOpDate receives the reject writer and the "vdom" tag and returns True
                    ' to reject. No rejection is issued here in that case.
                    If m_CtrlOpDate(strVal, p_oCmd, p_hashVal, p_i, p_hwdRjFile, "vdom") Then
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            'date de valeur
            strVal = p_hashVal.Item("VAL_DATE").ToString()
            ' VAL_DATE has no separate empty test; IsValidDate alone decides whether an empty
            ' value is accepted.
            If Not IsValidDate(strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "vdom")
                p_blnSuccess = False
                Exit Sub
            End If

            ' finalite
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinality", "NO"), "YES") = 0 Then
                ' With Vdfinality YES, each known finality code is allowed only if its own profile
                ' key holds anything other than NO. An unknown code, including an empty one, falls
                ' to Case Else and is rejected. Codes 25 to 29 have no case and are therefore
                ' rejected too.
                strVal = p_hashVal.Item("FINALITY").ToString()
                Select Case strVal

                    ' Each case follows the same pattern: read the code's setting with NO as
                    ' default, and reject when it is exactly NO.
                    Case "0" 'standard ( aucun motif specifie )
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitystandard", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "1" 'Salary
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysalary", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "2" 'Supplier
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysupplier", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "3" 'Pension
                        ' For code 3, PAYMUL mode DB with a German debit account reads
                        ' Vdfinalitydepension; every other combination reads Vdfinalitypension.
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "DB") = 0 And String.Compare(strDebCtry, "DE") = 0 Then
                            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitydepension", "NO"), "NO") = 0 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitypension", "NO"), "NO") = 0 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case "4" 'Water
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitywater", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "5" 'Gas
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitygas", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "6" 'Electricity 
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityelectricity", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "7" 'Gas and Electricity (combined utility bill)
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitygasandelectricity", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "8" 'Phone
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityphone", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "9" ' Telex
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitytelex", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "10" 'Rent
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityrent", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "11" 'other
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityothers", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "12" ' FamilyAllowance for BE
                        ' Codes 12, 13 and 14 switch to a Vdfinalitybe key when PAYMUL mode is DB
                        ' and the debit country is BE. Example: code 12 from a BE account in DB
                        ' mode reads Vdfinalitybefamilyallowance, while the same code from an FR
                        ' account reads Vdfinalityfamilyallowance.
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "DB") = 0 And String.Compare(strDebCtry, "BE") = 0 Then
                            If (GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybefamilyallowance", "NO") = "NO") Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            If (GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityfamilyallowance", "NO") = "NO") Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case "13" 'substituteIncome for BE
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "DB") = 0 And String.Compare(strDebCtry, "BE") = 0 Then
                            If (GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybesubstituteincome", "NO") = "NO") Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysubstituteincome", "NO"), "NO") = 0 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case "14" 'AuthoritiesPayment for BE
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "DB") = 0 And String.Compare(strDebCtry, "BE") = 0 Then
                            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybeauthoritiespayment", "NO"), "NO") = 0 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityauthoritiespayment", "NO"), "NO") = 0 Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case "15" 'SocialMinistry
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysocialministry", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "16" 'SocialMinistry2
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysocialministry2", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "17" 'Expense account
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityexpenseaccount", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "18" 'Electricity Refund
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityelectricityrefund", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "19" 'Vta Refund
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityvtarefund", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "20" 'House Income
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityhouseincome", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "21" 'exchangeTransaction
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityexchangetransaction", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "22" ' beGoodsPurchase
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybegoodspurchase", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "23" ' beCapitalRetirement
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybecapitalretirement", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "24" ' beServicesPurchase
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitybeservicespurchase", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    ' Codes 30 to 42 follow the same pattern, each with its own Vdfinality key and
                    ' no country variant.
                    Case "30" ' Cash
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitycash", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "31" ' Cort
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitycort", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "32" ' Divi
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitydivi", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "33" ' Hedg
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityhedg", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "34" ' intc
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityintc", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "35" ' inte
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityinte", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "36" ' loan
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityloan", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "37" ' secu
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitysecu", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "38" ' ssbe
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityssbe", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "39" ' taxs
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitytaxs", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "40" ' trad
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitytrad", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "41" ' vatx
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalityvatx", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "42" ' whld
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfinalitywhld", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    ' Any code not listed, such as "25" or "", is rejected.
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub

                End Select
            Else
                ' With the option off, FINALITY is forced to "0" whatever the file contained.
                p_hashVal.Item("FINALITY") = "0"
            End If

            ' on controle prioritaire
            strVal = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdexecutionprioritary", "NO")
            ' With Vdexecutionprioritary YES, EXECPRIORIT must be "0" or "1", and an empty value
            ' becomes "0".
            If strVal = "YES" Then
                If Not String.IsNullOrEmpty(p_hashVal.Item("EXECPRIORIT").ToString()) Then
                    strVal = p_hashVal.Item("EXECPRIORIT").ToString()
                    If (String.Compare(strVal, "0") <> 0 AndAlso String.Compare(strVal, "1") <> 0) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_E", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal.Item("EXECPRIORIT") = "0"
                End If
            Else
                ' With the option off, strict mode rejects any value other than empty or "0";
                ' otherwise the field is forced to "0". Example: "1" with strict control off is
                ' stored as "0" without a rejection.
                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("EXECPRIORIT").ToString()) AndAlso String.Compare(p_hashVal.Item("EXECPRIORIT").ToString(), "0") <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EX", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    p_hashVal.Item("EXECPRIORIT") = "0"
                End If
            End If

            ' motif
            strVal = p_hashVal.Item("MOTIF").ToString()
            ' The reason length depends on PAYMUL mode DB with priority enabled. In that case the
            ' debit country chooses a pair of limits: the Vdu one applies when EXECPRIORIT is "1"
            ' and the Vdnu one otherwise. intDeduCodeBic is reused to hold the second limit; its
            ' option value was only needed for the earlier m_CtrlIIBenefFromVirImp call.
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "DB") = 0 And String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdexecutionprioritary", "NO"), "YES") = 0 Then
                Select Case strDebCtry
                    Case "AU"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduAUreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuAUreason", 0)
                    Case "BE"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduBEreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuBEreason", 0)
                    Case "CZ"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduCZreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuCZreason", 0)
                    Case "DK"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduDKreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuDKreason", 0)
                    Case "FI"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduFIreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuFIreason", 0)
                    Case "FR"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduFRreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuFRreason", 0)
                    Case "DE"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduDEreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuDEreason", 0)
                    Case "GB"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduGBreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuGBreason", 0)
                    Case "HU"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduHUreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuHUreason", 0)
                    Case "IE"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduIEreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuIEreason", 0)
                    Case "IT"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduITreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuITreason", 0)
                    Case "LU"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduLUreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuLUreason", 0)
                    Case "NL"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduNLreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuNLreason", 0)
                    Case "NO"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduNOreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuNOreason", 0)
                    Case "PL"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduPLreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuPLreason", 0)
                    Case "PT"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduPTreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuPTreason", 0)
                    Case "ES"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduESreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuESreason", 0)
                    Case "SE"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduSEreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuSEreason", 0)
                    Case "CH"
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VduCHreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdnuCHreason", 0)
                    ' Countries without a case take Vdreason for both limits, so priority makes no
                    ' difference for them.
                    Case Else
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdreason", 0)
                        intDeduCodeBic = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdreason", 0)
                End Select    'select debit
                ' Example: debit country DE, EXECPRIORIT "1" and VduDEreason 140 allow a MOTIF of
                ' up to 140 characters. With EXECPRIORIT "0", the VdnuDEreason limit applies
                ' instead.
                If String.Compare(p_hashVal.Item("EXECPRIORIT").ToString(), "1") = 0 Then
                    If strVal.Length > nmRes Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    If strVal.Length > intDeduCodeBic Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", intDeduCodeBic.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            Else
                ' Outside that mode, Vdreason alone limits MOTIF, and its default 0 rejects any
                ' non-empty reason.
                nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdreason", 0)
                If strVal.Length > nmRes Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'detail facture
            strVal = p_hashVal.Item("INVOICEDETAIL").ToString()
            ' INVOICEDETAIL is optional. A non-empty value must fit Vdinvoicesdetail, which
            ' rejects every non-empty value while it is 0.
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdinvoicesdetail", 0)
            If Not String.IsNullOrEmpty(strVal) Then
                If (strVal.Length > nmRes) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_DETAIL_FACTURE", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'bonification currency if defined shoud by the Debited Account Currency
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbonificationcurrency", "NO"), "YES") = 0 Then
                ' With Vdbonificationcurrency YES, BONIF_CURRENCY must pass IsCurrencyCode.
                strVal = p_hashVal.Item("BONIF_CURRENCY").ToString()
                If Not IsCurrencyCode(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_DE_BONIFICATION", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    ' The bonification currency must equal CHF only when the debit country's
                    ' currency is CHF and the account currency is not CHF. Example: country
                    ' currency CHF, account EUR and BONIF_CURRENCY EUR is rejected. With
                    ' BONIF_CURRENCY CHF, or with a CHF account, it passes.
                    If String.Compare(strFrCurr, "CHF") = 0 And String.Compare(strAcctCurr, "CHF") <> 0 And String.Compare(strVal, strFrCurr) <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_DE_BONIFICATION_INCORRECTE", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            ' imputation des freins de virement
            strVal = p_hashVal.Item("IMP_FRAIS").ToString()
            ' With Vdfees YES, IMP_FRAIS is mandatory and each of codes 1, 2, 3 and 5 is allowed
            ' only if its own setting is not NO. Any other code, including "4", is rejected.
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfees", "NO")
                Case "YES"
                    If String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        Select Case strVal
                            Case "1" ' frais au payeur
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeespayor", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "2" 'frais au beneficiare
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeespayee", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "3" 'frais partages
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeesshare", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "5" 'frais selon les accords bancaires
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeesagreement", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    End If
                ' For any other Vdfees value, strict mode rejects a supplied IMP_FRAIS and
                ' non-strict mode sets it to "0". The fee-account step below depends on this
                ' normalisation.
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES_", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("IMP_FRAIS") = "0"
                    End If
            End Select

            ' The fee account rules depend on IMP_FRAIS as normalised above and on ACCT_FROM as
            ' replaced by the debit-account lookup, so this block must stay after both. With
            ' Vdfeesaccount at NO, strict mode rejects a supplied account and non-strict mode
            ' leaves it unchanged.
            strVal = p_hashVal.Item("FRAIS_ACCOUNT").ToString()
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeesaccount", "NO"), "NO") = 0 Then
                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS_", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else ' compte de frais active
                If String.Compare(p_hashVal.Item("IMP_FRAIS").ToString(), "0") <> 0 Then
                    Select Case p_hashVal.Item("IMP_FRAIS").ToString()
                        ' For codes 1 and 3, an empty fee account defaults to the debit account. A
                        ' different one must be a COMPTE of PAYEUR, matched exactly;
                        ' CRITERE_ECLATEMENT is not tried here. Example: FRAIS_ACCOUNT "" with
                        ' ACCT_FROM "123" becomes "123".
                        Case "1", "3"
                            ' 1 or 3which means that that frais at + frais partages on debited account
                            If String.IsNullOrEmpty(strVal) Then
                                p_hashVal.Item("FRAIS_ACCOUNT") = p_hashVal.Item("ACCT_FROM").ToString()
                            Else
                                If String.Compare(p_hashVal.Item("ACCT_FROM").ToString(), strVal) <> 0 Then
                                    ostrInsert.Append("SELECT COMPTE from DTSPAYCPTE where VPNAME = '")
                                    ostrInsert.Append(p_hashVal.Item("PAYEUR").ToString().Replace("'", "''"))
                                    ostrInsert.Append("' and COMPTE=N'")
                                    ostrInsert.Append(strVal.Replace("'", "''"))
                                    ostrInsert.Append("'")
                                    Try
                                        p_oCmd.CommandText = ostrInsert.ToString()
                                        oRs = p_oCmd.Execute()
                                        ostrInsert.Remove(0, ostrInsert.Length)
                                    Catch ex As Exception
                                        oRs = Nothing
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "vdom")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End Try
                                    If oRs.EOF Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS_A", "", p_hwdRjFile, "vdom")
                                        p_blnSuccess = False
                                        Exit Sub
                                    Else
                                        oRs.Close()
                                        oRs = Nothing
                                    End If
                                End If
                            End If
                        ' Codes 2 and 5 must not name a fee account.
                        Case "2", "5" ' the  fee will be settled by the payee or payment bank, so no need to memorize a debited account,however the incoming fees software option could allow the guarantee of having these values at zero.
                            If Not String.IsNullOrEmpty(strVal) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Case Else
                            If String.IsNullOrEmpty(strVal) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                    End Select    ' de p_hashVal.Item("IMP_FRAIS").ToString()
                Else    ' pas d'imputations des frais de virement
                    ' expense account must be null
                    If Not String.IsNullOrEmpty(strVal) Then
                        ' IMP_FRAIS "0" means no fee allocation, so any fee account is rejected.
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS_M", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If    '  fin  If String.Compare(p_hashVal.Item("IMP_FRAIS").ToString(), "0") <> 0 Then
            End If    'fin  If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfeesaccount", "NO"), "NO") = 0 Then

            ' mode de paiement
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmode", "NO")
                Case "YES"
                    ' With Vdpaymentmode YES, REG_MODE is mandatory and each of codes 1 and 4 to
                    ' 13 needs its own setting to be other than NO. Codes 2, 3 and anything
                    ' unlisted are rejected.
                    strVal = p_hashVal.Item("REG_MODE").ToString()
                    If String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEM", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        Select Case strVal
                            ' Code 1 reads Vdpaymentmodestd, codes 5 to 8 read the numbered chqbe
                            ' keys, and codes 9 to 12 read the numbered postassigbe keys.
                            Case "1"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodestd", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "4"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodechq", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "5"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodechqbe1", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "6"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodechqbe2", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "7"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodechqbe3", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "8"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodechqbe4", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "9"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodepostassigbe1", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "10"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodepostassigbe2", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "11"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodepostassigbe3", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "12"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodepostassigbe4", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "13"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpaymentmodemisd", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLEME", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                        End Select    'fin Select Case strVal
                    End If 'fin   If String.IsNullOrEmpty(strVal) Then
                Case Else
                    ' Any other setting forces REG_MODE to "0" without a strict-mode test.
                    p_hashVal.Item("REG_MODE") = "0"
            End Select

            ' reference de la facture
            strVal = p_hashVal.Item("INVOICEREF").ToString()
            ' The invoice reference is optional and limited to Vdinvoiceref characters, 0 by
            ' default.
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdinvoiceref", 0)
            If Not String.IsNullOrEmpty(strVal) Then
                If (strVal.Length > nmRes) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFERENCE_FACTURE", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'date de facture active
            If (String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdinvoicedate", "NO"), "YES") = 0) Then
                ' With Vdinvoicedate YES, the invoice date is mandatory and must pass IsValidDate;
                ' otherwise it is cleared.
                strVal = p_hashVal.Item("INVOICEDATE").ToString()
                If String.IsNullOrEmpty(strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_FACTURE_NON_SAISIE", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    If Not IsValidDate(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_FACTURE_INCORRECT", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal.Item("INVOICEDATE") = ""
            End If

            ' montant paye
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdamountpaid", 0)
            ' A positive Vdamountpaid enables the field; otherwise it is cleared. Unlike AMOUNT,
            ' the length is measured on the raw text before IsValidAmount, with no CDbl
            ' normalisation. Example: with a limit of 10, "00001234.56" (11 characters) is
            ' rejected although its value is short.
            If nmRes > 0 Then
                strVal = p_hashVal.Item("AMOUNTPAID").ToString()
                If Not String.IsNullOrEmpty(strVal) Then
                    If strVal.Length > nmRes Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_PAYE_SUPERIEUR_A", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        If Not IsValidAmount(strVal) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_PAYE_INCORRECT", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                End If
            Else
                p_hashVal.Item("AMOUNTPAID") = ""
            End If

            ' montant originel 
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdoriginamount", 0)
            ' The original amount follows the same enable, length and format rules, using
            ' Vdoriginamount.
            If nmRes > 0 Then
                strVal = p_hashVal.Item("ORIGINAMOUNT").ToString()
                If Not String.IsNullOrEmpty(strVal) Then
                    If strVal.Length > nmRes Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_ORIGINE_SUPERIEUR_A", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        If Not IsValidAmount(strVal) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_ORIGINE_INCORRECT", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                End If
            Else
                p_hashVal.Item("ORIGINAMOUNT") = ""
            End If

            ' montant remise
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddiscountamount", 0)
            ' The discount amount follows the same rules, using Vddiscountamount.
            If nmRes > 0 Then
                strVal = p_hashVal.Item("DISCOUNTAMOUNT").ToString()
                If Not String.IsNullOrEmpty(strVal) Then
                    If strVal.Length > nmRes Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MONTANT_REMISE_SUPERIEUR_A", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        If Not IsValidAmount(strVal) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_MONTANT_REMISE_INCORRECT", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                End If
            Else
                p_hashVal.Item("DISCOUNTAMOUNT") = ""
            End If

            '  avertissement du beneficaire EMAIL - SMS - FAX - TEL - VOICE
            strVal = p_hashVal.Item("ALERTBENEF").ToString()
            ' The payee notice flag must be "0" or "1" when Vdpayeenotice is YES, and an empty
            ' value becomes "0". When the setting is off, strict mode rejects any value and
            ' non-strict mode forces "0".
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpayeenotice", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(strVal) Then
                        If (String.Compare(strVal, "0") <> 0 AndAlso String.Compare(strVal, "1") <> 0) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEME", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("ALERTBENEF") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMEN", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("ALERTBENEF") = "0"
                    End If
            End Select

            ' The flag, the mode and the contact value form a chain. Flag "1" requires a mode from
            ' 1 to 5. Flag "0" requires an empty mode, so even an explicit "0" mode is rejected,
            ' and the empty mode is then stored as "0".
            If (String.Compare(p_hashVal.Item("ALERTBENEF").ToString(), "1") = 0) Then
                strVal = p_hashVal.Item("ALERTBENEFMODE").ToString()
                If (String.Compare(strVal, "1") <> 0 AndAlso String.Compare(strVal, "2") <> 0 AndAlso String.Compare(strVal, "3") <> 0 _
                    AndAlso String.Compare(strVal, "4") <> 0 AndAlso String.Compare(strVal, "5") <> 0) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_AVERTI", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFMODE").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DAVERT", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    p_hashVal.Item("ALERTBENEFMODE") = "0"
                End If
            End If

            ' A non-zero mode requires ALERTBENEFWITH, and mode "0" forbids it. Example: flag "1",
            ' mode "2" and an empty contact are rejected as IDS_NUMERO_DAVE.
            If (String.Compare(p_hashVal.Item("ALERTBENEFMODE").ToString(), "0") <> 0) Then
                If String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVE", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVER", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' avertissement du beneficiaire banque quand le virement est exectue en TARGET 2
            strVal = p_hashVal.Item("ALERTBENEFBQ").ToString()
            ' The bank-side notice uses the same three-step chain, with the Vdbqpayeenotice
            ' setting and the ALERTBENEFBQ fields.
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbqpayeenotice", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMENT", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("ALERTBENEFBQ") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMENT_", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("ALERTBENEFBQ") = "0"
                    End If
            End Select
            ' The mode allowed for the bank notice is 1 to 5, as for the payee notice.
            If (String.Compare(p_hashVal.Item("ALERTBENEFBQ").ToString(), "1") = 0) Then
                strVal = p_hashVal.Item("ALERTBENEFBQMODE").ToString()
                If ((String.Compare(strVal, "1") <> 0) AndAlso (String.Compare(strVal, "2") <> 0) AndAlso _
                (String.Compare(strVal, "3") <> 0) AndAlso (String.Compare(strVal, "4") <> 0) AndAlso _
                (String.Compare(strVal, "5") <> 0)) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_AVERTIS", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFBQMODE").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DAVERTI", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    p_hashVal.Item("ALERTBENEFBQMODE") = "0"
                End If
            End If
            ' As for the payee notice, a non-zero bank notice mode requires ALERTBENEFBQWITH and
            ' "0" forbids it.
            If (String.Compare(p_hashVal.Item("ALERTBENEFBQMODE").ToString(), "0") <> 0) Then
                If String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFBQWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVERT", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal.Item("ALERTBENEFBQWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVERTI", "", p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            ' instruction de L' Etablissement / si banque france ca peut etre contrat de commerce / sinon c'est instruction de L' Etablissement
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdcorptrade", "NO")
                Case "YES"
                    ' REGCONTRAT, REGEXCLUSIF and IDNECBENEF share one pattern. When their setting
                    ' is YES, the value must be "0" or "1" and an empty one becomes "0". Otherwise
                    ' strict mode rejects any supplied value, including "0", and non-strict mode
                    ' forces "0".
                    strVal = p_hashVal.Item("REGCONTRAT").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_D", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("REGCONTRAT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("REGCONTRAT").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_DE", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("REGCONTRAT") = "0"
                    End If
            End Select

            ' regroupement exclusif de l' ETAB
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbenonly", "NO")
                Case "YES"
                    ' The same two-value rule applies to REGEXCLUSIF under Vdbenonly.
                    strVal = p_hashVal.Item("REGEXCLUSIF").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_R", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("REGEXCLUSIF") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("REGEXCLUSIF").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_RE", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("REGEXCLUSIF") = "0"
                    End If
            End Select

            ' le tiers suspendu
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdbenhold", "NO")
                Case "YES"
                    ' The same two-value rule applies to IDNECBENEF under Vdbenhold.
                    strVal = p_hashVal.Item("IDNECBENEF").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_I", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("IDNECBENEF") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("IDNECBENEF").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_ID", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("IDNECBENEF") = "0"
                    End If
            End Select

            ' executer en RTGS
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdexecutionRTGS", "NO")
                Case "YES"
                    ' In strict mode EXECRTGS differs from the fields above: an explicit "0" is
                    ' accepted, and only other non-empty values are rejected.
                    strVal = p_hashVal.Item("EXECRTGS").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXE", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("EXECRTGS") = "0"
                    End If
                Case Else
                    ' executer en RTGS
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("EXECRTGS").ToString()) AndAlso (String.Compare(p_hashVal.Item("EXECRTGS").ToString(), "0") <> 0) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXEC", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("EXECRTGS") = "0"
                    End If
            End Select

            ' Paiement direct sur compte CCC
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VddirectpaymentCCC", "NO")
                Case "YES"
                    ' PAYMENT_CCC and SUBMISSIONCODE have no strict-mode test; with their setting
                    ' off they are forced to "0" whatever was supplied.
                    strVal = p_hashVal.Item("PAYMENT_CCC").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYMENT_CCC_CTRLERR", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("PAYMENT_CCC") = "0"
                    End If
                Case Else
                    p_hashVal.Item("PAYMENT_CCC") = "0"
            End Select

            'code NSC	
            ' Instruction de non traitement automatique
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdsubmissioncode", "NO")
                Case "YES"
                    strVal = p_hashVal.Item("SUBMISSIONCODE").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_SUBMISSION_CODE_CTRLERR", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal.Item("SUBMISSIONCODE") = "0"
                    End If
                Case Else
                    p_hashVal.Item("SUBMISSIONCODE") = "0"
            End Select

            'avis de paiement	
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpmtadviceref", 0)
            ' A positive Vdpmtadviceref enables AVP_REF with that length limit; otherwise it is
            ' cleared.
            If (nmRes > 0) Then
                strVal = p_hashVal.Item("AVP_REF").ToString()
                If Not String.IsNullOrEmpty(strVal) Then
                    If (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_AVP_REF_SUPERIEUR_A", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal.Item("AVP_REF") = ""
            End If

            ' AVP Missing Type 
            Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdpmtadvicemode", "NO")
                Case "YES"
                    ' With Vdpmtadvicemode YES, codes 0, 1, 2, 3 and 5 clear the name, first
                    ' address line and country fields. Code 4 clears AVP_MISD_TEXT instead, and
                    ' other codes are rejected. Example: "4" keeps name and address but drops the
                    ' text, while "2" keeps the text but drops name, address and country. An empty
                    ' value becomes "0" without clearing any field.
                    strVal = p_hashVal.Item("AVP_MISD_TYPE").ToString()
                    If Not String.IsNullOrEmpty(strVal) Then
                        If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0) AndAlso (String.Compare(strVal, "2") <> 0) AndAlso _
                        (String.Compare(strVal, "3") <> 0) AndAlso (String.Compare(strVal, "5") <> 0)) Then
                            If (String.Compare(strVal, "4") = 0) Then
                                p_hashVal.Item("AVP_MISD_TEXT") = ""
                            Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MISDTYPE_CODE_CTRLERR", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            p_hashVal.Item("AVP_MISD_NAME") = ""
                            p_hashVal.Item("AVP_MISD_ADDR1") = ""
                            p_hashVal.Item("AVP_MISD_ISOPAYS") = ""
                        End If
                    Else
                        p_hashVal.Item("AVP_MISD_TYPE") = "0"
                    End If
                Case Else
                    ' With the option off, every AVP_MISD field is cleared and the type is "0".
                    p_hashVal.Item("AVP_MISD_TYPE") = "0"
                    p_hashVal.Item("AVP_MISD_TEXT") = ""
                    p_hashVal.Item("AVP_MISD_NAME") = ""
                    p_hashVal.Item("AVP_MISD_ADDR1") = ""
                    p_hashVal.Item("AVP_MISD_ISOPAYS") = ""
            End Select

            ' cas particulier de la Russie
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdxmlmode", ""), "CITI") = 0 AndAlso String.Compare(strDebCtry, "RU") = 0 Then
                ' This block applies only to Vdxmlmode CITI with a Russian debit account. With
                ' VdRUvatstatus YES, STATUS_TVA is mandatory and must be 1 to 6. Otherwise status
                ' and VAT amount are both cleared, so the amount test below sees both empty and
                ' passes.
                Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdRUvatstatus", "NO")
                    Case "YES"
                        strVal = p_hashVal.Item("STATUS_TVA").ToString()
                        If String.IsNullOrEmpty(strVal) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_STATUS_TVA_IMP_ERR1", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            If ((String.Compare(strVal, "1") = 0) Or (String.Compare(strVal, "2") = 0) Or (String.Compare(strVal, "3") = 0) Or (String.Compare(strVal, "4") = 0) Or _
                                (String.Compare(strVal, "5") = 0) Or (String.Compare(strVal, "6") = 0)) Then
                            Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_STATUS_TVA_IMP_ERR2", "", p_hwdRjFile, "vdom")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case Else
                        p_hashVal.Item("STATUS_TVA") = ""
                        p_hashVal.Item("AMOUNT_TVA") = ""
                End Select

                ' controles montant TVA
                nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdRUvatamount", 0)
                strVal = p_hashVal.Item("AMOUNT_TVA").ToString()
                ' An empty VAT amount is rejected only for statuses 1, 5 and 6. A present amount
                ' is normalised with CDbl and then checked for length and format like AMOUNT, with
                ' VdRUvatamount defaulting to 0.
                If String.IsNullOrEmpty(strVal) Then
                    Select Case p_hashVal.Item("STATUS_TVA").ToString()
                        Case "1", "5", "6"
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONT_TVA_IMP_ERR2", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                    End Select
                Else
                    ' This CDbl has no local handler, unlike the main amount, so text it cannot
                    ' convert ends in the outer Catch rather than in a rejection.
                    strVal = CDbl(strVal).ToString()
                    If (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONT_TVA_IMP_ERR1", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    If Not IsValidAmount(strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONT_TVA_IMP_ERR3", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            Else
                ' Other modes and countries clear both VAT fields.
                p_hashVal.Item("STATUS_TVA") = ""
                p_hashVal.Item("AMOUNT_TVA") = ""
            End If

            'doc reference
            nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddocref", 0)
            ' A positive Vddocref limits DOCREF; otherwise it is cleared.
            If nmRes > 0 Then
                strVal = p_hashVal.Item("DOCREF").ToString()
                If (Not String.IsNullOrEmpty(strVal)) AndAlso (strVal.Length > nmRes) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DOCREF_ERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal.Item("DOCREF") = ""
            End If

            ' Controle de l'attribut "Déclarant" pour l'environnement Paymul CRG
            If (String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "CRG") = 0 And String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddecdirect", "YES"), "YES") = 0) Then

                ' DIRECT_DECLARANT may be "1" only in PAYMUL mode CRG with Vddecdirect YES, its
                ' default. There the valid values are "0" and "1", and an empty value becomes "0".
                ' In every other case it is forced to "0".
                strVal = p_hashVal.Item("DIRECT_DECLARANT").ToString()

                If Not String.IsNullOrEmpty(strVal) Then
                    If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VALEUR_DECLARANT_DIRECT_INCORRECTE", "", p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal.Item("DIRECT_DECLARANT") = "0"
                End If

            Else
                p_hashVal.Item("DIRECT_DECLARANT") = "0"
            End If

            ' Traitement des champs
            If (String.Compare(p_hashVal.Item("DIRECT_DECLARANT").ToString(), "0") = 0) Then
                ' Declaration fields are processed only when DIRECT_DECLARANT is "0"; with "1"
                ' they are all cleared at the end of this block. In CRG mode the free-text limit
                ' depends on a FR, PT or NL debit country, and every other case uses Vdfreetext.
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "CRG") = 0 Then
                    If String.Compare(strDebCtry, "FR") = 0 Then
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfrfreetext", 0)
                    ElseIf String.Compare(strDebCtry, "PT") = 0 Then
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdptfreetext", 0)
                    ElseIf String.Compare(strDebCtry, "NL") = 0 Then
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdnlfreetext", 0)
                    Else
                        nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfreetext", 0)
                    End If
                Else
                    nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdfreetext", 0)
                End If

                ' controles texte libre
                strVal = p_hashVal.Item("TEXTELIBRE").ToString()

                ' Free text is optional and must fit the chosen limit, which rejects every
                ' non-empty text while it is 0.
                If Not String.IsNullOrEmpty(strVal) Then
                    If (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

                ' motif economique
                Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdecoreason", "NO")
                    Case "YES"
                        ' The economic reason is tested only when the residency of the ordering
                        ' party and the beneficiary differ; with equal residency it is cleared.
                        ' Both values go through CInt, so an empty strBenefNR, left when no
                        ' beneficiary row or column was found, throws into the outer Catch. An
                        ' empty reason passes even when residency differs.
                        If CInt(strDebNR) <> CInt(strBenefNR) Then
                            strVal = p_hashVal.Item("ECO_MOTIF").ToString()
                            If Not String.IsNullOrEmpty(strVal) Then
                                ' Spanish debit accounts outside SEPA mode are checked with
                                ' IsEcomotifES and all others with IsEcomotif. Both receive the
                                ' vdopenecoreason setting.
                                If String.Compare(strDebCtry, "ES") = 0 AndAlso _
                                    Not String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VdPAYMULmode", ""), "SEPA") = 0 Then
                                    If IsEcomotifES(strVal, GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdopenecoreason", "NO")) = False Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vdom")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                Else
                                    If IsEcomotif(strVal, GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdopenecoreason", "NO")) = False Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vdom")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Else
                            p_hashVal.Item("ECO_MOTIF") = ""
                        End If
                    Case Else
                        ' With Vdecoreason off, strict mode rejects a supplied reason; non-strict
                        ' mode leaves it unchanged.
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("ECO_MOTIF").ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                End Select

                Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vdcountry", "NO")
                    Case "YES"
                        ' With Vdcountry YES, a declared country is optional. When residency
                        ' differs it must pass IsCountryCode, and when residency is equal it is
                        ' cleared. The same CInt conversion of both residency values applies.
                        strVal = p_hashVal.Item("COUNTRY").ToString()
                        If Not String.IsNullOrEmpty(strVal) Then
                            If CInt(strDebNR) <> CInt(strBenefNR) Then
                                If Not IsCountryCode(strVal) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vdom")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Else
                                p_hashVal.Item("COUNTRY") = ""
                            End If
                        End If
                    Case Else
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal.Item("COUNTRY").ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vdom")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                End Select

                ' Paiement Declaration de biens
                Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddeclarationgoods", "NO")
                    Case "YES"
                        ' GOODS_BUY never causes a rejection: any value other than "0" or "1", and
                        ' an empty one, becomes "0".
                        strVal = p_hashVal.Item("GOODS_BUY").ToString()
                        If Not String.IsNullOrEmpty(strVal) Then
                            If ((String.Compare(strVal, "0") <> 0) AndAlso (String.Compare(strVal, "1") <> 0)) Then
                                p_hashVal.Item("GOODS_BUY") = "0"
                            End If
                        Else
                            p_hashVal.Item("GOODS_BUY") = "0"
                        End If
                    Case Else

                        p_hashVal.Item("GOODS_BUY") = "0"
                End Select

                ' Paiement Declaration de biens nif
                nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddeclarationnif", 0)
                ' NIF, NOF and ISIN each use their own Vddeclaration limit. A positive limit
                ' enables the field with that maximum length, and 0 clears it.
                If nmRes > 0 Then
                    strVal = p_hashVal.Item("NIF").ToString()

                    If (Not String.IsNullOrEmpty(strVal)) AndAlso (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_NIF_CTRLERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal.Item("NIF") = ""
                End If

                ' Paiement Declaration de biens reference de la facture
                nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddeclarationnof", 0)
                If nmRes > 0 Then
                    strVal = p_hashVal.Item("NOF").ToString()

                    If (Not String.IsNullOrEmpty(strVal)) AndAlso (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_NOF_CTRLERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal.Item("NOF") = ""
                End If

                ' Paiement Declaration de biens ISIN
                nmRes = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vddeclarationisin", 0)
                If nmRes > 0 Then
                    strVal = p_hashVal.Item("ISIN").ToString()

                    If (Not String.IsNullOrEmpty(strVal)) AndAlso (strVal.Length > nmRes) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DECLARATION_ISIN_CTRLERR", nmRes.ToString(), p_hwdRjFile, "vdom")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Else
                    p_hashVal.Item("ISIN") = ""
                End If
            Else
                ' When DIRECT_DECLARANT is "1", every declaration field is cleared and GOODS_BUY
                ' is set to "0".
                p_hashVal.Item("COUNTRY") = ""
                p_hashVal.Item("ECO_MOTIF") = ""
                p_hashVal.Item("TEXTELIBRE") = ""
                p_hashVal.Item("ISIN") = ""
                p_hashVal.Item("NOF") = ""
                p_hashVal.Item("NIF") = ""
                p_hashVal.Item("GOODS_BUY") = "0"
            End If

            ' m_objDateTime is instance state advanced by one second on every call, so successive
            ' records get creation stamps one second apart. The stamp is part of the key used to
            ' read the new row back.
            m_objDateTime = m_objDateTime.AddSeconds(1)
            ' The escaped format produces an ODBC timestamp literal of the form {ts 'yyyy-MM-dd
            ' HH:mm:ss'}, with InvariantInfo fixing the separators. The value is therefore stored
            ' in p_hashVal already as SQL text.
            p_hashVal.Item("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            oEnum = p_hashVal.GetEnumerator()
            While oEnum.MoveNext()
                ' IDTRSVIR, PAYEE_GROUP, NUMTRN, LIB_REMISE and BENEF_LABEL stay in p_hashVal but
                ' are not inserted. Every other entry becomes a column named after its key.
                If (String.Compare(oEnum.Key.ToString(), "IDTRSVIR") <> 0) AndAlso
                   (String.Compare(oEnum.Key.ToString(), "PAYEE_GROUP") <> 0) AndAlso
                   (String.Compare(oEnum.Key.ToString(), "NUMTRN") <> 0) AndAlso
                   (String.Compare(oEnum.Key.ToString(), "LIB_REMISE") <> 0) AndAlso
                   (String.Compare(oEnum.Key.ToString(), "BENEF_LABEL") <> 0) Then

                    strVal = ""
                    ' Column and value are appended in the same pass, so although Hashtable
                    ' enumeration order is unspecified, the two lists line up position by
                    ' position. The comma goes before every item except the first.
                    If ostrField.Length = 0 Then
                        ostrField.Append(oEnum.Key.ToString())
                    Else
                        ostrField.Append(",")
                        ostrField.Append(oEnum.Key.ToString())
                    End If
                    ' REC_DATE is replaced by the ODBC {fn now()} function, so the database
                    ' supplies its value. DATE_TIME_CREAT is used as it stands because it is
                    ' already a literal.
                    If (String.Compare(oEnum.Key.ToString(), "REC_DATE") = 0) Then
                        strVal = "{fn now()}"
                    Else
                        If (String.Compare(oEnum.Key.ToString(), "DATE_TIME_CREAT") = 0) Then
                            strVal = oEnum.Value.ToString()
                        Else
                            strVal = oEnum.Value.ToString()
                            ' Every other value goes through FormatValue with the type registered
                            ' in p_hashType for its key. A key missing from p_hashType makes
                            ' ToString fail, and the record ends in the outer Catch.
                            FormatValue(strVal, p_hashType.Item(oEnum.Key.ToString()).ToString())
                        End If
                    End If
                    If ostrValue.Length = 0 Then
                        ostrValue.Append(strVal.ToString())
                    Else
                        ostrValue.Append(",")
                        ostrValue.Append(strVal.ToString())
                    End If
                End If
            End While

            ' No inner Try surrounds the insert, so a database error here is raised as a COM
            ' exception instead of an IDS_ERREUR_DE_R rejection.
            ostrInsert.Append(" INSERT INTO DTSPAYVIR (")
            ostrInsert.Append(ostrField.ToString())
            ostrInsert.Append(") VALUES (")
            ostrInsert.Append(ostrValue)
            ostrInsert.Append(")")
            p_oCmd.CommandText = ostrInsert.ToString()
            ' adExecuteNoRecords tells ADO that the statement returns no rows.
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            ostrInsert.Remove(0, ostrInsert.Length)

            'get IDTRSVIR
            ostrInsert.Append("select IDTRSVIR from DTSPAYVIR where RANDOM = ")
            ostrInsert.Append(m_SqlNumericLiteral(p_hashVal.Item("RANDOM")))
            ostrInsert.Append(" AND IDBATCH = ")
            ostrInsert.Append(p_lngIdBatch.ToString())
            ostrInsert.Append(" AND DATE_TIME_CREAT = ")
            ' DATE_TIME_CREAT is appended raw, since it already holds a {ts '...'} literal.
            ostrInsert.Append(p_hashVal.Item("DATE_TIME_CREAT").ToString())
            p_oCmd.CommandText = ostrInsert.ToString()
            oRs = p_oCmd.Execute()
            ostrInsert.Remove(0, ostrInsert.Length)
            ' Reading a field with no current row raises an ADO error, which reaches the outer
            ' Catch. When several rows match, the first one returned is taken.
            lngIdTrn = CType(oRs.Fields("IDTRSVIR").Value, System.Int64)
            oRs.Close()
            oRs = Nothing

            'add history
            m_UpdateStatus(p_oCmd, lngIdTrn.ToString(), p_hashVal.Item("STATUS").ToString(), p_hashVal.Item("ACCT_FROM").ToString(), p_hashVal.Item("AMOUNT").ToString(), p_hashVal.Item("CURRENCY_AMOUNT").ToString(), p_hashVal.Item("OP_DATE").ToString(), p_hashVal.Item("BENEF_NAME").ToString(), p_hashVal.Item("PAYE").ToString(), p_hashVal.Item("OP_DATE_INIT").ToString(), "")

            'annexe
            If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdurldoc", 0) = 1 Then
                ' With vdurldoc set to 1, the attachment step runs, and p_blnSuccess is set to
                ' True before the call and tested after it. At this point the DTSPAYVIR row and
                ' its history already exist, so a failure here leaves them stored.
                p_blnSuccess = True
                m_CtrlII_urlvir(p_oCmd, p_hashVal, "vdom", lngIdTrn, p_hwdRjFile, p_blnSuccess, p_i)
                If p_blnSuccess = False Then
                    Exit Sub
                End If
            End If

            If (String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vdinvoicestructuredmode", "NO"), "YES") = 0) Then
                ' Maps each vx-prefixed name to its vd-prefixed counterpart. The map is handed to
                ' m_CtrlII_invoices together with the profile name, the batch and the new
                ' IDTRSVIR.
                Dim hsTagName As Hashtable = New Hashtable()
                hsTagName.Add("vxinvoicelibstructured", "vdinvoicelibstructured")
                hsTagName.Add("vxinvoicerefstructured", "vdinvoicerefstructured")
                hsTagName.Add("vxinvoicedatestructured", "vdinvoicedatestructured")
                hsTagName.Add("vxinvoiceamountstructured", "vdinvoiceamountstructured")
                hsTagName.Add("vxinvoicebenefrefstructured", "vdinvoicebenefrefstructured")
                hsTagName.Add("vxinvoicexmltype", "vdinvoicexmltype")
                hsTagName.Add("vxinvoicexmltypeforpayee", "vdinvoicexmltypeforpayee")
                hsTagName.Add("vxinvoiceaddinfo", "vdinvoiceaddinfo")
                hsTagName.Add("vxurldoc", "vdurldoc")
                ' As for the attachment step, p_blnSuccess is set to True before the call and
                ' tested after it.
                p_blnSuccess = True
                m_CtrlII_invoices(hsTagName, p_hashVal, p_oCmd, p_blnSuccess, p_hwdRjFile, p_i, p_lngIdBatch, "vdom", strProfil, lngIdTrn)
                hsTagName = Nothing
                If p_blnSuccess = False Then
                    Exit Sub
                End If
            End If

            ' Staging rows are deleted only once the transfer, its history and any invoices are
            ' stored. Every rejection above returns earlier and leaves them in place for the next
            ' run.
            ' The staging payee row stays as the stored transfer's payee row.
            m_KeepBenefTmp(p_oCmd, p_hashVal.Item("IDTRSVIR").ToString(), lngIdTrn, "IS_PAYE_TIERS_OCC")
            ' The staging payee row is deleted by the staging IDTRSVIR, not the new one.
            ' CommandText is set before the builder is emptied, so clearing the builder does not
            ' affect the statement.
            ostrInsert.Append("DELETE FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
            ostrInsert.Append(m_SqlNumericLiteral(p_hashVal.Item("IDTRSVIR")))
            p_oCmd.CommandText = ostrInsert.ToString()
            ostrInsert.Remove(0, ostrInsert.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' The staging transfer row goes last, after its payee row. With a non-numeric staging
            ' id, both deletes match nothing.
            ostrInsert.Append("DELETE FROM DTSPAYVIR_TMP WHERE IDTRSVIR = ")
            ostrInsert.Append(m_SqlNumericLiteral(p_hashVal.Item("IDTRSVIR")))
            p_oCmd.CommandText = ostrInsert.ToString()
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' Reached only after the insert, the read-back, the history, the optional attachment
            ' and invoice steps, and both deletes have succeeded.
            p_blnSuccess = True
        Catch ex As Exception
            ' FreeDbContext receives the current recordset with newly declared, empty command and
            ' connection variables, so the shared p_oCmd is not passed to it.
            Dim oCmd As Command = Nothing
            Dim oCn As Connection = Nothing
            FreeDbContext(oRs, oCmd, oCn, 0)
            ' When WriteStackTrace is False, it is set to True and the stack trace is appended
            ' inside <!-- --> after the message. Once it is True, only the message follows the
            ' [3011] tag.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3011]" & ex.Message)
            End If
        Finally
            ' Closes a recordset left open by any early return, such as the EOF rejections, and
            ' skips one already set to Nothing by a failed query.
            If oRs IsNot Nothing Then
                If oRs.State = ObjectStateEnum.adStateOpen Then oRs.Close()
                oRs = Nothing
            End If
            oEnum = Nothing
            ostrField = Nothing
            ostrValue = Nothing
            strVal = Nothing
            strProfil = Nothing
            strDebNR = Nothing
            strBenefNR = Nothing
            strDebBank = Nothing
            strDebCtry = Nothing
            strCdtCtry = Nothing
            strAcctCurr = Nothing
            strFrCurr = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Renders a value as SQL numeric text or as the keyword NULL. The trimmed text is parsed as a
    ''' Decimal with NumberStyles.Number in the invariant culture, which accepts a sign, thousands
    ''' commas and a point, and is then written back invariantly. Examples: " 42 " gives "42",
    ''' "1,234.50" gives "1234.50", and Nothing, "" or "12a" give "NULL". The output holds only
    ''' digits, a sign and a point, and a NULL comparison matches no row.
    ''' </summary>
    Private Shared Function m_SqlNumericLiteral(ByVal p_objVal As Object) As String
        Dim decVal As Decimal
        If p_objVal IsNot Nothing AndAlso Decimal.TryParse(p_objVal.ToString().Trim(), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, decVal) Then
            Return decVal.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

End Class

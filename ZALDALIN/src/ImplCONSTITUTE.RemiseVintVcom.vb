' Builds payment remittances for two transfer types, 3 and 4, as methods of the partial class
' ImplCONSTITUTE. Both methods get a SQL selection of eligible transactions from m_SetTabEnv. They
' then run the first grouping from m_SetFirstRegroupment, which yields one row per profile and
' issuer, and read that profile's settings through GetValueProfilEx to decide how the subset is
' split. The type 3 method only writes selections and hands them to the second-level grouping
' helpers, while the type 4 method itself opens remittances with m_GetRemiseID, sets each
' transaction to status 6 and writes it to the report file. Both share one ADODB.Command, a
' remittance counter passed by reference, and a batch filter where 0 means transactions with no
' batch.
Imports System.Text
Imports System.Data.SqlClient
Imports ADODB
Imports System.IO

Partial Public Class ImplCONSTITUTE
    Inherits BASE

#Region "Private functions"

    ' Repart 3
    ' Traite une remise vint
    Private Function m_ProcessRemiseVint(ByRef p_oCmd As ADODB.Command, ByRef p_iCompteurRemise As Integer, ByVal p_lngIdBatch As Long, ByRef p_oRptFile As StreamWriter) As Boolean

        ' For type 3 transfers this method only builds the SQL that picks rows for
        ' m_MakeSecondLevelGroupmentVint or m_MakeSecondLevelGroupmentUnitaryVint. sSQL receives
        ' the first-grouping query. sWhere is one builder reused for every selection, and it must
        ' be emptied after each call, or the next query would be appended to the previous one. The
        ' capacities are only initial sizes.
        Dim sSQL As StringBuilder = New System.Text.StringBuilder("", 1024)
        Dim sWhere As StringBuilder = New System.Text.StringBuilder("", 512)
        Dim rsProfil As ADODB.Recordset = Nothing

        ' These strings are overwritten for each row of rsProfil, while sTabEnv keeps the same
        ' text for the whole run.
        Dim sIDProfil, sProfil, sEmetteur, sTabEnv As String

        sTabEnv = ""

        ' Boolean de retour
        m_ProcessRemiseVint = False

        ' On any error the recordset is released in the catch block and the error is reported with
        ' code 11005, so the True assignment at the end is not reached.
        Try
            ' Construit un tableau temporaire contenant ce qui doit etre dans la remise
            sTabEnv = m_SetTabEnv("3", "", p_oCmd, p_lngIdBatch)

            ' Premier regroupment
            m_SetFirstRegroupment("3", sSQL, sTabEnv, p_lngIdBatch)
            ' Chaque sous-ensemble  de transaction va constituer une remise.
            ' Il faut donc faire une boucle sur les sous ensembles
            p_oCmd.CommandText = sSQL.ToString()
            ' The first-grouping query must return the columns IDPROFIL, PROFORMNAME and BANKEMET,
            ' which are read below for each subset.
            rsProfil = p_oCmd.Execute()
            While Not rsProfil.EOF
                ' sIDProfil is written into the SQL without quotes. sProfil is trimmed because it
                ' is the key for the profile settings. sEmetteur is trimmed and has its quotes
                ' doubled before it is written as an N'' literal.
                sIDProfil = rsProfil.Fields("IDPROFIL").Value.ToString()
                sProfil = rsProfil.Fields("PROFORMNAME").Value.ToString().Trim()
                sEmetteur = rsProfil.Fields("BANKEMET").Value.ToString().Trim()

                ' Critére sur le sous-ensemble
                ' D'abord, cas de la constitution unitaire
                Dim sBUnitOrNot As String = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Viunitremittance", "NO")
                ' ensuite, cas d'une remise groupée sur un même compte dans les bénéficiaires métropolitains
                Dim sBMetro As String = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vimetropolitanremittance", "NO")
                ' ensuite, cas d'un traitement à part pour les paiements urgents
                Dim sBUrgent As String = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vimakeunitremittanceifurgentpayment", "NO")

                ' Premier cas : constitution unitaire
                If String.Compare(sBUnitOrNot, "YES") <> 0 Then
                    ' Second cas : remise groupée des bénéficiaires domestiques
                    If String.Compare(sBMetro, "YES") <> 0 Then
                        ' Only the exact value YES switches a setting on, because String.Compare
                        ' is case-sensitive here and each setting defaults to NO. With neither the
                        ' unitary nor the metropolitan setting on, one selection covers the whole
                        ' subset: type 3 transfers of this entity, batch, profile and issuer that
                        ' are listed in TABENV and whose debited account exists in DTSPAYCPTE. The
                        ' selected columns are what the second-level grouping works on.
                        sWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,(")
                        ' sTabEnv is a SQL selection placed as a derived table named TABENV, and
                        ' the join on IDTRSVIR keeps only the transactions it lists.
                        sWhere.Append(sTabEnv)
                        sWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        ' Doubling the quotes keeps an entity name that contains an apostrophe
                        ' inside the string literal.
                        sWhere.Append(Replace(Entity_Name, "'", "''"))
                        sWhere.Append("' and DTSPAYVIR.VIR_TYPE=3 ")
                        ' A batch id of 0 selects transactions attached to no batch, and any other
                        ' value selects that batch only. For example, 0 gives IDBATCH IS NULL and
                        ' 42 gives IDBATCH = 42.
                        If p_lngIdBatch = 0 Then
                            sWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            sWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            sWhere.Append(p_lngIdBatch.ToString())
                        End If
                        sWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        sWhere.Append(sIDProfil)
                        sWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        sWhere.Append(Replace(sEmetteur, "'", "''"))
                        sWhere.Append("' and DTSPAYCPTE.COMPTE = DTSPAYVIR.ACCT_FROM AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")

                        ' Cas du paiement urgent executé dans une remise spécifique
                        If String.Compare(sBUrgent, "YES") = 0 Then
                            ' When urgent payments are set apart, only rows with EXECPRIORIT 0 go
                            ' to the grouped remittances, and rows with EXECPRIORIT 1 are taken by
                            ' the urgent selection further down.
                            sWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If

                        ' Second regroupment
                        m_MakeSecondLevelGroupmentVint(p_oCmd, sProfil, sWhere.ToString(), p_iCompteurRemise, p_oRptFile)

                        ' Emptying the builder here lets the urgent selection below start from a
                        ' clean string.
                        sWhere.Remove(0, sWhere.Length)

                    Else
                        ' Second cas : remise groupée sur un même compte différencée selon domestique ou métro
                        sWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,DTSPAYBENEF,DTSPAYAGENCE,(")
                        ' With metropolitan grouping the subset is split into two selections that
                        ' differ only by the agency and beneficiary condition. Both join
                        ' DTSPAYBENEF by beneficiary name and DTSPAYAGENCE by agency code, and
                        ' each one goes to m_MakeSecondLevelGroupmentVint in its own call.
                        sWhere.Append(sTabEnv)
                        sWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        sWhere.Append(Replace(Entity_Name, "'", "''"))
                        sWhere.Append("' and DTSPAYVIR.VIR_TYPE=3 ")
                        If p_lngIdBatch = 0 Then
                            sWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            sWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            sWhere.Append(p_lngIdBatch.ToString())
                        End If
                        sWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        sWhere.Append(sIDProfil)
                        sWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        sWhere.Append(Replace(sEmetteur, "'", "''"))
                        ' Beneficiaries of an FR agency with a bank outside FR or a non-EUR
                        ' amount. The next query takes the negation of this same condition, so the
                        ' two sets never share a remittance. A row with a NULL country and EUR
                        ' currency is taken by the next query. A row with no matching
                        ' beneficiary or agency matches neither condition.
                        sWhere.Append("' and DTSPAYCPTE.COMPTE=DTSPAYVIR.ACCT_FROM and DTSPAYBENEF.BENEF_NAME=DTSPAYVIR.PAYE and DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and (DTSPAYAGENCE.CODEPAYS='FR' and (DTSPAYBENEF.BENEF_BANK_COUNTRY<>'FR' or  DTSPAYVIR.CURRENCY_AMOUNT<>'EUR')) AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")
                        ' Cas du paiement urgent executé dans une remise spécifique
                        If String.Compare(sBUrgent, "YES") = 0 Then
                            ' The urgent filter has to be added to both halves of the split, so
                            ' that urgent rows are left out of each one.
                            sWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If

                        ' Second regroupment
                        m_MakeSecondLevelGroupmentVint(p_oCmd, sProfil, sWhere.ToString(), p_iCompteurRemise, p_oRptFile)

                        ' Clearing here keeps the text of the first half out of the second
                        ' selection.
                        sWhere.Remove(0, sWhere.Length)

                        sWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,DTSPAYBENEF,DTSPAYAGENCE,(")
                        sWhere.Append(sTabEnv)
                        sWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        sWhere.Append(Replace(Entity_Name, "'", "''"))
                        sWhere.Append("' and DTSPAYVIR.VIR_TYPE=3 ")
                        If p_lngIdBatch = 0 Then
                            sWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            sWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            sWhere.Append(p_lngIdBatch.ToString())
                        End If
                        sWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        sWhere.Append(sIDProfil)
                        sWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        sWhere.Append(Replace(sEmetteur, "'", "''"))
                        ' Traced cases: agency FR, beneficiary bank country NULL and currency USD
                        ' make the inner test true, so NOT rejects the row and it stays with the
                        ' first selection. An agency with country DE makes the inner test false
                        ' whatever the beneficiary is, so the row always lands here.
                        sWhere.Append("' and DTSPAYCPTE.COMPTE=DTSPAYVIR.ACCT_FROM and DTSPAYBENEF.BENEF_NAME=DTSPAYVIR.PAYE and DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and not (DTSPAYAGENCE.CODEPAYS='FR' and (COALESCE(DTSPAYBENEF.BENEF_BANK_COUNTRY,'FR')<>'FR' or  DTSPAYVIR.CURRENCY_AMOUNT<>'EUR')) AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")
                        ' Cas du paiement urgent executé dans une remise spécifique
                        If String.Compare(sBUrgent, "YES") = 0 Then
                            ' The same urgent filter as in the first half.
                            sWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If

                        ' Second regroupment
                        m_MakeSecondLevelGroupmentVint(p_oCmd, sProfil, sWhere.ToString(), p_iCompteurRemise, p_oRptFile)
                        ' Emptied before the optional urgent selection reuses the builder.
                        sWhere.Remove(0, sWhere.Length)

                    End If

                    ' Cas du paiement urgent
                    If String.Compare(sBUrgent, "YES") = 0 Then
                        ' Urgent transactions of the profile, each passed to the unitary grouping.
                        ' This query filters on the profile and on the issuer.
                        sWhere.Append("select DTSPAYVIR.IDTRSVIR from DTSPAYVIR,(")
                        ' The urgent selection has no account join, so an urgent transaction whose
                        ' ACCT_FROM has no DTSPAYCPTE row is still taken, unlike in the grouped
                        ' selections. It runs after either grouped case whenever the urgent
                        ' setting is YES.
                        sWhere.Append(sTabEnv)
                        sWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        sWhere.Append(Replace(Entity_Name, "'", "''"))
                        sWhere.Append("' and DTSPAYVIR.VIR_TYPE=3 ")
                        If p_lngIdBatch = 0 Then
                            sWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            sWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            sWhere.Append(p_lngIdBatch.ToString())
                        End If
                        sWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        sWhere.Append(sIDProfil)
                        sWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        sWhere.Append(Replace(sEmetteur, "'", "''"))
                        ' EXECPRIORIT=1 is the complement of the EXECPRIORIT=0 filter that was
                        ' added to the grouped selections.
                        sWhere.Append("' and DTSPAYVIR.EXECPRIORIT=1 AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")

                        ' Second regroupment
                        m_MakeSecondLevelGroupmentUnitaryVint(p_oCmd, sWhere.ToString(), p_iCompteurRemise, p_oRptFile)

                        ' Emptied so the next profile row starts a fresh selection.
                        sWhere.Remove(0, sWhere.Length)
                    End If
                Else
                    ' Cas de la constitution unitaire
                    sWhere.Append("select DTSPAYVIR.IDTRSVIR from DTSPAYVIR,(")
                    ' Unitary constitution: every transaction of the profile and issuer, with no
                    ' account join, goes to the unitary grouping.
                    sWhere.Append(sTabEnv)
                    ' In the unitary case the metropolitan and urgent settings are read but change
                    ' nothing, because no EXECPRIORIT or country filter is added.
                    sWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                    sWhere.Append(Replace(Entity_Name, "'", "''"))
                    sWhere.Append("' and DTSPAYVIR.VIR_TYPE=3 ")
                    If p_lngIdBatch = 0 Then
                        sWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                    Else
                        sWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                        sWhere.Append(p_lngIdBatch.ToString())
                    End If
                    sWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                    sWhere.Append(sIDProfil)
                    sWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                    sWhere.Append(Replace(sEmetteur, "'", "''"))
                    sWhere.Append("' AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")

                    ' Second regroupment
                    m_MakeSecondLevelGroupmentUnitaryVint(p_oCmd, sWhere.ToString(), p_iCompteurRemise, p_oRptFile)

                    ' Emptied before the next profile row is read.
                    sWhere.Remove(0, sWhere.Length)
                End If

                ' The cursor moves only after every selection of this subset has been handed over,
                ' so the profile values stay valid for all of them.
                rsProfil.MoveNext()
            End While
            ' On this path the recordset is closed directly, while on failure FreeDbContext
            ' releases it in the catch block.
            rsProfil.Close()
            rsProfil = Nothing
            sSQL = Nothing
            sWhere = Nothing

            ' The result is True only once every profile row has been handled.
            m_ProcessRemiseVint = True

        Catch ex As Exception
            sSQL = Nothing
            sWhere = Nothing
            FreeDbContext(rsProfil, Nothing, Nothing, 0)
            ' WriteStackTrace is shared state: only the first reported error carries the stack
            ' trace, wrapped in <!-- -->, and later errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11005]" & ex.Message)
            End If
        End Try

    End Function

    ' Repart 4
    ' Traite une remise vcom
    Private Function m_ProcessRemiseVcom(ByRef p_oCmd As ADODB.Command, ByRef p_iCompteurRemise As Integer, ByVal p_lngIdBatch As Long, ByRef p_oRptFile As StreamWriter) As Boolean

        ' For type 4 transfers this method does the whole grouping itself. sSQL holds the first
        ' grouping, sWhere the detail selection, sGroup the ORDER BY list built from the profile
        ' settings, and sUpdate each status update. Each builder is emptied right after its text
        ' is used.
        Dim sSQL As StringBuilder = New System.Text.StringBuilder("", 1024)
        Dim sWhere As StringBuilder = New System.Text.StringBuilder("", 512)
        Dim sGroup As StringBuilder = New System.Text.StringBuilder("", 512)
        Dim sUpdate As StringBuilder = New System.Text.StringBuilder("", 2048)
        ' rsProfil walks the profile and issuer subsets, and for each subset rsVirements walks its
        ' transactions.
        Dim rsProfil As ADODB.Recordset = Nothing
        Dim rsVirements As ADODB.Recordset = Nothing
        Dim sIDProfil As String
        Dim sProfil As String
        Dim sEmetteur As String
        Dim sTabEnv As String = ""
        ' Critères de regroupement du profil
        Dim sSameAgency As String
        ' These eight criteria are read again for each profile. A criterion can split remittances
        ' only when its value is exactly YES.
        Dim sSameApplicant As String
        Dim sSamePayor As String
        Dim sSameAccount As String
        Dim sSameValueDate As String
        Dim sSameExecDate As String
        Dim sSameCurrency As String
        Dim sSameIndPayment As String
        ' Valeurs de la remise en cours
        Dim sLastCodeAgence As String
        ' The sLast values describe the remittance currently open, and a transaction joins it only
        ' if every compared value matches.
        Dim sLastDonOrdre As String
        Dim sLastPayeur As String
        Dim sLastCompte As String
        Dim sLastDateVal As String
        Dim sLastDateEx As String
        Dim sLastCodeDevise As String
        Dim sLastIndPaiement As String
        ' Valeurs du virement courant
        Dim sOutputCodeAgence As String
        ' The sOutput values hold the current transaction. For a criterion that is off, both its
        ' sOutput and its sLast value are set to empty, so that criterion never differs.
        Dim sOutputDonOrdre As String
        Dim sOutputPayeur As String
        Dim sOutputCompte As String
        Dim sOutputDateVal As String
        Dim sOutputDateEx As String
        Dim sOutputCodeDevise As String
        Dim sOutputIndPaiement As String
        Dim sOutputIdTrsVir As String
        ' Starts True so the first transaction read opens a remittance. It is set True again for
        ' each profile and False after each opening.
        Dim bChangeRemise As Boolean = True
        ' The remittance id stays set from one transaction to the next and is written into
        ' IDREMISE until a new remittance is opened.
        Dim sOutputIdRemise As String = ""

        ' Boolean de retour
        m_ProcessRemiseVcom = False

        ' Errors are reported with code 11006, and the True assignment at the end is then not
        ' reached.
        Try
            ' Construit un tableau temporaire contenant ce qui doit etre dans la remise
            sTabEnv = m_SetTabEnv("4", "", p_oCmd, p_lngIdBatch)

            ' Premier regroupment
            m_SetFirstRegroupment("4", sSQL, sTabEnv, p_lngIdBatch)

            ' Chaque sous-ensemble de transaction va constituer une remise.
            ' Il faut donc faire une boucle sur les sous ensembles.
            p_oCmd.CommandText = sSQL.ToString()
            ' Each row is one subset keyed by profile and issuer, as in the type 3 method.
            rsProfil = p_oCmd.Execute()

            While Not rsProfil.EOF
                sIDProfil = rsProfil.Fields("IDPROFIL").Value.ToString()
                sProfil = rsProfil.Fields("PROFORMNAME").Value.ToString().Trim()
                sEmetteur = rsProfil.Fields("BANKEMET").Value.ToString().Trim()


                ' Vcunitremittance chooses between the grouped branch and one remittance per
                ' transaction. The eight criteria are used only in the grouped branch.
                Dim sUnitOrNot As String = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcunitremittance", "NO")

                sSameAgency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsameagencyfordebitedaccount", "NO")
                sSameApplicant = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsameapplicant", "NO")
                sSamePayor = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsamepayor", "NO")
                sSameAccount = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsamedebitedaccount", "NO")
                sSameValueDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsamevaluedate", "NO")
                sSameExecDate = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsameexecutiondate", "NO")
                sSameCurrency = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsamecurrency", "NO")
                sSameIndPayment = MyBase.GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Vcsameindpayment", "NO")

                If String.Compare(sUnitOrNot, "YES") <> 0 Then
                    ' Each profile starts with a change requested and empty last values. This
                    ' forces a new remittance on the subset's first transaction, so two profiles
                    ' never share one.
                    bChangeRemise = True
                    sLastCodeAgence = ""
                    sLastDonOrdre = ""
                    sLastPayeur = ""
                    sLastCompte = ""
                    sLastDateVal = ""
                    sLastDateEx = ""
                    sLastCodeDevise = ""
                    sLastIndPaiement = ""

                    ' Filtre
                    sWhere.Append("select VIR.IDTRSVIR,CPTE.CODEAGENCE,VIR.DONORDRE,VIR.PAYEUR,VIR.ACCT_FROM,VIR.OP_DATE,VIR.VAL_DATE,VIR.CURRENCY_AMOUNT,VIR.INDIC_PAIEMENT from VIR,CPTE,(")
                    ' This selection joins CPTE on ACCT_FROM, both to read CODEAGENCE and to keep
                    ' only transactions whose debited account is in CPTE. The unitary selection
                    ' has no such join.
                    sWhere.Append(sTabEnv)
                    sWhere.Append(") TABENV  where VIR.VPNAME='")
                    sWhere.Append(Replace(Entity_Name, "'", "''"))
                    sWhere.Append("' and VIR.VIR_TYPE=4 ")
                    If p_lngIdBatch = 0 Then
                        sWhere.Append(" and VIR.IDBATCH IS NULL ")
                    Else
                        sWhere.Append(" and VIR.IDBATCH = ")
                        sWhere.Append(p_lngIdBatch.ToString())
                    End If
                    sWhere.Append(" and VIR.IDPROFIL=")
                    sWhere.Append(sIDProfil)
                    sWhere.Append(" and CPTE.COMPTE=VIR.ACCT_FROM and VIR.BANKEMET=N'")
                    sWhere.Append(Replace(sEmetteur, "'", "''"))
                    sWhere.Append("' AND VIR.IDTRSVIR = TABENV.IDTRSVIR")
                    ' Préciser les ordres
                    If sSameAgency = "YES" Then
                        ' The sort keys follow a fixed order: agency, applicant, payor, account,
                        ' execution date, value date, currency and payment indicator. Sorting
                        ' matters because a remittance closes as soon as one enabled value differs
                        ' from the previous row, so without ORDER BY, equal rows that are not
                        ' adjacent would open separate remittances.
                        sGroup.Append("CPTE.CODEAGENCE")
                    End If
                    If sSameApplicant = "YES" Then
                        ' A comma is added only when a key is already present, so the list never
                        ' starts with one.
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.DONORDRE")
                    End If
                    If sSamePayor = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.PAYEUR")
                    End If
                    If sSameAccount = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.ACCT_FROM")
                    End If
                    If sSameExecDate = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.OP_DATE")
                    End If
                    If sSameValueDate = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.VAL_DATE")
                    End If
                    If sSameCurrency = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.CURRENCY_AMOUNT")
                    End If
                    If sSameIndPayment = "YES" Then
                        If sGroup.Length > 0 Then sGroup.Append(",")
                        sGroup.Append("VIR.INDIC_PAIEMENT")
                    End If

                    ' With no criterion set, no ORDER BY is added and all compared values stay
                    ' empty, so the whole subset goes into a single remittance. For example, three
                    ' transactions give one remittance and the counter rises by 1.
                    If sGroup.Length <> 0 Then
                        sWhere.Append(" order by ")
                        sWhere.Append(sGroup.ToString())
                        sGroup.Remove(0, sGroup.Length)
                    End If

                    ' Chercher les details
                    p_oCmd.CommandText = sWhere.ToString()
                    ' CommandText already holds its own string, so the builder can be emptied
                    ' before Execute.
                    sWhere.Remove(0, sWhere.Length)

                    rsVirements = p_oCmd.Execute()
                    While Not rsVirements.EOF
                        sOutputIdTrsVir = rsVirements.Fields("IDTRSVIR").Value.ToString()
                        If String.Compare(sSameAgency, "YES") = 0 Then
                            ' A Value of Nothing becomes an empty string, and any other value
                            ' becomes trimmed text. The two dates below are converted without
                            ' trimming.
                            If rsVirements.Fields("CODEAGENCE").Value Is Nothing Then
                                sOutputCodeAgence = ""
                            Else
                                sOutputCodeAgence = rsVirements.Fields("CODEAGENCE").Value.ToString().Trim()
                            End If
                        Else
                            ' Clearing the last value together with the current one keeps a
                            ' disabled criterion from ever triggering a change.
                            sOutputCodeAgence = ""
                            sLastCodeAgence = ""
                        End If
                        If String.Compare(sSameApplicant, "YES") = 0 Then
                            If rsVirements.Fields("DONORDRE").Value Is Nothing Then
                                sOutputDonOrdre = ""
                            Else
                                sOutputDonOrdre = rsVirements.Fields("DONORDRE").Value.ToString().Trim()
                            End If
                        Else
                            sOutputDonOrdre = ""
                            sLastDonOrdre = ""
                        End If
                        If String.Compare(sSamePayor, "YES") = 0 Then
                            If rsVirements.Fields("PAYEUR").Value Is Nothing Then
                                sOutputPayeur = ""
                            Else
                                sOutputPayeur = rsVirements.Fields("PAYEUR").Value.ToString().Trim()
                            End If
                        Else
                            sOutputPayeur = ""
                            sLastPayeur = ""
                        End If
                        If String.Compare(sSameAccount, "YES") = 0 Then
                            If rsVirements.Fields("ACCT_FROM").Value Is Nothing Then
                                sOutputCompte = ""
                            Else
                                sOutputCompte = rsVirements.Fields("ACCT_FROM").Value.ToString().Trim()
                            End If
                        Else
                            sOutputCompte = ""
                            sLastCompte = ""
                        End If
                        If String.Compare(sSameExecDate, "YES") = 0 Then
                            If rsVirements.Fields("OP_DATE").Value Is Nothing Then
                                sOutputDateEx = ""
                            Else
                                sOutputDateEx = rsVirements.Fields("OP_DATE").Value.ToString()
                            End If
                        Else
                            sOutputDateEx = ""
                            sLastDateEx = ""
                        End If
                        If String.Compare(sSameValueDate, "YES") = 0 Then
                            If rsVirements.Fields("VAL_DATE").Value Is Nothing Then
                                sOutputDateVal = ""
                            Else
                                sOutputDateVal = rsVirements.Fields("VAL_DATE").Value.ToString()
                            End If
                        Else
                            sOutputDateVal = ""
                            sLastDateVal = ""
                        End If
                        If String.Compare(sSameCurrency, "YES") = 0 Then
                            If rsVirements.Fields("CURRENCY_AMOUNT").Value Is Nothing Then
                                sOutputCodeDevise = ""
                            Else
                                sOutputCodeDevise = rsVirements.Fields("CURRENCY_AMOUNT").Value.ToString().Trim()
                            End If
                        Else
                            sOutputCodeDevise = ""
                            sLastCodeDevise = ""
                        End If
                        If String.Compare(sSameIndPayment, "YES") = 0 Then
                            If rsVirements.Fields("INDIC_PAIEMENT").Value Is Nothing Then
                                sOutputIndPaiement = ""
                            Else
                                sOutputIndPaiement = rsVirements.Fields("INDIC_PAIEMENT").Value.ToString().Trim()
                            End If
                        Else
                            sOutputIndPaiement = ""
                            sLastIndPaiement = ""
                        End If
                        ' Changement de remise si un critère diffère
                        If sOutputCodeAgence <> sLastCodeAgence OrElse sOutputDonOrdre <> sLastDonOrdre OrElse
                            sOutputPayeur <> sLastPayeur OrElse sOutputCompte <> sLastCompte OrElse
                            sOutputDateVal <> sLastDateVal OrElse sOutputDateEx <> sLastDateEx OrElse
                            sOutputCodeDevise <> sLastCodeDevise OrElse
                            sOutputIndPaiement <> sLastIndPaiement Then
                            ' Worked example with agency and currency on and rows sorted (A1,EUR),
                            ' (A1,EUR), (A1,USD), (A2,EUR). The first row opens R1 because the
                            ' flag starts True, and the second joins R1. The third differs by
                            ' currency and opens R2, and the fourth differs by agency and opens
                            ' R3. The counter grows by 3.
                            bChangeRemise = True
                        End If

                        ' This row's values are already copied into local strings, so moving the
                        ' cursor before the update does not change what is written.
                        rsVirements.MoveNext()

                        If bChangeRemise Then
                            ' sOutputIdRemise, passed here with type 4 and 2, is the id that this
                            ' update and the following ones write as IDREMISE.
                            m_GetRemiseID(p_oCmd, sOutputIdRemise, "4", "2", "", "", "")
                            bChangeRemise = False

                            ' The open remittance now takes the current values, and the next
                            ' transaction is compared against them.
                            sLastCodeAgence = sOutputCodeAgence
                            sLastDonOrdre = sOutputDonOrdre
                            sLastPayeur = sOutputPayeur
                            sLastCompte = sOutputCompte
                            sLastDateVal = sOutputDateVal
                            sLastDateEx = sOutputDateEx
                            sLastCodeDevise = sOutputCodeDevise
                            sLastIndPaiement = sOutputIndPaiement

                            ' p_iCompteurRemise is passed by reference, so the caller sees how
                            ' many remittances were opened across all profiles and calls.
                            p_iCompteurRemise = p_iCompteurRemise + 1
                        End If

                        ' The transaction gets status 6, the current time through the ODBC now()
                        ' function, the remittance id and the user names with their quotes
                        ' doubled. The WHERE clause repeats the entity and type 4, so only this
                        ' entity's row with that id is changed.
                        sUpdate.Append("update VIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                        sUpdate.Append(sOutputIdRemise)
                        sUpdate.Append(",STATUS_VUNAME='")
                        sUpdate.Append(Replace(User_Name, "'", "''"))
                        sUpdate.Append("',STATUS_FULLVUNAME=N'")
                        sUpdate.Append(FullUser_Name.Replace("'", "''"))
                        sUpdate.Append("' where VPNAME='")
                        sUpdate.Append(Replace(Entity_Name, "'", "''"))
                        sUpdate.Append("' and VIR_TYPE=4 and IDTRSVIR=")
                        sUpdate.Append(sOutputIdTrsVir)
                        p_oCmd.CommandText = sUpdate.ToString()
                        sUpdate.Remove(0, sUpdate.Length)
                        p_oCmd.Execute()
                        ' The same status 6 is also recorded through UpdateTableStatus against
                        ' DTSPAYSTATUS_VIR, together with the user names.
                        MyBase.UpdateTableStatus(p_oCmd, sOutputIdTrsVir, "6", User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")

                        'Ecriture dans le fichier log rapport
                        m_DisplayListe("vcom", p_oCmd, sOutputIdTrsVir, p_oRptFile)

                    End While
                    ' Closed before the next profile, because rsVirements is opened again for each
                    ' subset.
                    rsVirements.Close()
                    rsVirements = Nothing

                Else
                    ' Cas d'une remise vcom unitaire
                    sWhere.Append("select VIR.IDTRSVIR from VIR,(")
                    ' Unitary branch: there is no CPTE join and no sort, and each transaction gets
                    ' its own remittance.
                    sWhere.Append(sTabEnv)
                    sWhere.Append(") TABENV  where VIR.VPNAME='")
                    sWhere.Append(Replace(Entity_Name, "'", "''"))
                    sWhere.Append("' and VIR.VIR_TYPE=4 ")
                    If p_lngIdBatch = 0 Then
                        sWhere.Append(" and VIR.IDBATCH IS NULL ")
                    Else
                        sWhere.Append(" and VIR.IDBATCH = ")
                        sWhere.Append(p_lngIdBatch.ToString())
                    End If
                    sWhere.Append(" and VIR.IDPROFIL=")
                    sWhere.Append(sIDProfil)
                    sWhere.Append(" and VIR.BANKEMET=N'")
                    sWhere.Append(Replace(sEmetteur, "'", "''"))
                    ' Ajout des tables temporaires
                    sWhere.Append("' AND VIR.IDTRSVIR = TABENV.IDTRSVIR")
                    p_oCmd.CommandText = sWhere.ToString()
                    sWhere.Remove(0, sWhere.Length)
                    rsVirements = p_oCmd.Execute()
                    While Not rsVirements.EOF

                        sOutputIdTrsVir = rsVirements.Fields("IDTRSVIR").Value.ToString()

                        ' A new remittance is opened for every transaction, so a subset of 5
                        ' transactions opens 5 remittances and raises the counter by 5.
                        m_GetRemiseID(p_oCmd, sOutputIdRemise, "4", "2", "", "", "")
                        p_iCompteurRemise = p_iCompteurRemise + 1

                        sUpdate.Append("update VIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                        sUpdate.Append(sOutputIdRemise)
                        sUpdate.Append(",STATUS_VUNAME='")
                        sUpdate.Append(Replace(User_Name, "'", "''"))
                        sUpdate.Append("',STATUS_FULLVUNAME=N'")
                        sUpdate.Append(FullUser_Name.Replace("'", "''"))
                        sUpdate.Append("' where VPNAME='")
                        sUpdate.Append(Replace(Entity_Name, "'", "''"))
                        sUpdate.Append("' and VIR_TYPE=4 and IDTRSVIR=")
                        sUpdate.Append(sOutputIdTrsVir)
                        p_oCmd.CommandText = sUpdate.ToString()
                        sUpdate.Remove(0, sUpdate.Length)
                        p_oCmd.Execute()
                        MyBase.UpdateTableStatus(p_oCmd, sOutputIdTrsVir, "6", User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")

                        'Ecriture dans le fichier log rapport
                        m_DisplayListe("vcom", p_oCmd, sOutputIdTrsVir, p_oRptFile)

                        ' Here the cursor moves at the end of the loop, after the update and the
                        ' report line.
                        rsVirements.MoveNext()
                    End While
                    rsVirements.Close()
                    rsVirements = Nothing
                End If
                rsProfil.MoveNext()
            End While

            ' On this path the recordset is closed directly, while the catch block releases it
            ' through FreeDbContext instead.
            rsProfil.Close()
            rsProfil = Nothing
            sSQL = Nothing
            sWhere = Nothing
            sUpdate = Nothing
            sGroup = Nothing

            ' The result is True only once every subset and every transaction have been processed.
            m_ProcessRemiseVcom = True
        Catch ex As Exception
            sSQL = Nothing
            sWhere = Nothing
            sUpdate = Nothing
            sGroup = Nothing
            FreeDbContext(rsProfil, Nothing, Nothing, 0)
            ' Both recordsets are passed to FreeDbContext because the error may come while either
            ' of them is open.
            FreeDbContext(rsVirements, Nothing, Nothing, 0)
            ' This uses the same shared WriteStackTrace flag as the type 3 method, so only the
            ' first error of either method carries the stack trace.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11006]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[11006]" & ex.Message)
            End If
        End Try

    End Function


#End Region

End Class

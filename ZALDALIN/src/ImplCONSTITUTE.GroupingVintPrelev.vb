' Groups the Vint operations (VIR_TYPE=3) and the Prelev operations (VIR_TYPE=6) of DTSPAYVIR into
' remittances. The two grouped routines read YES/NO flags from a named profile, append an ORDER BY
' on the enabled columns to the select they are given, and walk the sorted rows. Each time any
' enabled key differs from the previous row's, they call m_GetRemiseID to open a new remittance.
' Every row is then set to STATUS=6 with the current remittance ID, recorded through
' UpdateTableStatus and written to the report by m_DisplayListe, while the caller's ByRef counter
' grows by one per remittance opened. The unitary routine skips the profile and opens one
' remittance per row.
Imports ADODB
Imports System.Text
Imports System.IO

Partial Public Class ImplCONSTITUTE
    Inherits BASE

#Region "Fonctions specifiques ï¿½ RALMEFEN"
    ''' <summary>
    ''' Groups Vint rows into remittances using up to ten profile-driven criteria.
    ''' p_strSqlSortRemise must be a select that can take a trailing ORDER BY and must return
    ''' IDTRSVIR plus every column whose flag is YES, because each value is read by column name. A
    ''' missing column makes Fields() throw, which ends in error 11017. If CODEAGENCE is enabled,
    ''' the select must also expose DTSPAYCPTE.CODEAGENCE, since that is what the ORDER BY names.
    ''' </summary>
    Private Sub m_MakeSecondLevelGroupmentVint(ByRef p_oCmd As ADODB.Command, _
                                                ByVal p_strProfilName As String, _
                                                ByVal p_strSqlSortRemise As String, _
                                                ByRef p_iCompteurRemise As Integer, _
                                                ByRef p_oRptFile As System.IO.StreamWriter)
        ' The flag variables hold the raw profile strings. Only the exact text "YES" enables a
        ' criterion: String.Compare with two arguments is case-sensitive, so "yes" or "Yes" leaves
        ' it off.
        Dim l_strAgenceDO As String
        Dim l_strDonneurOrdre As String
        Dim l_strPayeur As String
        Dim l_strCompteDebite As String
        Dim l_strDateExecution As String
        Dim l_strDateValeur As String
        Dim l_strDevisePaie As String
        ' Unlike the other profile values, this one is not a grouping flag. It is a value passed
        ' to m_GetRemiseID for every remittance this method creates.
        Dim l_strTypeDebit As String
        Dim l_strRtgs As String
        Dim l_strPriorite As String
        Dim l_strImputFrais As String
        ' Collects the comma-separated ORDER BY column list. The order of the appends below sets
        ' the sort precedence.
        Dim l_strSqlGroupAgencyDO As New System.Text.StringBuilder("", 512)
        Dim l_strSqlToExecute As New System.Text.StringBuilder("", 2048)
        Dim l_oRs As Recordset = Nothing
        ' The Anc* variables keep the key values of the row that opened the current remittance.
        ' Each current row is compared against them.
        Dim l_strAncAgenceDO As String
        Dim l_strAncDonneurOrdre As String
        Dim l_strAncPayeur As String
        Dim l_strAncCompteDebit As String
        Dim l_strAncDateExecution As String
        Dim l_strAncDateValeur As String
        Dim l_strAncDevisePaie As String
        Dim l_strAncRtgs As String
        Dim l_strAncPriorite As String
        Dim l_strAncImputFrais As String
        ' The Code* variables hold the current row's key values. A disabled criterion is always
        ' "", so it can never trigger a change.
        Dim l_strCodeagence As String
        Dim l_strCodeDonorder As String
        Dim l_strCodePayeur As String
        Dim l_strCodeCompteDebite As String
        Dim l_strCodeDateValeur As String
        Dim l_strCodeDateExecution As String
        Dim l_strCodeDevisePaie As String
        Dim l_strCodePriorite As String
        Dim l_strCodeRtgs As String
        Dim l_strCodeImputFrais As String
        ' Starts True so the very first row opens a remittance even when no criterion is enabled.
        ' With every flag off, all keys stay "" and every row lands in that single remittance.
        Dim l_bChangementCritere As Boolean = True
        ' Carries the current remittance ID. It is passed to m_GetRemiseID, and its value is
        ' written into IDREMISE for every row until the next key change.
        Dim l_strIdRemise As String = ""

        Try
            ' Previous keys start empty to match the "" used for disabled or empty columns.
            l_strAncAgenceDO = "" : l_strAncDonneurOrdre = "" : l_strAncPayeur = ""
            l_strAncCompteDebit = "" : l_strAncDateExecution = "" : l_strAncDateValeur = ""
            l_strAncDevisePaie = ""
            l_strAncRtgs = "" : l_strAncPriorite = "" : l_strAncImputFrais = ""

            'Lire le profil associï¿½ ï¿½ la remise par dï¿½faut ou non
            l_strAgenceDO = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visameagencyfordebitedaccount", "NO")
            l_strDonneurOrdre = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visameapplicant", "NO")
            l_strPayeur = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamepayor", "NO")
            l_strCompteDebite = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamedebitedaccount", "NO")
            l_strDateExecution = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visameexecutiondate", "NO")
            l_strDateValeur = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamevaluedate", "NO")
            l_strDevisePaie = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamecurrency", "NO")
            l_strTypeDebit = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Videbittype", "NO")
            l_strRtgs = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamertgs", "NO")
            ' Si le type de dï¿½bit n'est pas 0, 1 ou 2
            If l_strTypeDebit <> "0" _
                      AndAlso l_strTypeDebit <> "1" _
                      AndAlso l_strTypeDebit <> "2" Then l_strTypeDebit = "1"
            l_strPriorite = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamepriority", "NO")
            l_strImputFrais = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "Visamefeesimputation", "NO")

            'Rï¿½cupï¿½rer les donnï¿½es ï¿½ regrouper
            If String.Compare(l_strAgenceDO, "YES") = 0 Then
                l_strSqlGroupAgencyDO.Append("DTSPAYCPTE.CODEAGENCE")
            End If
            If String.Compare(l_strDonneurOrdre, "YES") = 0 Then
                ' A comma is added only when a column is already present, so the list never starts
                ' with a separator.
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.DONORDRE")
            End If
            If String.Compare(l_strPayeur, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.PAYEUR")
            End If
            If String.Compare(l_strCompteDebite, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.ACCT_FROM")
            End If
            If String.Compare(l_strDateExecution, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.OP_DATE")
            End If
            If String.Compare(l_strDateValeur, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.VAL_DATE")
            End If
            If String.Compare(l_strDevisePaie, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.CURRENCY_AMOUNT")
            End If
            If String.Compare(l_strRtgs, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.EXECRTGS")
            End If
            If String.Compare(l_strPriorite, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.EXECPRIORIT")
            End If
            If String.Compare(l_strImputFrais, "YES") = 0 Then
                If l_strSqlGroupAgencyDO.Length > 0 Then l_strSqlGroupAgencyDO.Append(",")
                l_strSqlGroupAgencyDO.Append("DTSPAYVIR.IMP_FRAIS")
            End If
            ' Reconstituer le SQL
            l_strSqlToExecute.Append(p_strSqlSortRemise)
            ' With no criterion enabled, no ORDER BY is added and the rows keep the select's own
            ' order. This is harmless because they all share one remittance anyway.
            If l_strSqlGroupAgencyDO.Length <> 0 Then
                l_strSqlToExecute.Append(" order by ")
                l_strSqlToExecute.Append(l_strSqlGroupAgencyDO.ToString)
            End If
            ' The builder is emptied right after use so that it can be reused for each per-row
            ' UPDATE inside the loop.
            p_oCmd.CommandText = l_strSqlToExecute.ToString
            l_strSqlToExecute.Remove(0, l_strSqlToExecute.Length)

            ' The recordset is read forward only; each row is handled once.
            l_oRs = p_oCmd.Execute
            While Not l_oRs.EOF
                'Rï¿½cupï¿½ration des donnï¿½es ï¿½ regrouper
                Dim l_strIDTRSVIR As String = l_oRs.Fields("IDTRSVIR").Value.ToString	'	ID technique

                ' An enabled criterion reads the trimmed column value. A database null arrives as
                ' DBNull, whose ToString is "", so null and empty strings group together. A
                ' disabled criterion forces both current and previous values to "".
                If String.Compare(l_strAgenceDO, "YES") = 0 Then
                    If l_oRs.Fields("CODEAGENCE").Value Is Nothing _
                    Then l_strCodeagence = "" Else l_strCodeagence = l_oRs.Fields("CODEAGENCE").Value.ToString.Trim()
                Else
                    l_strCodeagence = ""
                    l_strAncAgenceDO = ""
                End If
                If String.Compare(l_strDonneurOrdre, "YES") = 0 Then
                    If l_oRs.Fields("DONORDRE").Value Is Nothing _
                    Then l_strCodeDonorder = "" Else l_strCodeDonorder = l_oRs.Fields("DONORDRE").Value.ToString.Trim()
                Else
                    l_strCodeDonorder = ""
                    l_strAncDonneurOrdre = ""
                End If
                If String.Compare(l_strPayeur, "YES") = 0 Then
                    If l_oRs.Fields("PAYEUR").Value Is Nothing _
                    Then l_strCodePayeur = "" Else l_strCodePayeur = l_oRs.Fields("PAYEUR").Value.ToString.Trim()
                Else
                    l_strCodePayeur = ""
                    l_strAncPayeur = ""
                End If
                If String.Compare(l_strCompteDebite, "YES") = 0 Then
                    If l_oRs.Fields("ACCT_FROM").Value Is Nothing _
                    Then l_strCodeCompteDebite = "" Else l_strCodeCompteDebite = l_oRs.Fields("ACCT_FROM").Value.ToString.Trim()
                Else
                    l_strCodeCompteDebite = ""
                    l_strAncCompteDebit = ""
                End If
                ' Dates are not trimmed; they are compared in their ToString form, so two values
                ' differing only in their time part count as different keys.
                If String.Compare(l_strDateValeur, "YES") = 0 Then
                    If l_oRs.Fields("VAL_DATE").Value Is Nothing _
                    Then l_strCodeDateValeur = "" Else l_strCodeDateValeur = l_oRs.Fields("VAL_DATE").Value.ToString()
                Else
                    l_strCodeDateValeur = ""
                    l_strAncDateValeur = ""
                End If
                If String.Compare(l_strDateExecution, "YES") = 0 Then
                    If l_oRs.Fields("OP_DATE").Value Is Nothing _
                    Then l_strCodeDateExecution = "" Else l_strCodeDateExecution = l_oRs.Fields("OP_DATE").Value.ToString()
                Else
                    l_strCodeDateExecution = ""
                    l_strAncDateExecution = ""
                End If
                If String.Compare(l_strDevisePaie, "YES") = 0 Then
                    If l_oRs.Fields("CURRENCY_AMOUNT").Value Is Nothing _
                    Then l_strCodeDevisePaie = "" Else l_strCodeDevisePaie = l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString.Trim()
                Else
                    l_strCodeDevisePaie = ""
                    l_strAncDevisePaie = ""
                End If
                If String.Compare(l_strRtgs, "YES") = 0 Then
                    If l_oRs.Fields("EXECRTGS").Value Is Nothing _
                    Then l_strCodeRtgs = "" Else l_strCodeRtgs = l_oRs.Fields("EXECRTGS").Value.ToString.Trim()
                Else
                    l_strCodeRtgs = ""
                    l_strAncRtgs = ""
                End If
                If String.Compare(l_strPriorite, "YES") = 0 Then
                    If l_oRs.Fields("EXECPRIORIT").Value Is Nothing _
                    Then l_strCodePriorite = "" Else l_strCodePriorite = l_oRs.Fields("EXECPRIORIT").Value.ToString()
                Else
                    l_strCodePriorite = ""
                    l_strAncPriorite = ""
                End If
                If String.Compare(l_strImputFrais, "YES") = 0 Then
                    If l_oRs.Fields("IMP_FRAIS").Value Is Nothing _
                    Then l_strCodeImputFrais = "" Else l_strCodeImputFrais = l_oRs.Fields("IMP_FRAIS").Value.ToString.Trim()
                Else
                    l_strCodeImputFrais = ""
                    l_strAncImputFrais = ""
                End If
                'Dï¿½tecter un changement de critï¿½re de regroupement
                ' on redï¿½finit le changement de critï¿½re par defaut.
                If l_strCodeagence <> l_strAncAgenceDO _
                      OrElse l_strCodeDonorder <> l_strAncDonneurOrdre _
                      OrElse l_strCodePayeur <> l_strAncPayeur _
                      OrElse l_strCodeCompteDebite <> l_strAncCompteDebit _
                      OrElse l_strCodeDateValeur <> l_strAncDateValeur _
                      OrElse l_strCodeDateExecution <> l_strAncDateExecution _
                      OrElse l_strCodeDevisePaie <> l_strAncDevisePaie _
                      OrElse l_strCodePriorite <> l_strAncPriorite _
                      OrElse l_strCodeRtgs <> l_strAncRtgs _
                      OrElse l_strCodeImputFrais <> l_strAncImputFrais Then
                    l_bChangementCritere = True
                End If
                ' Advancing here is harmless because every value used below was already copied
                ' into locals. The loop's EOF test sees the move on its next pass.
                l_oRs.MoveNext()
                If l_bChangementCritere = True Then
                    'Crï¿½ation de la nouvelle remise
                    m_GetRemiseID(p_oCmd, l_strIdRemise, "3", "2", _
                    l_strTypeDebit, "0", "0")

                    ' Clearing the flag and saving the keys means the following rows join this
                    ' remittance until one of their keys differs.
                    l_bChangementCritere = False
                    'Sauvegarde de la nouvelle valeur du critere courant
                    l_strAncAgenceDO = l_strCodeagence
                    l_strAncDonneurOrdre = l_strCodeDonorder
                    l_strAncPayeur = l_strCodePayeur
                    l_strAncCompteDebit = l_strCodeCompteDebite
                    l_strAncDateValeur = l_strCodeDateValeur
                    l_strAncDateExecution = l_strCodeDateExecution
                    l_strAncDevisePaie = l_strCodeDevisePaie
                    l_strAncPriorite = l_strCodePriorite
                    l_strAncRtgs = l_strCodeRtgs
                    l_strAncImputFrais = l_strCodeImputFrais
                    ' The counter is ByRef and never reset here, so it accumulates across calls
                    ' made by the same caller.
                    p_iCompteurRemise = p_iCompteurRemise + 1

                End If
                ' Moves the row to STATUS=6 and ties it to the current remittance. Text values
                ' have their single quotes doubled to stay valid literals, while IDREMISE and
                ' IDTRSVIR are inserted unquoted as numbers.
                l_strSqlToExecute.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                l_strSqlToExecute.Append(l_strIdRemise)
                l_strSqlToExecute.Append(",STATUS_VUNAME='")
                ' A Nothing user name is written as an empty string. The N prefix on the next
                ' literal keeps the full name as Unicode text.
                l_strSqlToExecute.Append(If(User_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("',STATUS_FULLVUNAME=N'")
                l_strSqlToExecute.Append(FullUser_Name.Replace("'", "''"))
                ' The VPNAME and VIR_TYPE conditions limit the update to the current entity's Vint
                ' rows, even though IDTRSVIR is also given.
                l_strSqlToExecute.Append("' where VPNAME='")
                l_strSqlToExecute.Append(If(Entity_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("' and  VIR_TYPE=3 and IDTRSVIR=")
                l_strSqlToExecute.Append(l_strIDTRSVIR)
                p_oCmd.CommandText = l_strSqlToExecute.ToString
                l_strSqlToExecute.Remove(0, l_strSqlToExecute.Length)
                'Mise ï¿½ jour de la table de mouvement de l'opï¿½ration
                p_oCmd.Execute()
                ' Records the same status 6 for this operation in the DTSPAYSTATUS_VIR movement
                ' table, using the same user names as the UPDATE.
                UpdateTableStatus(p_oCmd, _
                                l_strIDTRSVIR, "6", _
                                User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")

                ' Writes this operation to the report file under the "vint" kind, after its status
                ' and remittance are set.
                m_DisplayListe("vint", p_oCmd, l_strIDTRSVIR, p_oRptFile)
            End While
            ' Closing the recordset ends the pass. The caller's command object is left open for
            ' its owner.
            l_oRs.Close()
            l_oRs = Nothing
            l_strSqlGroupAgencyDO = Nothing
            l_strSqlToExecute = Nothing
        Catch L_Err As Exception
            l_strSqlGroupAgencyDO = Nothing
            l_strSqlToExecute = Nothing
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11017]" & L_Err.Message & "<!--" & L_Err.StackTrace & "-->")
            Else
                RaiseComException("[11017]" & L_Err.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Gives every Vint row its own remittance without reading any profile. The debit type is fixed
    ''' at "1", and rows are taken in the select's own order because no ORDER BY is appended.
    ''' </summary>
    Private Sub m_MakeSecondLevelGroupmentUnitaryVint(ByRef p_oCmd As ADODB.Command, _
                                                   ByVal p_strSqlSortRemise As String, _
                                                   ByRef p_iCompteurRemise As Integer, _
                                                   ByRef p_oRptFile As System.IO.StreamWriter)
        Dim l_oRs As Recordset = Nothing
        Dim l_strSqlToExecute As New System.Text.StringBuilder("", 1024)
        Try
            Dim l_strIDTRSVIR As String
            Dim l_strIdRemise As String = ""

            ' Reconstituer le SQL
            p_oCmd.CommandText = p_strSqlSortRemise
            l_oRs = p_oCmd.Execute
            While Not l_oRs.EOF
                l_strIDTRSVIR = l_oRs.Fields("IDTRSVIR").Value.ToString	'	ID technique

                'Crï¿½ation de la nouvelle remise
                m_GetRemiseID(p_oCmd, l_strIdRemise, "3", "2", _
                "1", "0", "0")
                p_iCompteurRemise = p_iCompteurRemise + 1
                ' Same status update as the grouped Vint path: quotes doubled in text values,
                ' numeric IDs unquoted, limited to the entity's VIR_TYPE=3 rows.
                l_strSqlToExecute.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                l_strSqlToExecute.Append(l_strIdRemise)
                l_strSqlToExecute.Append(",STATUS_VUNAME='")
                l_strSqlToExecute.Append(If(User_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("',STATUS_FULLVUNAME=N'")
                l_strSqlToExecute.Append(FullUser_Name.Replace("'", "''"))
                l_strSqlToExecute.Append("' where VPNAME='")
                l_strSqlToExecute.Append(If(Entity_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("' and VIR_TYPE=3 and IDTRSVIR=")
                l_strSqlToExecute.Append(l_strIDTRSVIR)
                p_oCmd.CommandText = l_strSqlToExecute.ToString
                l_strSqlToExecute.Remove(0, l_strSqlToExecute.Length)
                'Mise ï¿½ jour de la table de mouvement de l'opï¿½ration
                p_oCmd.Execute()
                ' Logs status 6 for the operation in DTSPAYSTATUS_VIR before it is reported.
                UpdateTableStatus(p_oCmd, _
                                l_strIDTRSVIR, "6", _
                                User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")

                m_DisplayListe("vint", p_oCmd, l_strIDTRSVIR, p_oRptFile)       'Traï¿½age de l'opï¿½ration

                ' Here the move comes after all per-row work, since nothing depends on comparing
                ' rows.
                l_oRs.MoveNext()
            End While
            l_oRs.Close()
            l_oRs = Nothing
            l_strSqlToExecute = Nothing

        Catch L_Err As Exception
            l_strSqlToExecute = Nothing
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11018]" & L_Err.Message & "<!--" & L_Err.StackTrace & "-->")
            Else
                RaiseComException("[11018]" & L_Err.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Groups Prelev rows (VIR_TYPE=6) into remittances using twelve profile flags. The method
    ''' follows the same sort-then-compare pattern as the Vint routine. Three criteria are numeric
    ''' or derived (VIR_MODE, FINALITY, and the MOTIF length class) and use "0" instead of "" as
    ''' their neutral value. The select must return IDTRSVIR, MOTIF when the procedure flag is on,
    ''' and every other enabled column by name.
    ''' </summary>
    Private Sub m_MakeSecondLevelGroupmentPrelev(ByRef p_oCmd As ADODB.Command, _
                                                ByVal p_strProfilName As String, _
                                                ByVal p_strSqlSortRemise As String, _
                                                ByRef p_iCompteurRemise As Integer, _
                                                ByRef p_oRptFile As System.IO.StreamWriter)
        ' The flag variables hold the raw profile strings. Only the exact, case-sensitive "YES"
        ' enables a criterion.
        Dim l_strRepresentation As String
        Dim l_strPresentation As String
        Dim l_strPAgency As String
        Dim l_strTypeOperation As String
        Dim l_strPayee As String
        Dim l_strCompteCredite As String
        Dim l_strDateRemise As String
        Dim l_strDateEcheance As String
        Dim l_strDeviseRemise As String
        Dim l_strTypeProcedure As String
        Dim l_strFinalite As String
        Dim l_strSqlGroupAgenceDO As New System.Text.StringBuilder("", 512)
        Dim l_strSqlToExecute As New System.Text.StringBuilder("", 2048)
        Dim l_oRs As Recordset = Nothing
        Dim l_strAncRepresentation As String
        Dim l_strAncPresentation As String
        Dim l_strAncPAgency As String
        Dim l_strAncTypeOperation As String
        Dim l_strAncPayee As String
        Dim l_strAncCompteCredite As String
        Dim l_strAncDateRemise As String
        Dim l_strAncDateEcheance As String
        Dim l_strAncDeviseRemise As String
        Dim l_strAncTypeProcedure As String
        Dim l_strAncFinalite As String
        Dim l_strSequence As String
        Dim l_strAncSequence As String
        Dim l_strPresentationAgence As String
        Dim l_strCodeDonorder As String
        Dim l_strCodeRepresentation As String
        Dim l_strCodeDeviseRemise As String
        Dim l_strTypeVirement As String
        Dim l_strPaye As String
        Dim l_strCodeCompteCredite As String
        Dim l_strCodeDateEcheance As String
        Dim l_strCodeDateRemise As String
        ' Holds "1" when MOTIF is longer than 17 characters, otherwise "0". It is the key compared
        ' for the procedure-type criterion.
        Dim l_strTypeProcedureGroupByLimit As String
        Dim l_strCodeFinalite As String
        Dim l_strCodeSequence As String
        ' Starts True so the first row always opens a remittance, even with every flag off.
        Dim l_bChangementCritere As Boolean = True
        Dim l_strIdRemise As String = ""
        Dim l_strIDTRSPrelev As String

        Try
            l_strAncPayee = "" : l_strAncPresentation = "" : l_strAncPAgency = ""
            l_strAncRepresentation = "" : l_strAncCompteCredite = ""
            l_strAncDeviseRemise = "" : l_strAncDateRemise = "" : l_strAncDateEcheance = ""
            ' The numeric criteria start at "0" because that is also what a disabled or null value
            ' becomes. Otherwise, the first row would be compared against a mismatched neutral
            ' value.
            l_strAncTypeOperation = "0" : l_strAncTypeProcedure = "0" : l_strAncFinalite = "0"
            l_strAncSequence = ""
            'Lire le profil associï¿½ ï¿½ la remise par dï¿½faut ou non
            l_strPresentation = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamepresentation", "NO")
            l_strPAgency = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamepresentationbranch", "NO")
            l_strTypeOperation = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsametype", "NO")
            l_strPayee = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamepayee", "NO")
            l_strCompteCredite = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamecreditedaccount", "NO")
            l_strDateEcheance = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamevaluedate", "NO")
            l_strDateRemise = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamematuritydate", "NO")
            GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prnewremittancedate", "NO")
            l_strTypeProcedure = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsameproceduretype", "NO")
            l_strFinalite = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamefinality", "NO")
            l_strDeviseRemise = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamecurrency", "NO")
            l_strRepresentation = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamerepresentation", "NO")
            l_strSequence = GetValueProfilEx(SERVICE_NAME, DSN_APP, p_strProfilName, "prsamesequence", "NO")

            'Rï¿½cupï¿½rer les donnï¿½es ï¿½ regrouper
            If String.Compare(l_strRepresentation, "YES") = 0 Then
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.RTRN_MOTIFINC")
            End If
            If String.Compare(l_strPresentation, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.DONORDRE")
            End If
            If String.Compare(l_strPAgency, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.PRESENTATION_AGENCE")
            End If
            If String.Compare(l_strTypeOperation, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.VIR_MODE")
            End If
            If String.Compare(l_strPayee, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.PAYE")
            End If
            If String.Compare(l_strCompteCredite, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                ' The credited-account criterion reads ACCT_FROM, both here and in the loop.
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.ACCT_FROM")
            End If
            If String.Compare(l_strDateRemise, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.OP_DATE")
            End If
            If String.Compare(l_strDateEcheance, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.VAL_DATE")
            End If
            If String.Compare(l_strDeviseRemise, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.CURRENCY_AMOUNT")
            End If
            If String.Compare(l_strTypeProcedure, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                ' Sorting by MOTIF length puts every motif of 17 characters or fewer before the
                ' longer ones. This keeps the two classes used by the change test contiguous:
                ' lengths 10, 12, 20, 25 give keys 0, 0, 1, 1.
                l_strSqlGroupAgenceDO.Append("{fn length(DTSPAYVIR.MOTIF)}")
            End If
            If String.Compare(l_strFinalite, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                l_strSqlGroupAgenceDO.Append("DTSPAYVIR.FINALITY")
            End If
            If String.Compare(l_strSequence, "YES") = 0 Then
                If l_strSqlGroupAgenceDO.Length > 0 Then l_strSqlGroupAgenceDO.Append(",")
                ' SEQ is unqualified, so the select must expose a column or alias named exactly
                ' SEQ.
                l_strSqlGroupAgenceDO.Append("SEQ")
            End If

            ' Reconstituer le SQL
            l_strSqlToExecute.Append(p_strSqlSortRemise)
            If l_strSqlGroupAgenceDO.Length <> 0 Then
                l_strSqlToExecute.Append(" order by ")
                l_strSqlToExecute.Append(l_strSqlGroupAgenceDO.ToString)
            End If
            p_oCmd.CommandText = l_strSqlToExecute.ToString
            l_strSqlToExecute.Remove(0, l_strSqlToExecute.Length)

            l_oRs = p_oCmd.Execute
            ' Each pass reads the enabled keys, compares them with the saved ones, opens a
            ' remittance if needed, then updates, logs and reports the row.
            While Not l_oRs.EOF
                'Rï¿½cupï¿½ration des donnï¿½es ï¿½ regrouper
                l_strIDTRSPrelev = l_oRs.Fields("IDTRSVIR").Value.ToString	'	ID technique

                ' A disabled criterion sets both current and previous values to the neutral value,
                ' so it never causes a change.
                If String.Compare(l_strRepresentation, "YES") = 0 Then
                    If l_oRs.Fields("RTRN_MOTIFINC").Value Is Nothing _
                    Then l_strCodeRepresentation = "" Else l_strCodeRepresentation = l_oRs.Fields("RTRN_MOTIFINC").Value.ToString.Trim()
                Else
                    l_strCodeRepresentation = ""
                    l_strAncRepresentation = ""
                End If
                If String.Compare(l_strPresentation, "YES") = 0 Then
                    If l_oRs.Fields("DONORDRE").Value Is Nothing _
                    Then l_strCodeDonorder = "" Else l_strCodeDonorder = l_oRs.Fields("DONORDRE").Value.ToString.Trim()
                Else
                    l_strCodeDonorder = ""
                    l_strAncPresentation = ""
                End If
                If String.Compare(l_strPAgency, "YES") = 0 Then
                    If l_oRs.Fields("PRESENTATION_AGENCE").Value Is Nothing _
                    Then l_strPresentationAgence = "" Else l_strPresentationAgence = l_oRs.Fields("PRESENTATION_AGENCE").Value.ToString.Trim()
                Else
                    l_strPresentationAgence = ""
                    l_strAncPAgency = ""
                End If
                If String.Compare(l_strTypeOperation, "YES") = 0 Then
                    ' The DBNull test is needed because CInt on DBNull throws. The CInt round-trip
                    ' turns numeric forms such as 3 and 3.0 into the same key "3", and a null mode
                    ' becomes "0".
                    If l_oRs.Fields("VIR_MODE").Value Is Nothing OrElse IsDBNull(l_oRs.Fields("VIR_MODE").Value) _
                    Then l_strTypeVirement = "0" Else l_strTypeVirement = CInt(l_oRs.Fields("VIR_MODE").Value).ToString
                Else
                    l_strTypeVirement = "0"
                    l_strAncTypeOperation = "0"
                End If
                If String.Compare(l_strPayee, "YES") = 0 Then
                    If l_oRs.Fields("PAYE").Value Is Nothing _
                    Then l_strPaye = "" Else l_strPaye = l_oRs.Fields("PAYE").Value.ToString.Trim()
                Else
                    l_strPaye = ""
                    l_strAncPayee = ""
                End If
                If String.Compare(l_strCompteCredite, "YES") = 0 Then
                    If l_oRs.Fields("ACCT_FROM").Value Is Nothing _
                    Then l_strCodeCompteCredite = "" Else l_strCodeCompteCredite = l_oRs.Fields("ACCT_FROM").Value.ToString.Trim()
                Else
                    l_strCodeCompteCredite = ""
                    l_strAncCompteCredite = ""
                End If
                ' Date keys keep their full ToString form, time included, and are not trimmed.
                If String.Compare(l_strDateEcheance, "YES") = 0 Then
                    If l_oRs.Fields("VAL_DATE").Value Is Nothing _
                    Then l_strCodeDateEcheance = "" Else l_strCodeDateEcheance = l_oRs.Fields("VAL_DATE").Value.ToString()
                Else
                    l_strCodeDateEcheance = ""
                    l_strAncDateEcheance = ""
                End If
                If String.Compare(l_strDateRemise, "YES") = 0 Then
                    If l_oRs.Fields("OP_DATE").Value Is Nothing _
                    Then l_strCodeDateRemise = "" Else l_strCodeDateRemise = l_oRs.Fields("OP_DATE").Value.ToString()
                Else
                    l_strCodeDateRemise = ""
                    l_strAncDateRemise = ""
                End If
                If String.Compare(l_strDeviseRemise, "YES") = 0 Then
                    If l_oRs.Fields("CURRENCY_AMOUNT").Value Is Nothing _
                    Then l_strCodeDeviseRemise = "" Else l_strCodeDeviseRemise = l_oRs.Fields("CURRENCY_AMOUNT").Value.ToString.Trim()
                Else
                    l_strCodeDeviseRemise = ""
                    l_strAncDeviseRemise = ""
                End If
                ' Only the length of MOTIF matters: 18 characters gives "1", 17 gives "0". A
                ' database null becomes "" through ToString, with length 0, so it counts as "0".
                If String.Compare(l_strTypeProcedure, "YES") = 0 Then
                    l_strTypeProcedureGroupByLimit = "0"
                    If Not l_oRs.Fields("MOTIF").Value Is Nothing Then
                        If l_oRs.Fields("MOTIF").Value.ToString.Length > 17 Then l_strTypeProcedureGroupByLimit = "1"
                    End If
                Else
                    l_strTypeProcedureGroupByLimit = "0"
                    l_strAncTypeProcedure = "0"
                End If
                If String.Compare(l_strFinalite, "YES") = 0 Then
                    ' Converted like VIR_MODE: null or DBNull becomes "0", and any other value
                    ' goes through CInt so equal numbers compare as equal strings.
                    If l_oRs.Fields("FINALITY").Value Is Nothing OrElse IsDBNull(l_oRs.Fields("FINALITY").Value) _
                    Then l_strCodeFinalite = "0" Else l_strCodeFinalite = CInt(l_oRs.Fields("FINALITY").Value).ToString
                Else
                    l_strCodeFinalite = "0"
                    l_strAncFinalite = "0"
                End If
                If String.Compare(l_strSequence, "YES") = 0 Then
                    If l_oRs.Fields("SEQ").Value Is Nothing _
                    Then l_strCodeSequence = "" Else l_strCodeSequence = l_oRs.Fields("SEQ").Value.ToString()
                Else
                    l_strCodeSequence = ""
                    l_strAncSequence = ""
                End If
                'Dï¿½tecter un changement de critï¿½re de regroupement
                ' on redï¿½finit le changement de critï¿½re par defaut.
                If l_strPresentationAgence <> l_strAncPAgency _
                   Or l_strCodeDonorder <> l_strAncPresentation _
                   Or l_strCodeRepresentation <> l_strAncRepresentation _
                   Or l_strTypeVirement <> l_strAncTypeOperation _
                   Or l_strPaye <> l_strAncPayee _
                   Or l_strCodeCompteCredite <> l_strAncCompteCredite _
                   Or l_strCodeDateEcheance <> l_strAncDateEcheance _
                   Or l_strCodeDateRemise <> l_strAncDateRemise _
                   Or l_strCodeDeviseRemise <> l_strAncDeviseRemise _
                   Or l_strTypeProcedureGroupByLimit <> l_strAncTypeProcedure _
                   Or l_strCodeFinalite <> l_strAncFinalite _
                   Or l_strCodeSequence <> l_strAncSequence Then
                    l_bChangementCritere = True
                End If
                ' Advancing before the update is harmless because the row's ID and keys are
                ' already held in locals.
                l_oRs.MoveNext()
                If l_bChangementCritere = True Then
                    'Crï¿½ation de la nouvelle remise
                    m_GetRemiseID(p_oCmd, l_strIdRemise, "6", "2", _
                    "", "", "")

                    ' Saving every key, including the ones forced to neutral values, keeps the
                    ' next comparison consistent for all twelve criteria.
                    l_bChangementCritere = False
                    'Sauvegarde de la nouvelle valeur du critere courant
                    l_strAncPAgency = l_strPresentationAgence
                    l_strAncPresentation = l_strCodeDonorder
                    l_strAncTypeOperation = l_strTypeVirement
                    l_strAncPayee = l_strPaye
                    l_strAncCompteCredite = l_strCodeCompteCredite
                    l_strAncDateEcheance = l_strCodeDateEcheance
                    l_strAncDateRemise = l_strCodeDateRemise
                    l_strAncDeviseRemise = l_strCodeDeviseRemise
                    l_strAncTypeProcedure = l_strTypeProcedureGroupByLimit
                    l_strAncFinalite = l_strCodeFinalite
                    l_strAncRepresentation = l_strCodeRepresentation
                    l_strAncSequence = l_strCodeSequence
                    ' One increment per remittance opened; the ByRef counter keeps growing across
                    ' calls.
                    p_iCompteurRemise = p_iCompteurRemise + 1

                End If
                ' Ties the row to the current remittance with STATUS=6, restricted to the entity's
                ' VIR_TYPE=6 rows. Text values have their quotes doubled, and numeric IDs are
                ' inserted unquoted.
                l_strSqlToExecute.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                l_strSqlToExecute.Append(l_strIdRemise)
                l_strSqlToExecute.Append(",STATUS_VUNAME='")
                l_strSqlToExecute.Append(If(User_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("',STATUS_FULLVUNAME=N'")
                l_strSqlToExecute.Append(FullUser_Name.Replace("'", "''"))
                l_strSqlToExecute.Append("' where VPNAME='")
                l_strSqlToExecute.Append(If(Entity_Name, "").Replace("'", "''"))
                l_strSqlToExecute.Append("' and VIR_TYPE=6 and IDTRSVIR=")
                l_strSqlToExecute.Append(l_strIDTRSPrelev)
                p_oCmd.CommandText = l_strSqlToExecute.ToString
                l_strSqlToExecute.Remove(0, l_strSqlToExecute.Length)
                'Mise ï¿½ jour de la table de mouvement de l'opï¿½ration
                p_oCmd.Execute()
                ' Records status 6 for the operation in the DTSPAYSTATUS_VIR movement table.
                UpdateTableStatus(p_oCmd, _
                                l_strIDTRSPrelev, "6", _
                                User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")
                ' Reports the operation under the "prelev" kind once its remittance and status are
                ' set.
                m_DisplayListe("prelev", p_oCmd, l_strIDTRSPrelev, p_oRptFile)
            End While
            l_oRs.Close()
            l_oRs = Nothing
        Catch L_Err As Exception
            l_strSqlGroupAgenceDO = Nothing
            l_strSqlToExecute = Nothing
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11018]" & L_Err.Message & "<!--" & L_Err.StackTrace & "-->")
            Else
                RaiseComException("[11018]" & L_Err.Message)
            End If
        End Try

    End Sub
#End Region

End Class

' Assigns cheque orders (order type 5) to remittances and moves each assigned order to status 6.
' m_ProcessRemiseChq first obtains the T_ENV subquery from m_SetTabEnv and the profile-level query
' from m_SetFirstRegroupment, then walks each profile and issuing-bank row that query returns. For
' each row it reads the profile's cheque settings through GetValueProfilEx: either every order
' gets its own remittance, or the orders are sorted on the enabled grouping columns and a new
' remittance is opened each time one of those values changes. Every order placed in a remittance
' is updated in VIR, logged through UpdateTableStatus and written to the report stream by
' m_DisplayListe, while p_iCompteurRemise counts the remittances opened.
Imports ADODB
Imports System.text
Imports System.IO

Partial Public Class ImplCONSTITUTE
    Inherits BASE

    'PARTIAL => Surcharge de la fonction
    Private Function m_ProcessRemiseChq(ByRef p_oCmd As ADODB.Command, ByRef p_iCompteurRemise As Integer, _
                                        ByVal p_lngIdBatch As Long, ByRef p_oRptFile As StreamWriter) As Boolean
        ' Holds the profile-level query built by m_SetFirstRegroupment; its result must expose
        ' IDPROFIL, PROFORMNAME and BANKEMET, which the outer loop reads.
        Dim p_strSql As New StringBuilder("", 1024)
        ' These builders are reused for every profile and every order, so each one is emptied with
        ' Remove right after its text is copied into CommandText; without that, the next statement
        ' would be appended onto the previous one.
        Dim p_strSqlAccoutCond As New StringBuilder("", 512)
        Dim p_strSqlCpt As New StringBuilder("", 512)
        Dim p_strSqlUP As New StringBuilder("", 2048)
        Dim p_oRs As ADODB.Recordset = Nothing
        Dim p_oRsCpt As ADODB.Recordset = Nothing

        Dim p_strIdProfil As String
        Dim p_strProfileName As String
        Dim p_strBankEmet As String
        Dim p_strTabEnv As String = ""
        Dim p_UseSameAgence As String
        Dim p_UseSameApplicant As String
        Dim p_UseSamePayor As String
        Dim p_UseSameDebitedAcc As String
        Dim p_UseSameValueDate As String
        Dim p_UseSameExecutionDate As String
        Dim p_UseSameCurrency As String
        Dim p_UseSameFinality As String
        Dim p_CodeAgence As String
        Dim p_DonorDre As String
        Dim p_Payeur As String
        Dim p_Acct_From As String
        Dim p_ValDate As String
        Dim p_OpDate As String
        Dim p_Currency As String
        Dim p_Finality As String
        Dim p_Cpt_CodeAgence As String
        Dim p_Cpt_DonorDre As String
        Dim p_Cpt_Payeur As String
        Dim p_Cpt_Acct_From As String
        Dim p_Cpt_ValDate As String
        Dim p_Cpt_OpDate As String
        Dim p_Cpt_Currency As String
        Dim p_Cpt_Finality As String
        Dim p_idvir As String
        ' Declared outside the profile loop and set again for each profile, so it is True for the
        ' first order of each profile. After that, a new remittance is opened only when a grouping
        ' value breaks.
        Dim bSwitchRemise As Boolean = True
        ' Passed to m_GetRemiseID each time a remittance is opened and written as IDREMISE in
        ' every update; between openings it keeps its value, so orders with no break share the
        ' last identifier.
        Dim p_ID_REMISE As String = ""

        ' The result stays False unless every profile row has been processed; the True assignment
        ' is the last step inside Try.
        m_ProcessRemiseChq = False
        Try
            'mise en place du tableau appele T_ENV
            p_strTabEnv = Me.m_SetTabEnv("5", "", p_oCmd, p_lngIdBatch)

            'Remplissage de la premiere partie de la requete avec les champs principaux
            Call Me.m_SetFirstRegroupment("5", p_strSql, p_strTabEnv, p_lngIdBatch)


            'Execution pour avoir toute les regroupements
            p_oCmd.CommandText = p_strSql.ToString()
            ' Each row of this result is one profile and issuing-bank pair, and all the work below
            ' runs once per row.
            p_oRs = p_oCmd.Execute
            'Boucle sur les profils
            Do While Not p_oRs.EOF
                p_strIdProfil = p_oRs.Fields("IDPROFIL").Value.ToString
                p_strProfileName = p_oRs.Fields("PROFORMNAME").Value.ToString.Trim
                p_strBankEmet = p_oRs.Fields("BANKEMET").Value.ToString.Trim
                ' Every setting here is read with "NO" as the last argument, and only a value
                ' equal to "YES" turns a behaviour on; String.Compare is case-sensitive, so "yes"
                ' counts as off.
                Dim p_UseUnitRemittance As String = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqunitremittance", "NO")
                'Recherche de la valeur de l'élément du regroupement
                p_UseSameAgence = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsameagencyfordebitedaccount", "NO")
                p_UseSameApplicant = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsameapplicant", "NO")
                p_UseSamePayor = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsamepayor", "NO")
                p_UseSameDebitedAcc = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsamedebitedaccount", "NO")
                p_UseSameValueDate = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsamevaluedate", "NO")
                p_UseSameExecutionDate = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsameexecutiondate", "NO")
                p_UseSameCurrency = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsamecurrency", "NO")
                p_UseSameFinality = MyBase.GetValueProfilEx(Entity_Name, Dsn_App, p_strProfileName, "chqsamefinality", "NO")
                'Test s'il faut une remise par ordre
                If String.Compare(p_UseUnitRemittance, "YES") <> 0 Then
                    'On garde une remise par rupture sur l'element de regroupement.
                    p_CodeAgence = ""
                    p_DonorDre = ""
                    p_Payeur = ""
                    p_Acct_From = ""
                    p_ValDate = ""
                    p_OpDate = ""
                    p_Currency = ""
                    ' The previous grouping values are reset for each profile so that values left
                    ' over from the prior profile cannot hide a break; finality starts at "0"
                    ' because both sides get "0" when the finality option is off.
                    p_Finality = "0"
                    bSwitchRemise = True
                    'post traitement sur les ordres de virement.
                    p_strSqlAccoutCond.Append("select VIR.IDTRSVIR,CPTE.CODEAGENCE,VIR.DONORDRE,VIR.PAYEUR,VIR.ACCT_FROM,VIR.OP_DATE,VIR.VAL_DATE,VIR.CURRENCY_AMOUNT,VIR.FINALITY from VIR,CPTE,(")
                    ' The T_ENV text is used as a derived table named TABENV, and the join on
                    ' IDTRSVIR keeps only the orders it lists.
                    p_strSqlAccoutCond.Append(p_strTabEnv)
                    p_strSqlAccoutCond.Append(") TABENV  where VIR.VPNAME='")
                    p_strSqlAccoutCond.Append(Entity_Name.Replace("'", "''"))
                    p_strSqlAccoutCond.Append("' and VIR.VIR_TYPE=5 ")
                    ' A batch id of 0 selects orders attached to no batch (IDBATCH IS NULL); any
                    ' other value selects exactly that batch.
                    If p_lngIdBatch = 0 Then
                        p_strSqlAccoutCond.Append(" and VIR.IDBATCH IS NULL ")
                    Else
                        p_strSqlAccoutCond.Append(" and VIR.IDBATCH = ")
                        p_strSqlAccoutCond.Append(p_lngIdBatch.ToString)
                    End If
                    p_strSqlAccoutCond.Append(" and VIR.IDPROFIL=")
                    p_strSqlAccoutCond.Append(p_strIdProfil)
                    ' The inner join on CPTE.COMPTE = VIR.ACCT_FROM supplies CODEAGENCE, so in
                    ' this branch only orders whose debited account is found in CPTE are selected;
                    ' the one-remittance-per-order branch below does not join CPTE.
                    p_strSqlAccoutCond.Append(" and CPTE.COMPTE=VIR.ACCT_FROM and VIR.BANKEMET=N'")
                    p_strSqlAccoutCond.Append(p_strBankEmet.Replace("'", "''"))
                    p_strSqlAccoutCond.Append("' AND VIR.IDTRSVIR = TABENV.IDTRSVIR")
                    ' Enabled columns form the ORDER BY in a fixed sequence (agency, applicant,
                    ' payor, debited account, execution date, value date, currency, finality), so
                    ' equal values come out next to each other; the break test only compares each
                    ' order with the one before it. Example: agency and payor enabled gives "order
                    ' by CPTE.CODEAGENCE,VIR.PAYEUR".
                    If String.Compare(p_UseSameAgence, "YES") = 0 Then
                        p_strSqlCpt.Append("CPTE.CODEAGENCE")
                    End If
                    If String.Compare(p_UseSameApplicant, "YES") = 0 Then
                        ' A comma is added only when a column is already present, so the list
                        ' never starts with one.
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.DONORDRE")
                    End If
                    If String.Compare(p_UseSamePayor, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.PAYEUR")
                    End If
                    If String.Compare(p_UseSameDebitedAcc, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.ACCT_FROM")
                    End If
                    If String.Compare(p_UseSameExecutionDate, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.OP_DATE")
                    End If
                    If String.Compare(p_UseSameValueDate, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.VAL_DATE")
                    End If
                    If String.Compare(p_UseSameCurrency, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.CURRENCY_AMOUNT")
                    End If
                    If String.Compare(p_UseSameFinality, "YES") = 0 Then
                        If p_strSqlCpt.Length > 0 Then p_strSqlCpt.Append(",")
                        p_strSqlCpt.Append("VIR.FINALITY")
                    End If

                    ' With no option enabled there is no ORDER BY and every grouping value stays
                    ' empty, with finality "0". No break occurs, so the orders stay in the
                    ' remittance opened for the profile.
                    If p_strSqlCpt.Length <> 0 Then
                        p_strSqlAccoutCond.Append(" order by ")
                        p_strSqlAccoutCond.Append(p_strSqlCpt.ToString)
                        ' Emptied here so the next profile starts with no columns; when nothing
                        ' was appended it is already empty.
                        p_strSqlCpt.Remove(0, p_strSqlCpt.Length)
                    End If

                    p_oCmd.CommandText = p_strSqlAccoutCond.ToString
                    p_strSqlAccoutCond.Remove(0, p_strSqlAccoutCond.Length)

                    p_oRsCpt = p_oCmd.Execute
                    Do While Not p_oRsCpt.EOF
                        ' All values of the current row are copied into variables before MoveNext
                        ' below, because the remittance and update steps run after the cursor has
                        ' moved.
                        p_idvir = p_oRsCpt.Fields("IDTRSVIR").Value.ToString
                        'RECUPERATION DES CHAMPS DU REGROUPEMENT
                        If String.Compare(p_UseSameAgence, "YES") = 0 Then
                            ' ADO returns a null field as DBNull rather than Nothing, so this test
                            ' does not catch it; DBNull's ToString gives an empty string, so a
                            ' null agency still ends up as "". The same holds for the other text
                            ' fields below.
                            If p_oRsCpt.Fields("CODEAGENCE").Value Is Nothing Then
                                p_Cpt_CodeAgence = ""
                            Else
                                p_Cpt_CodeAgence = p_oRsCpt.Fields("CODEAGENCE").Value.ToString.Trim
                            End If
                        Else
                            ' With an option off, the current and the previous value are both set
                            ' to the same constant, so that column can never cause a break.
                            p_Cpt_CodeAgence = ""
                            p_CodeAgence = ""
                        End If
                        If String.Compare(p_UseSameApplicant, "YES") = 0 Then
                            If p_oRsCpt.Fields("DONORDRE").Value Is Nothing Then
                                p_Cpt_DonorDre = ""
                            Else
                                p_Cpt_DonorDre = p_oRsCpt.Fields("DONORDRE").Value.ToString.Trim
                            End If
                        Else
                            p_Cpt_DonorDre = ""
                            p_DonorDre = ""
                        End If
                        If String.Compare(p_UseSamePayor, "YES") = 0 Then
                            If p_oRsCpt.Fields("PAYEUR").Value Is Nothing Then
                                p_Cpt_Payeur = ""
                            Else
                                p_Cpt_Payeur = p_oRsCpt.Fields("PAYEUR").Value.ToString.Trim
                            End If
                        Else
                            p_Cpt_Payeur = ""
                            p_Payeur = ""
                        End If
                        If String.Compare(p_UseSameDebitedAcc, "YES") = 0 Then
                            If p_oRsCpt.Fields("ACCT_FROM").Value Is Nothing Then
                                p_Cpt_Acct_From = ""
                            Else
                                p_Cpt_Acct_From = p_oRsCpt.Fields("ACCT_FROM").Value.ToString.Trim
                            End If
                        Else
                            p_Cpt_Acct_From = ""
                            p_Acct_From = ""
                        End If
                        If String.Compare(p_UseSameValueDate, "YES") = 0 Then
                            If p_oRsCpt.Fields("VAL_DATE").Value Is Nothing Then
                                p_Cpt_ValDate = ""
                            Else
                                p_Cpt_ValDate = p_oRsCpt.Fields("VAL_DATE").Value.ToString
                            End If
                        Else
                            p_Cpt_ValDate = ""
                            p_ValDate = ""
                        End If
                        If String.Compare(p_UseSameExecutionDate, "YES") = 0 Then
                            If p_oRsCpt.Fields("OP_DATE").Value Is Nothing Then
                                p_Cpt_OpDate = ""
                            Else
                                p_Cpt_OpDate = p_oRsCpt.Fields("OP_DATE").Value.ToString
                            End If
                        Else
                            p_Cpt_OpDate = ""
                            p_OpDate = ""
                        End If
                        If String.Compare(p_UseSameCurrency, "YES") = 0 Then
                            If p_oRsCpt.Fields("CURRENCY_AMOUNT").Value Is Nothing Then
                                p_Cpt_Currency = ""
                            Else
                                p_Cpt_Currency = p_oRsCpt.Fields("CURRENCY_AMOUNT").Value.ToString
                            End If
                        Else
                            p_Cpt_Currency = ""
                            p_Currency = ""
                        End If
                        If String.Compare(p_UseSameFinality, "YES") = 0 Then
                            ' Finality is converted with CType to Integer, which throws on DBNull,
                            ' hence the extra IsDBNull test here; a null finality becomes "",
                            ' which differs from any number, so nulls sorted together form their
                            ' own remittance.
                            If p_oRsCpt.Fields("FINALITY").Value Is Nothing OrElse IsDBNull(p_oRsCpt.Fields("FINALITY").Value) Then
                                p_Cpt_Finality = ""
                            Else
                                p_Cpt_Finality = CType(p_oRsCpt.Fields("FINALITY").Value, Integer).ToString
                            End If
                        Else
                            p_Cpt_Finality = "0"
                            p_Finality = "0"
                        End If
                        'TEST DE RUPTURE
                        If p_Cpt_CodeAgence <> p_CodeAgence Or _
                        p_Cpt_DonorDre <> p_DonorDre Or _
                        p_Cpt_Payeur <> p_Payeur Or _
                        p_Cpt_Acct_From <> p_Acct_From Or _
                        p_Cpt_ValDate <> p_ValDate Or _
                        p_Cpt_OpDate <> p_OpDate Or _
                        p_Cpt_Currency <> p_Currency Or _
                        p_Cpt_Finality <> p_Finality Then
                            ' One differing value is enough to open a new remittance. Example with
                            ' only agency enabled and sorted agencies A, A, B: the first order
                            ' finds the flag already True from the profile reset and opens R1, the
                            ' second matches A and stays in R1, the third differs and opens R2, so
                            ' p_iCompteurRemise rises by 2.
                            bSwitchRemise = True
                        End If
                        ' The cursor moves before the remittance and update steps; those steps use
                        ' only values already held in p_idvir and the p_Cpt_ variables.
                        p_oRsCpt.MoveNext()
                        'Demander une nouvelle remise
                        If bSwitchRemise Then
                            'Recuperer l'ID de la remise
                            Call Me.m_GetRemiseID(p_oCmd, p_ID_REMISE, "5", "2", "", "", "")
                            ' The flag is cleared and the current values become the reference for
                            ' later comparisons; without this copy the previous values would stay
                            ' stale and later orders would keep breaking.
                            bSwitchRemise = False
                            p_CodeAgence = p_Cpt_CodeAgence
                            p_DonorDre = p_Cpt_DonorDre
                            p_Payeur = p_Cpt_Payeur
                            p_Acct_From = p_Cpt_Acct_From
                            p_ValDate = p_Cpt_ValDate
                            p_OpDate = p_Cpt_OpDate
                            p_Currency = p_Cpt_Currency
                            p_Finality = p_Cpt_Finality
                            ' p_iCompteurRemise is ByRef and never reset here, so it keeps what
                            ' the caller passed in and adds one for each remittance opened, across
                            ' all profiles.
                            p_iCompteurRemise = p_iCompteurRemise + 1
                        End If
                        'Mise a jour de la remise
                        p_strSqlUP.Append("update VIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                        ' The update stores the current remittance identifier, status 6 and the
                        ' acting user, timestamped with the ODBC escape {fn now()}; the WHERE
                        ' clause restricts by entity and order type as well as IDTRSVIR.
                        p_strSqlUP.Append(p_ID_REMISE)
                        p_strSqlUP.Append(",STATUS_VUNAME='")
                        p_strSqlUP.Append(User_Name.Replace("'", "''"))
                        p_strSqlUP.Append("',STATUS_FULLVUNAME=N'")
                        p_strSqlUP.Append(FullUser_Name.Replace("'", "''"))
                        p_strSqlUP.Append("' where VPNAME='")
                        p_strSqlUP.Append(Entity_Name.Replace("'", "''"))
                        p_strSqlUP.Append("' and VIR_TYPE=5 and IDTRSVIR=")
                        p_strSqlUP.Append(p_idvir)
                        p_oCmd.CommandText = p_strSqlUP.ToString()
                        p_strSqlUP.Remove(0, p_strSqlUP.Length)
                        ' The VIR row changes first, then the same status 6 is recorded through
                        ' UpdateTableStatus under DTSPAYSTATUS_VIR, then m_DisplayListe adds the
                        ' order to the report stream the caller passed in.
                        p_oCmd.Execute()
                        MyBase.UpdateTableStatus(p_oCmd, p_idvir, "6", User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")
                        'DISPLAY THE LIST OF PAYMENT ADDED TO THE REMISSION
                        Call Me.m_DisplayListe("chq", p_oCmd, p_idvir, p_oRptFile)
                    Loop
                    ' The order recordset is closed and released before the next profile; in the
                    ' failure path FreeDbContext deals with whatever is still open.
                    p_oRsCpt.Close()
                    p_oRsCpt = Nothing
                Else
                    'UNE REMISE PAR ORDRE
                    'post traitement sur les ordres de virement.
                    p_strSqlAccoutCond.Append("select VIR.IDTRSVIR from VIR,(")
                    ' This query has no CPTE join and no ORDER BY, since only IDTRSVIR is needed:
                    ' every order gets its own remittance and no grouping values are compared.
                    p_strSqlAccoutCond.Append(p_strTabEnv)
                    p_strSqlAccoutCond.Append(") TABENV  where VIR.VPNAME='")
                    p_strSqlAccoutCond.Append(Entity_Name.Replace("'", "''"))
                    p_strSqlAccoutCond.Append("' and VIR.VIR_TYPE=5 ")
                    If p_lngIdBatch = 0 Then
                        p_strSqlAccoutCond.Append(" and VIR.IDBATCH IS NULL ")
                    Else
                        p_strSqlAccoutCond.Append(" and VIR.IDBATCH = ")
                        p_strSqlAccoutCond.Append(p_lngIdBatch.ToString)
                    End If
                    p_strSqlAccoutCond.Append(" and VIR.IDPROFIL=")
                    p_strSqlAccoutCond.Append(p_strIdProfil)
                    p_strSqlAccoutCond.Append(" and VIR.BANKEMET=N'")
                    p_strSqlAccoutCond.Append(p_strBankEmet.Replace("'", "''"))
                    p_strSqlAccoutCond.Append("'")
                    p_strSqlAccoutCond.Append(" AND VIR.IDTRSVIR = TABENV.IDTRSVIR")
                    p_oCmd.CommandText = p_strSqlAccoutCond.ToString
                    p_strSqlAccoutCond.Remove(0, p_strSqlAccoutCond.Length)

                    p_oRsCpt = p_oCmd.Execute
                    Do While Not p_oRsCpt.EOF
                        p_idvir = p_oRsCpt.Fields("IDTRSVIR").Value.ToString

                        'Recuperer l'ID de la remise
                        Call Me.m_GetRemiseID(p_oCmd, p_ID_REMISE, "5", "2", "", "", "")
                        ' m_GetRemiseID runs once per order here, so a profile with 4 matching
                        ' orders raises the counter by 4.
                        p_iCompteurRemise = p_iCompteurRemise + 1

                        'Mise a jour de la remise
                        p_strSqlUP.Append("update VIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
                        p_strSqlUP.Append(p_ID_REMISE)
                        p_strSqlUP.Append(",STATUS_VUNAME='")
                        p_strSqlUP.Append(User_Name.Replace("'", "''"))
                        p_strSqlUP.Append("',STATUS_FULLVUNAME=N'")
                        p_strSqlUP.Append(FullUser_Name.Replace("'", "''"))
                        p_strSqlUP.Append("' where VPNAME='")
                        p_strSqlUP.Append(Entity_Name.Replace("'", "''"))
                        p_strSqlUP.Append("' and VIR_TYPE=5 and IDTRSVIR=")
                        p_strSqlUP.Append(p_idvir)
                        p_oCmd.CommandText = p_strSqlUP.ToString()
                        p_strSqlUP.Remove(0, p_strSqlUP.Length)
                        p_oCmd.Execute()
                        MyBase.UpdateTableStatus(p_oCmd, p_idvir, "6", User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")
                        'DISPLAY THE LIST OF PAYMENT ADDED TO THE REMISSION
                        Call Me.m_DisplayListe("chq", p_oCmd, p_idvir, p_oRptFile)
                        ' Here the cursor moves only after all work on the order is done; either
                        ' placement works because only p_idvir is taken from the row.
                        p_oRsCpt.MoveNext()
                    Loop
                    p_oRsCpt.Close()
                    p_oRsCpt = Nothing
                End If
                ' The next profile row reuses the same builders and flag; the grouped branch
                ' resets the grouping state at its start.
                p_oRs.MoveNext()
            Loop
            ' Reached only when every profile row has been handled without an exception.
            p_oRs.Close()
            p_oRs = Nothing
            p_strSql = Nothing
            p_strSqlAccoutCond = Nothing
            p_strSqlUP = Nothing
            p_strSqlCpt = Nothing
            m_ProcessRemiseChq = True
        Catch Err As Exception
            p_strSql = Nothing
            p_strSqlAccoutCond = Nothing
            p_strSqlUP = Nothing
            p_strSqlCpt = Nothing
            ' Depending on where the failure happened, either recordset may still be open or may
            ' be Nothing; both are handed to FreeDbContext.
            Call FreeDbContext(p_oRs, Nothing, Nothing, 0)
            Call FreeDbContext(p_oRsCpt, Nothing, Nothing, 0)
            ' WriteStackTrace lives outside this method: only the first error raised while it is
            ' False carries the stack trace, wrapped in an HTML comment. After that it is True,
            ' and later errors carry only code 11007 and the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[11007]" + Err.Message + "<!--" + Err.StackTrace + "-->")
            Else
                RaiseComException("[11007]" + Err.Message)
            End If
        End Try
    End Function
End Class

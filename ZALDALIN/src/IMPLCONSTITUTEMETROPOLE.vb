Imports System.Text
Imports System.IO
Imports ADODB
Partial Public Class ImplCONSTITUTE
    Inherits BASE
    '------------------------------------------------------------------------
    ' Fonction interne de traitement des remises pour le service VTS Par remittancecalculationchain 13/01/2009 
    '------------------------------------------------------------------------
    '---- Parametre en entrée : Objet Command sur la base de données
    Private Function m_ProcessRemiseVts(ByRef p_oCmd As ADODB.Command, ByRef p_iCompteurRemise As Integer, ByVal p_lngIdBatch As Long, ByRef p_oRptFile As StreamWriter) As Boolean
        'ADO
        'Variables objets
        Dim osqlSelect As StringBuilder = New System.Text.StringBuilder("", 1024)
        Dim osqlWhere As StringBuilder = New System.Text.StringBuilder("", 512)
        Dim orsProcessed As Recordset = Nothing
        Dim stabEnv As String = ""
        'Variable d'enregistrement
        Dim vidprofil, vprofilename, vbankemet, stunitremittance, stmakeunitremittanceifurgentpayment As String
        'variable des postes métropole
        Dim stMetropoleremittance As String = "" ' Flag CalculChaine Remise Metropole Par remittancecalculationchain 13/01/2009 
        Dim stMetropolemakeunitremittanceifurgentpayment As String = "" ' Flag CalculChaine Remise Metropole Par remittancecalculationchain 13/01/2009 
        '------------------------------------------------------------------------
        Try
            ' The result stays False unless the whole profile loop completes.
            m_ProcessRemiseVts = False

            '(1) Création de la table d'environnement
            stabEnv = m_SetTabEnv("1", "", p_oCmd, p_lngIdBatch)

            '(2) Constitution de la première requete
            Call m_SetFirstRegroupment("1", osqlSelect, stabEnv, p_lngIdBatch)
            '(3) Execution
            p_oCmd.CommandText = osqlSelect.ToString
            ' Each row carries a profile and an issuing bank, and each row triggers its own set of
            ' second-level queries.
            orsProcessed = p_oCmd.Execute()
            While (orsProcessed.EOF = False)
                vidprofil = orsProcessed.Fields("IDPROFIL").Value.ToString
                vprofilename = orsProcessed.Fields("PROFORMNAME").Value.ToString.Trim
                ' Quotes are doubled because the value is placed inside an N'...' literal in the
                ' queries below. For example, O'Neil becomes O''Neil.
                vbankemet = orsProcessed.Fields("BANKEMET").Value.ToString.Trim.Replace("'", "''")
                orsProcessed.Fields("VPNAME").Value.ToString.Trim()
                'variable du calcul chaine
                'Par remittancecalculationchain 13/01/2009 début
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements unitaire vts
                stunitremittance = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vtunitremittance", "NO")
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements payeur unitaire
                stMetropoleremittance = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vtmetropolitanremittance", "NO")
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements unitaires 
                stmakeunitremittanceifurgentpayment = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vtmakeunitremittanceifurgentpayment", "NO")
                ' This is a case-sensitive match on "YES". Any other value, including "yes" or the
                ' "NO" passed as fallback, selects grouped remittances.
                If String.Compare(stunitremittance, "YES") <> 0 Then
                    If stMetropoleremittance <> "YES" Then 'Remise metropole non cochée

                        'Construction de la deuxieme requete metropole
                        osqlWhere.Append("select VIR.IDTRSVIR,c1.CODEAGENCE,VIR.DONORDRE,VIR.PAYEUR,VIR.ACCT_FROM,VIR.OP_DATE,VIR.VAL_DATE,VIR.CURRENCY_AMOUNT,VIR.FINALITY,VIR.EXECPRIORIT,VIR.IMP_FRAIS from DTSPAYVIR VIR,DTSPAYCPTE c1,(")
                        ' The environment table text from step (1) is inlined as a derived table
                        ' and joined on IDTRSVIR, so only the transfers it lists are considered.
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where VIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        ' Type 1 matches the "1" given to m_SetTabEnv and m_SetFirstRegroupment,
                        ' so these must change together.
                        osqlWhere.Append("' and VIR.VIR_TYPE=1 ")
                        ' An id of 0 means the pass works on transfers not yet in any batch
                        ' (IDBATCH IS NULL). Any other id restricts it to that batch. Every query
                        ' below repeats this rule.
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and VIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and VIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and VIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and VIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and c1.COMPTE=VIR.ACCT_FROM AND VIR.IDTRSVIR = TABENV.IDTRSVIR")

                        ' With urgent unit remittances enabled, grouped remittances keep only
                        ' EXECPRIORIT=0 and the EXECPRIORIT=1 rows go to the urgent unit query below. A
                        ' row with any other priority value is then picked by neither query.
                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and VIR.EXECPRIORIT=0")
                        End If

                        Call m_MakeSecondLevelGroupmentVts(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        ' The builder must be emptied before the next query, otherwise Append
                        ' would join the next statement onto this one.
                        osqlWhere.Remove(0, osqlWhere.Length)

                    Else 'Remise métropole cochée
                        'Construction de la deuxieme requete metropole
                        osqlWhere.Append("select VIR.IDTRSVIR,c1.CODEAGENCE,VIR.DONORDRE,VIR.PAYEUR,VIR.ACCT_FROM,VIR.OP_DATE,VIR.VAL_DATE,VIR.CURRENCY_AMOUNT,VIR.FINALITY,VIR.EXECPRIORIT,VIR.IMP_FRAIS from DTSPAYVIR VIR,DTSPAYCPTE c1,DTSPAYCPTE c2,DTSPAYAGENCE a1,DTSPAYAGENCE a2,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where VIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and VIR.VIR_TYPE=1 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and VIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and VIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and VIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and VIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and (c1.COMPTE=VIR.ACCT_FROM and c1.CODEAGENCE=a1.CODEAGENCE) and (c2.COMPTE=VIR.ACCT_TO and c2.CODEAGENCE=a2.CODEAGENCE) and (a1.CODEPAYS='FR' and (a2.CODEPAYS<>'FR' or  VIR.CURRENCY_AMOUNT<>'EUR')) AND VIR.IDTRSVIR = TABENV.IDTRSVIR")


                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and VIR.EXECPRIORIT=0")
                        End If

                        ' The metropole and international calls share the same ByRef counter
                        ' p_iCompteurRemise, so remittance numbering runs on across both.
                        Call m_MakeSecondLevelGroupmentVts(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)

                        'Construction de la deuxieme requete Internationnal
                        osqlWhere.Append("select VIR.IDTRSVIR,c1.CODEAGENCE,VIR.DONORDRE,VIR.PAYEUR,VIR.ACCT_FROM,VIR.OP_DATE,VIR.VAL_DATE,VIR.CURRENCY_AMOUNT,VIR.FINALITY,VIR.EXECPRIORIT,VIR.IMP_FRAIS from DTSPAYVIR VIR,DTSPAYCPTE c1,DTSPAYCPTE c2,DTSPAYAGENCE a1,DTSPAYAGENCE a2,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where VIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and VIR.VIR_TYPE=1 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and VIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and VIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and VIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and VIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        ' This is the negation of the metropole test above. Under SQL null logic, a row with
                        ' a NULL CODEPAYS or currency satisfies neither the test nor its negation,
                        ' so it lands in neither remittance. Both queries inner-join the
                        ' destination account and its branch, so a transfer whose ACCT_TO has no
                        ' DTSPAYCPTE row is dropped from both.
                        osqlWhere.Append("' and (c1.COMPTE=VIR.ACCT_FROM and c1.CODEAGENCE=a1.CODEAGENCE) and (c2.COMPTE=VIR.ACCT_TO and c2.CODEAGENCE=a2.CODEAGENCE) and not (a1.CODEPAYS='FR' and (a2.CODEPAYS<>'FR' or  VIR.CURRENCY_AMOUNT<>'EUR')) AND VIR.IDTRSVIR = TABENV.IDTRSVIR ")

                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and VIR.EXECPRIORIT=0")
                        End If

                        Call m_MakeSecondLevelGroupmentVts(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)
                    End If
                    'Remise unitaire urgente
                    If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                        'Construction de la deuxieme requete pour le vtu urgent
                        osqlWhere.Append("select VIR.IDTRSVIR from DTSPAYVIR VIR,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where VIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and VIR.VIR_TYPE=1 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and VIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and VIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and VIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        ' As the grouped queries, this takes the urgent transfers of the profile and
                        ' issuing bank of this first-level row.
                        osqlWhere.Append(" and VIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and VIR.EXECPRIORIT=1 AND VIR.IDTRSVIR = TABENV.IDTRSVIR")

                        Call m_MakeSecondLevelGroupmentUnitaryVts(p_oCmd, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)
                    End If
                    'FIN VTU URGENT
                Else
                    'Construction de la deuxieme requete unitaire
                    osqlWhere.Append("select VIR.IDTRSVIR from DTSPAYVIR VIR,(")
                    osqlWhere.Append(stabEnv)
                    osqlWhere.Append(") TABENV  where VIR.VPNAME='")
                    osqlWhere.Append(Entity_Name)
                    osqlWhere.Append("' and VIR.VIR_TYPE=1 ")
                    If (p_lngIdBatch = 0) Then
                        osqlWhere.Append(" and VIR.IDBATCH IS NULL ")
                    Else
                        osqlWhere.Append(" and VIR.IDBATCH = ")
                        osqlWhere.Append(p_lngIdBatch.ToString)
                    End If
                    osqlWhere.Append(" and VIR.IDPROFIL=")
                    osqlWhere.Append(vidprofil)
                    ' In unit mode every transfer of the profile and issuing bank goes to the unit
                    ' builder, with no destination or priority filter.
                    osqlWhere.Append(" and VIR.BANKEMET=N'")
                    osqlWhere.Append(vbankemet)
                    osqlWhere.Append("' AND VIR.IDTRSVIR = TABENV.IDTRSVIR")

                    Call m_MakeSecondLevelGroupmentUnitaryVts(p_oCmd, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                    osqlWhere.Remove(0, osqlWhere.Length)
                End If
                'Par remittancecalculationchain 13/01/2009 fin
                orsProcessed.MoveNext()
            End While

            'Fermeture du recordset
            orsProcessed.Close()
            orsProcessed = Nothing

            'Nettoyage compteurs et objets
            osqlSelect = Nothing
            osqlWhere = Nothing

            'Retour
            m_ProcessRemiseVts = True

        Catch excpt As Exception
            osqlSelect = Nothing
            osqlWhere = Nothing
            ' The recordset may still be open when the error occurs, so it is released before the
            ' exception is raised.
            FreeDbContext(orsProcessed, Nothing, Nothing, 0)
            ' Only the first reported error carries the stack trace, placed in an HTML comment
            ' after the message. Once the flag is set, later errors carry only the message. The
            ' [11010] prefix marks the VTS pass.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11010]" + excpt.Message + "<!--" + excpt.StackTrace + "-->")
            Else
                RaiseComException("[11010]" + excpt.Message)
            End If
        End Try
    End Function
    '------------------------------------------------------------------------
    ' Fonction interne de traitement des remises pour le service VTD par remittancecalculationchain 13/01/2009
    '------------------------------------------------------------------------
    '---- Parametre en entrée : Objet Command sur la base de données
    Private Function m_ProcessRemiseVdom(ByRef p_oCmd As ADODB.Command, ByRef p_iCompteurRemise As Integer, ByVal p_lngIdBatch As Long, ByRef p_oRptFile As StreamWriter) As Boolean
        'ADO
        'Variables objets
        Dim osqlSelect As StringBuilder = New System.Text.StringBuilder("", 1024)
        Dim osqlWhere As StringBuilder = New System.Text.StringBuilder("", 512)
        Dim orsProcessed As Recordset = Nothing
        Dim stabEnv As String = ""
        'Variable d'enregistrement
        Dim vidprofil, vprofilename, vbankemet, stunitremittance, stmakeunitremittanceifurgentpayment As String
        Dim stMetropoleremittance As String = "" ' Flag CalculChaine Remise Metropole Par remittancecalculationchain 13/01/2009
        '------------------------------------------------------------------------
        Try
            ' The result stays False unless the whole profile loop completes.
            m_ProcessRemiseVdom = False

            '(1) Création de la table d'environnement
            stabEnv = m_SetTabEnv("2", "", p_oCmd, p_lngIdBatch)

            '(2) Constitution de la première requete
            Call m_SetFirstRegroupment("2", osqlSelect, stabEnv, p_lngIdBatch)

            '(3) Execution
            p_oCmd.CommandText = osqlSelect.ToString
            orsProcessed = p_oCmd.Execute()
            While (orsProcessed.EOF = False)
                vidprofil = orsProcessed.Fields("IDPROFIL").Value.ToString
                vprofilename = orsProcessed.Fields("PROFORMNAME").Value.ToString.Trim
                vbankemet = orsProcessed.Fields("BANKEMET").Value.ToString.Trim.Replace("'", "''")

                'Par remittancecalculationchain 13/01/2009 début
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements unitaire vts
                stunitremittance = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vdunitremittance", "NO")
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements payeur unitaire
                stMetropoleremittance = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vdmetropolitanremittance", "NO")
                'On lit le contenu du profil client, permet de savoir si nous avons les bons paiements unitaires pour le cas c'est paiement urgent
                stmakeunitremittanceifurgentpayment = MyBase.GetValueProfilEx(Service_Name, Dsn_App, vprofilename, "Vdmakeunitremittanceifurgentpayment", "NO")

                If String.Compare(stunitremittance, "YES") <> 0 Then
                    If String.Compare(stMetropoleremittance, "YES") <> 0 Then
                        'Construction de la deuxieme requete
                        osqlWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.FINALITY,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        ' Type 2 matches the "2" given to m_SetTabEnv and m_SetFirstRegroupment.
                        osqlWhere.Append("' and DTSPAYVIR.VIR_TYPE=2 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and DTSPAYCPTE.COMPTE = DTSPAYVIR.ACCT_FROM AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR ")
                        ' This is the same urgent split as in the VTS pass: grouped queries keep
                        ' EXECPRIORIT=0 and the EXECPRIORIT=1 rows go to the urgent unit query below.
                        ' Other priority values are picked by neither.
                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If
                        Call m_MakeSecondLevelGroupmentVdom(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        ' The builder is emptied so the next query starts from nothing.
                        osqlWhere.Remove(0, osqlWhere.Length)

                    Else 'Remise métropole cochée

                        osqlWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.FINALITY,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,DTSPAYBENEF,DTSPAYAGENCE,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV   where DTSPAYVIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and DTSPAYVIR.VIR_TYPE=2 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and DTSPAYCPTE.COMPTE = DTSPAYVIR.ACCT_FROM and DTSPAYBENEF.BENEF_NAME=DTSPAYVIR.PAYE and DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and (DTSPAYAGENCE.CODEPAYS='FR' and COALESCE(DTSPAYBENEF.BENEF_BANK_COUNTRY,'FR')='FR' and DTSPAYVIR.CURRENCY_AMOUNT='EUR') AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR")
                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If
                        Call m_MakeSecondLevelGroupmentVdom(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)

                        'Construction de la deuxieme requete International
                        osqlWhere.Append("select DTSPAYVIR.IDTRSVIR,DTSPAYCPTE.CODEAGENCE,DTSPAYVIR.DONORDRE,DTSPAYVIR.PAYEUR,DTSPAYVIR.ACCT_FROM,DTSPAYVIR.OP_DATE,DTSPAYVIR.VAL_DATE,DTSPAYVIR.CURRENCY_AMOUNT,DTSPAYVIR.FINALITY,DTSPAYVIR.EXECPRIORIT,DTSPAYVIR.EXECRTGS,DTSPAYVIR.IMP_FRAIS from DTSPAYVIR,DTSPAYCPTE,DTSPAYBENEF,DTSPAYAGENCE,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV   where DTSPAYVIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and DTSPAYVIR.VIR_TYPE=2 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        osqlWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        ' This is the negation of the metropole test above. A NULL beneficiary bank country
                        ' counts as FR in both; a row with a NULL in another tested column satisfies
                        ' neither. DTSPAYBENEF is joined on BENEF_NAME=PAYE, so a
                        ' transfer with no matching beneficiary is left out of both queries. One
                        ' whose name matches several beneficiary rows comes back once per match.
                        osqlWhere.Append("' and DTSPAYCPTE.COMPTE=DTSPAYVIR.ACCT_FROM and DTSPAYBENEF.BENEF_NAME=DTSPAYVIR.PAYE and DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and not (DTSPAYAGENCE.CODEPAYS='FR' and COALESCE(DTSPAYBENEF.BENEF_BANK_COUNTRY,'FR')='FR' and DTSPAYVIR.CURRENCY_AMOUNT='EUR') AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR ")
                        If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                            osqlWhere.Append(" and DTSPAYVIR.EXECPRIORIT=0")
                        End If
                        Call m_MakeSecondLevelGroupmentVdom(p_oCmd, vprofilename, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)
                    End If
                    If String.Compare(stmakeunitremittanceifurgentpayment, "YES") = 0 Then
                        'Construction de la deuxieme requete
                        osqlWhere.Append("select DTSPAYVIR.IDTRSVIR from DTSPAYVIR,(")
                        osqlWhere.Append(stabEnv)
                        osqlWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                        osqlWhere.Append(Entity_Name)
                        osqlWhere.Append("' and DTSPAYVIR.VIR_TYPE=2 ")
                        If (p_lngIdBatch = 0) Then
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                        Else
                            osqlWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                            osqlWhere.Append(p_lngIdBatch.ToString)
                        End If
                        osqlWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                        osqlWhere.Append(vidprofil)
                        ' As in the VTS pass, this takes the profile and issuing bank of the row.
                        osqlWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                        osqlWhere.Append(vbankemet)
                        osqlWhere.Append("' and DTSPAYVIR.EXECPRIORIT=1 AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR ")

                        Call m_MakeSecondLevelGroupmentUnitaryVdom(p_oCmd, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                        osqlWhere.Remove(0, osqlWhere.Length)
                    End If
                Else
                    'Construction de la deuxieme requete
                    osqlWhere.Append("select DTSPAYVIR.IDTRSVIR from DTSPAYVIR,(")
                    osqlWhere.Append(stabEnv)
                    osqlWhere.Append(") TABENV  where DTSPAYVIR.VPNAME='")
                    osqlWhere.Append(Entity_Name)
                    osqlWhere.Append("' and DTSPAYVIR.VIR_TYPE=2 ")
                    If (p_lngIdBatch = 0) Then
                        osqlWhere.Append(" and DTSPAYVIR.IDBATCH IS NULL ")
                    Else
                        osqlWhere.Append(" and DTSPAYVIR.IDBATCH = ")
                        osqlWhere.Append(p_lngIdBatch.ToString)
                    End If
                    osqlWhere.Append(" and DTSPAYVIR.IDPROFIL=")
                    osqlWhere.Append(vidprofil)
                    ' This takes every transfer of the profile and issuing bank for unit remittances.
                    osqlWhere.Append(" and DTSPAYVIR.BANKEMET=N'")
                    osqlWhere.Append(vbankemet)
                    osqlWhere.Append("' AND DTSPAYVIR.IDTRSVIR = TABENV.IDTRSVIR ")

                    Call m_MakeSecondLevelGroupmentUnitaryVdom(p_oCmd, osqlWhere.ToString, p_iCompteurRemise, p_oRptFile)
                    osqlWhere.Remove(0, osqlWhere.Length)
                End If
                'Par remittancecalculationchain 13/01/2009 fin
                orsProcessed.MoveNext()
            End While

            'Fermeture du recordset
            orsProcessed.Close()
            orsProcessed = Nothing

            'Nettoyage compteurs et objets
            osqlSelect = Nothing
            osqlWhere = Nothing
            'Retour
            m_ProcessRemiseVdom = True

        Catch excpt As Exception
            osqlSelect = Nothing
            osqlWhere = Nothing
            ' The recordset may still be open at this point, so it is released before raising.
            FreeDbContext(orsProcessed, Nothing, Nothing, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                ' Code 11003 marks the VTD pass. As in the VTS pass, only the first reported error
                ' carries the stack trace.
                RaiseComException("[11003]" + excpt.Message + "<!--" + excpt.StackTrace + "-->")
            Else
                RaiseComException("[11003]" + excpt.Message)
            End If
        End Try
    End Function
End Class

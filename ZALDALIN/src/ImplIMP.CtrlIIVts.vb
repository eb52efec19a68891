Imports System.Text
Imports System.IO

Partial Public Class ImplIMP
    Inherits BASE

    Private Sub m_CtrlII_vts(ByRef p_hashType As Hashtable, _
                             ByRef p_hashVal As Hashtable, _
                             ByRef p_oCmd As ADODB.Command, _
                             ByRef p_blnSuccess As Boolean, _
                             ByRef p_hwdRjFile As StreamWriter, _
                             ByVal p_i As Integer, _
                             ByVal p_lngIdBatch As Long)

        ' VARIABLE -----------------------------------------------------------------------------
        Dim l_AsbSQLSelect As New StringBuilder("", 4096)
        Dim l_AsbSQLInsert As New StringBuilder("", 4096)
        Dim l_AsbSQLValues As New StringBuilder("", 4096)

        Dim l_strChamp As String = ""

        Dim l_oRs As ADODB.Recordset = Nothing

        Dim l_strProfilName As String = Nothing

        Dim l_strNonResidentFrom As String = Nothing
        Dim l_strNonResidentTo As String = Nothing

        Dim l_strCodePaysFrom As String = Nothing
        Dim l_strBankCodeFrom As String = Nothing
        Dim l_strCodePaysTo As String = Nothing

        Dim l_intLgMax As Integer
        Dim i As Integer
        Dim l_blnBE_amount_parameter(12) As Boolean

        Dim l_lngId As Long

        Dim l_enumerator_AML As IDictionaryEnumerator = Nothing
        Dim l_strAML_Name As String = ""
        Dim l_strAML_Address1 As String = ""
        Dim l_strAML_City As String = ""
        ' FIN VARIABLE -------------------------------------------------------------------------

        '-- Dans cette Fonction, on effectue toutes les verifications des champs + les insertions
        '   de la transaction dans la table des credits

        Try
            '-----------------------------------------CONTROLES-----------------------------------------------
            'Verifier le type du record ----------------------------------------------------
            l_strChamp = p_hashVal("VIR_TYPE").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                If String.Compare(l_strChamp, "1") <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'Banque à débiter --------------------------------------------------------------
            l_strChamp = p_hashVal("BANKEMET").ToString()
            If Not String.IsNullOrEmpty(l_strChamp) Then
                'Building the SQL request ------------------------------------------
                l_AsbSQLSelect.Append("SELECT VPNAME from DTSPAYPARTIES where VPNAME = N'")
                l_AsbSQLSelect.Append(l_strChamp.Trim().Replace("'", "''"))
                l_AsbSQLSelect.Append("' and TYPE_PARTENAIRE = 1")

                Try
                    p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                    l_oRs = p_oCmd.Execute()
                    l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
                Catch Exp As Exception
                    l_oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If

                l_oRs.Close()
                l_oRs = Nothing
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Type de la transaction + categorie + Profil---------------------------------------
            If String.IsNullOrEmpty(p_hashVal("IDCAT").ToString()) Then
                p_hashVal("IDCAT") = ""
            End If


            Dim l_strIdCat As String = p_hashVal("IDCAT").ToString()
            If l_strIdCat.Length > 0 Then
                Dim l_lngIdCat As Long
                If Not Long.TryParse(l_strIdCat, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, l_lngIdCat) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
                l_strIdCat = l_lngIdCat.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            'Building the SQL request ----------------------------------------------
            l_AsbSQLSelect.Append("SELECT DTSPAYCAT_TRANS_PAY.IDCAT,DTSPAYPROFIL_PAY.IDPROFIL,DTSPAYPROFIL_PAY.PROFORMNAME" & _
                " FROM DTSPAYPARTIES LEFT OUTER JOIN DTSPAYCAT_TRANS_PAY ON (DTSPAYPARTIES.VPNAME=DTSPAYCAT_TRANS_PAY.VPNAME AND TYPETRANS=1 and IDCAT=")
            l_AsbSQLSelect.Append(l_strIdCat)
            l_AsbSQLSelect.Append(") LEFT OUTER JOIN DTSPAYPROFIL_PAY ON (DTSPAYPROFIL_PAY.TYPETRANS=1 AND DTSPAYPROFIL_PAY.CATEGORIE = ")
            l_AsbSQLSelect.Append(l_strIdCat)
            l_AsbSQLSelect.Append(" AND " & _
                "DTSPAYPARTIES.VPNAME=DTSPAYPROFIL_PAY.VPNAME" & _
                " AND (CODEAGENCE=N'")
            l_AsbSQLSelect.Append(p_hashVal("BANKEMET").ToString().Trim().Replace("'", "''"))
            l_AsbSQLSelect.Append("' OR CODEAGENCE=N'*')" & _
                ")" & _
                " WHERE DTSPAYPARTIES.VPNAME='")
            l_AsbSQLSelect.Append(Entity_Name)
            l_AsbSQLSelect.Append("'" & _
                " ORDER BY CODEAGENCE DESC")

            Try
                p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                l_oRs = p_oCmd.Execute()
                l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
            Catch Exp As Exception
                l_oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End Try

            'Check the existance of the category --------------------------------
            If l_oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Check whether a profile is attached to the category
            If String.IsNullOrEmpty(l_oRs.Fields("PROFORMNAME").Value.ToString()) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            l_strProfilName = l_oRs.Fields("PROFORMNAME").Value.ToString()
            p_hashVal("IDPROFIL") = l_oRs.Fields("IDPROFIL").Value.ToString()

            If Debug Then
                Console.WriteLine("Process payment profile -> name:[{0}], id:[{1}]", l_strProfilName, p_hashVal("IDPROFIL").ToString())
            End If

            'Free the recordset
            l_oRs.Close()
            l_oRs = Nothing

            'check for duplicate transaction 
            If m_blnCtrlDublicateTrn = True Then
                Dim l_blnDuplicacteRef As Boolean
                Dim l_blnDuplicacteAmount As Boolean
                Dim l_blnDuplicacteCurr As Boolean
                Dim l_blnDuplicacteBcr As Boolean
                Dim l_blnDuplicacteDate As Boolean
                Dim l_blnDuplicacteDbit As Boolean

                l_blnDuplicacteRef = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicateref", True)
                l_blnDuplicacteAmount = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicateamount", True)
                l_blnDuplicacteCurr = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicatecur", True)
                l_blnDuplicacteBcr = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicatepaye", True)
                l_blnDuplicacteDate = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicatedateope", True)
                l_blnDuplicacteDbit = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtctrlduplicatecptedeb", True)

                If m_CheckDuplicateTrn(l_blnDuplicacteRef, l_blnDuplicacteAmount, l_blnDuplicacteCurr, l_blnDuplicacteBcr, _
                                       l_blnDuplicacteDate, l_blnDuplicacteDbit, "1", p_oCmd, p_hashVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DUPLICATE_TRN", p_hashVal("REFERENCE").ToString(), p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'Donneur d'ordre --------------------------------------------------
            l_strChamp = p_hashVal("DONORDRE").ToString()
            If Not String.IsNullOrEmpty(l_strChamp) Then

                'Building the SQL request ---------------------------------------------------------
                l_AsbSQLSelect.Append("SELECT NONRESIDENT FROM DTSPAYPARTIES where VPNAME = N'")
                l_AsbSQLSelect.Append(l_strChamp.Trim().Replace("'", "''"))
                l_AsbSQLSelect.Append("'")

                Try
                    p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                    l_oRs = p_oCmd.Execute()
                    l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
                Catch Exp As Exception
                    l_oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    If String.IsNullOrEmpty(l_oRs.Fields("NONRESIDENT").Value.ToString()) Then
                        l_strNonResidentFrom = "0"
                    Else
                        l_strNonResidentFrom = CInt(l_oRs.Fields("NONRESIDENT").Value).ToString
                    End If
                    l_oRs.Close()
                    l_oRs = Nothing
                End If

            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If


            'Population du Pays du beneficiaire
            l_strChamp = p_hashVal("PAYE").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            l_AsbSQLSelect.Append("SELECT NONRESIDENT,NOM,ADRESSE1,VILLE FROM DTSPAYPARTIES where VPNAME = N'")
            l_AsbSQLSelect.Append(l_strChamp.Trim().Replace("'", "''"))
            l_AsbSQLSelect.Append("' AND TYPE_PARTENAIRE <> 1")

            Try
                p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                l_oRs = p_oCmd.Execute()
                l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
            Catch Exp As Exception
                l_oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End Try

            If l_oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                l_strNonResidentTo = String.Copy(l_oRs.Fields("NONRESIDENT").Value.ToString())

                If l_oRs.Fields("NOM").Value IsNot DBNull.Value Then
                    l_strAML_Name = l_oRs.Fields("NOM").Value.ToString()
                End If

                If l_oRs.Fields("ADRESSE1").Value IsNot DBNull.Value Then
                    l_strAML_Address1 = l_oRs.Fields("ADRESSE1").Value.ToString()
                End If

                If l_oRs.Fields("VILLE").Value IsNot DBNull.Value Then
                    l_strAML_City = l_oRs.Fields("VILLE").Value.ToString()
                End If

                l_oRs.Close()
                l_oRs = Nothing

            End If

            'Payeur
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtonbehalfof", "NO"), "YES") = 0 Then
                l_strChamp = p_hashVal("PAYEUR").ToString()
                If Not String.IsNullOrEmpty(l_strChamp) Then

                    If String.Compare(l_strChamp.Trim, p_hashVal("DONORDRE").ToString().Trim()) <> 0 Then

                        'Building the SQL request ---------------------------------------------------------
                        l_AsbSQLSelect.Append("SELECT NONRESIDENT FROM DTSPAYPARTIES where VPNAME = N'")
                        l_AsbSQLSelect.Append(l_strChamp.Trim().Replace("'", "''"))
                        l_AsbSQLSelect.Append("'")

                        Try
                            p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                            l_oRs = p_oCmd.Execute()
                            l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
                        Catch Exp As Exception
                            l_oRs = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oRs.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            If String.IsNullOrEmpty(l_oRs.Fields("NONRESIDENT").Value.ToString()) Then
                                l_strNonResidentFrom = "0"
                            Else
                                l_strNonResidentFrom = CInt(l_oRs.Fields("NONRESIDENT").Value).ToString
                            End If
                            l_oRs.Close()
                            l_oRs = Nothing
                        End If
                    End If
                Else
                    p_hashVal("PAYEUR") = p_hashVal("DONORDRE").ToString()
                End If
            Else
                p_hashVal("PAYEUR") = p_hashVal("DONORDRE").ToString()
            End If


            'Compte a debiter a partir du code du payeur ou donneur d'ordre ---------------
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtdebitaccountholder", "NO"), "YES") = 0 Then

                'Building the SQL request ------------------------------------------------------------
                'AR644 : Modification of the SQL request to get Banque name (LIBBANK)
                l_AsbSQLSelect.Append("SELECT CODEPAYS,LIBBANK,DTSPAYCPTE.COMPTE FROM DTSPAYCPTE,DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE AND VPNAME = N'")
                l_AsbSQLSelect.Append(p_hashVal("DONORDRE").ToString().Replace("'", "''"))
                l_AsbSQLSelect.Append("' AND (COMPTE=N'")
                l_AsbSQLSelect.Append(p_hashVal("ACCT_FROM").ToString().Replace("'", "''"))
                l_AsbSQLSelect.Append("' OR CRITERE_ECLATEMENT=N'")
                l_AsbSQLSelect.Append(p_hashVal("ACCT_FROM").ToString().Trim().Replace("'", "''"))
                l_AsbSQLSelect.Append("')")
            Else

                'Building the SQL request ------------------------------------------------------------
                'AR644 : Modification of the SQL request to get Banque name (LIBBANK)
                l_AsbSQLSelect.Append("SELECT CODEPAYS,LIBBANK,DTSPAYCPTE.COMPTE FROM DTSPAYCPTE,DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE and VPNAME = N'")
                l_AsbSQLSelect.Append(p_hashVal("PAYEUR").ToString().Replace("'", "''"))
                l_AsbSQLSelect.Append("' and (COMPTE=N'")
                l_AsbSQLSelect.Append(p_hashVal("ACCT_FROM").ToString().Replace("'", "''"))
                l_AsbSQLSelect.Append("' OR CRITERE_ECLATEMENT=N'")
                l_AsbSQLSelect.Append(p_hashVal("ACCT_FROM").ToString().Trim().Replace("'", "''"))
                l_AsbSQLSelect.Append("')")
            End If

            Try
                p_oCmd.CommandText = l_AsbSQLSelect.ToString
                l_oRs = p_oCmd.Execute()
                l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
            Catch Exp As Exception
                l_oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End Try

            If l_oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else

                'Get compte funded
                'Acct_funded corresponds to compte
                p_hashVal("ACCT_FROM") = l_oRs.Fields("COMPTE").Value.ToString().Trim()

                'Get code pays du compte débité
                l_strCodePaysFrom = String.Copy(l_oRs.Fields("CODEPAYS").Value.ToString().Trim().ToString())

                'Check if the country of the debited account is in the SEPA zone
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtPAYMULmode", ""), "SEPA") = 0 Then
                    If Not IsCountryInSEPAZone(l_strCodePaysFrom) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

                'Get code banque du compte débité
                l_strBankCodeFrom = String.Copy(l_oRs.Fields("LIBBANK").Value.ToString().Trim().ToString())

                l_oRs.Close()
                l_oRs = Nothing

                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtalldebitaccount", "NO"), "NO") = 0 Then
                    If String.Compare(l_strBankCodeFrom, p_hashVal("BANKEMET").ToString().Trim()) <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DEBITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            'Nom du bénéficiaire
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtbeneficiary", "NO"), "YES") = 0 Then

                l_strChamp = p_hashVal("BENEF_NAME").ToString()
                If String.IsNullOrEmpty(l_strChamp) Then
                    p_hashVal("BENEF_NAME") = p_hashVal("PAYE").ToString()
                Else
                    If String.Compare(l_strChamp.Trim(), p_hashVal("PAYE").ToString().Trim()) <> 0 Then
                        'Building the sql request
                        l_AsbSQLSelect.Append("SELECT VPNAME FROM DTSPAYPARTIES WHERE VPNAME = N'")
                        l_AsbSQLSelect.Append(l_strChamp.Trim().Replace("'", "''"))
                        l_AsbSQLSelect.Append("' and TYPE_PARTENAIRE <> 1")

                        Try
                            p_oCmd.CommandText = l_AsbSQLSelect.ToString()
                            l_oRs = p_oCmd.Execute()
                            l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
                        Catch Exp As Exception
                            l_oRs = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oRs.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_BENEF_INEXIST", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            l_oRs.Close()
                            l_oRs = Nothing
                        End If
                    End If
                End If
            Else
                p_hashVal("BENEF_NAME") = p_hashVal("PAYE").ToString()
            End If

            'Controles de l'intermédiaire
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtintermediary", "NO"), "YES") = 0 Then

                'Code BIC
                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtintermediarybic", "NO") = "YES" Then

                    l_strChamp = p_hashVal("INT_BANK_BIC_CODE").ToString()
                    If l_strChamp.Length > 0 Then
                        If (l_strChamp.Length <> 8) And (l_strChamp.Length <> 11) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_CODE_", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    End If
                End If

                'Coordonnees de la banque intermediaire
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtintermediaryadress", "NO"), "YES") = 0 Then

                    If p_hashVal("COORDONES").ToString().Length > 140 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_COO", "", p_hwdRjFile, "vts")
                        Exit Sub
                    End If
                Else
                    p_hashVal("COORDONES") = ""
                End If
            End If


            'Compte a crediter
            l_strChamp = p_hashVal("ACCT_TO").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTE_ACREDIT_NR", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Building the SQL request ------------------------------------------------------------
            'AR644 : Modification of the SQL request to get Banque name (LIBBANK)
            l_AsbSQLSelect.Append("SELECT CODEPAYS,LIBBANK FROM DTSPAYCPTE,DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE AND VPNAME = N'")
            l_AsbSQLSelect.Append(p_hashVal("PAYE").ToString().Replace("'", "''"))
            l_AsbSQLSelect.Append("' and COMPTE=N'")
            l_AsbSQLSelect.Append(l_strChamp.Replace("'", "''"))
            l_AsbSQLSelect.Append("'")

            Try
                p_oCmd.CommandText = l_AsbSQLSelect.ToString
                l_oRs = p_oCmd.Execute()
                l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
            Catch Exp As Exception
                l_oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", Exp.Message, p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End Try

            If l_oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTE_ACREDIT_IN", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                l_strCodePaysTo = l_oRs.Fields("CODEPAYS").Value.ToString().Trim()

                'Check if the country of the credited account is in the SEPA zone
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtPAYMULmode", ""), "SEPA") = 0 Then
                    If Not IsCountryInSEPAZone(l_strCodePaysTo) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

                l_oRs.Close()
                l_oRs = Nothing
            End If

            'Debit credit account has to be different
            If String.Compare(p_hashVal("ACCT_FROM").ToString().Trim(), l_strChamp.Trim()) = 0 _
            AndAlso _
            String.Compare(p_hashVal("ACCT_TO_CURRENCY").ToString().Trim(), p_hashVal("ACCT_FROM_CURRENCY").ToString().Trim()) = 0 _
            Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_DIFF_CPTCR", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Only domestic payment possible
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vttype", 0) = 0 Then
                If String.Compare(l_strCodePaysFrom, l_strCodePaysTo) <> 0 _
                AndAlso _
                Not IsDomesticPayment(l_strCodePaysFrom, l_strCodePaysTo, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtDebitedCreditedAccountCountryRules", "")) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'User reference
            l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtuserreference", 128)

            l_strChamp = p_hashVal("USER_REFERENCE").ToString()
            If (l_intLgMax > 0 And String.IsNullOrEmpty(l_strChamp)) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            ElseIf l_strChamp.Length > l_intLgMax Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Payment reference
            l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtreference", 16)

            l_strChamp = p_hashVal("REFERENCE").ToString()
            If (l_intLgMax > 0 And String.IsNullOrEmpty(l_strChamp)) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            ElseIf l_strChamp.Length > l_intLgMax Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Montant
            l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtamount", 0)

            l_strChamp = p_hashVal("AMOUNT").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                Try
                    l_strChamp = CDbl(l_strChamp).ToString()
                Catch Exp As InvalidCastException
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                If l_strChamp.Length > l_intLgMax Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
                If Not IsValidAmount(l_strChamp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'Code Devise
            l_strChamp = p_hashVal("CURRENCY_AMOUNT").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                If Not IsCurrencyCode(l_strChamp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'Control Us exterritoriality THP AML.OFAC
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtcontrolUSthp", 0) = 1 Then
                If String.Compare(p_hashVal("CURRENCY_AMOUNT").ToString(), "USD") = 0 OrElse String.Compare(l_strCodePaysTo, "US") = 0 Then

                    If l_strAML_Name.Length < 4 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR1", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    If l_strAML_Address1.Length < 3 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR2", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    If l_strAML_City.Length < 3 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AML_ERR3", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                End If
            End If

            'Montant en devise
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtcurrencytransfert", "NO")
                Case "YES"
                    Select Case p_hashVal("MONTANTENDEVT").ToString()
                        Case "1", "0"
                        Case Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_EXPRESSION_D", "", p_hwdRjFile, "vts")
                            Exit Sub
                    End Select
                Case Else
                    If m_blnStrictCtrl Then
                        If String.IsNullOrEmpty(p_hashVal("MONTANTENDEVT").ToString()) OrElse String.Compare(p_hashVal("MONTANTENDEVT").ToString(), "0") = 0 Then

                        Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_EXPRESSION_DU", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    End If
                    p_hashVal("MONTANTENDEVT") = "0"
            End Select

            'Date
            l_strChamp = p_hashVal("OP_DATE").ToString()
            If String.IsNullOrEmpty(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            Else
                If Not IsValidDate(l_strChamp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    If m_CtrlOpDate(l_strChamp, p_oCmd, p_hashVal, p_i, p_hwdRjFile, "vts") Then
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            'Date Valeur
            l_strChamp = p_hashVal("VAL_DATE").ToString()
            If Not IsValidDate(l_strChamp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Finality
            l_strChamp = p_hashVal("FINALITY").ToString()
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinality", "NO"), "YES") = 0 Then
                Dim l_blnCheck As Boolean = False
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinalitystandard", "NO"), "YES") = 0 Then
                    If String.Compare(l_strChamp, "0") = 0 Then
                        l_blnCheck = True
                    End If
                End If
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinalitysecurities", "NO"), "YES") = 0 Then
                    If String.Compare(l_strChamp, "25") = 0 Then
                        l_blnCheck = True
                    End If
                End If
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinalityforeignexchange", "NO"), "YES") = 0 Then
                    If String.Compare(l_strChamp, "26") = 0 Then
                        l_blnCheck = True
                    End If
                End If
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinalitycash", "NO"), "YES") = 0 Then
                    If String.Compare(l_strChamp, "30") = 0 Then
                        l_blnCheck = True
                    End If
                End If
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfinalityintc", "NO"), "YES") = 0 Then
                    If String.Compare(l_strChamp, "34") = 0 Then
                        l_blnCheck = True
                    End If
                End If

                If Not l_blnCheck Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            'Motif
            l_strChamp = p_hashVal("MOTIF").ToString()
            l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtreason", 0)

            If String.IsNullOrEmpty(l_strChamp) Then
                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtreasonmandatory", "NO"), "YES") = 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_OBLIG", "", p_hwdRjFile, "vts")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    p_hashVal("MOTIF") = ""
                End If
            ElseIf l_strChamp.Length > l_intLgMax Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Imputation des frais
            l_strChamp = p_hashVal("IMP_FRAIS").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfees", "NO")
                Case "YES"
                    If String.IsNullOrEmpty(l_strChamp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        Select Case l_strChamp
                            Case "1"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfeespayor", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "2"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfeespayee", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "3"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfeesshare", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vts")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    End If
                Case Else
                    If m_blnStrictCtrl Then
                        If String.IsNullOrEmpty(l_strChamp) Then

                        Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES_", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                    p_hashVal("IMP_FRAIS") = "0"
            End Select

            'Mode de règlement
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtpaymentmode", "NO")
                Case "YES"
                    l_strChamp = p_hashVal("REG_MODE").ToString()
                    If String.IsNullOrEmpty(l_strChamp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGL", "", p_hwdRjFile, "vts")
                        Exit Sub
                    Else

                        Select Case l_strChamp
                            Case "1"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtpaymentmodest", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vts")
                                    Exit Sub
                                End If
                            Case "2"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtpaymentmodechqour", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vts")
                                    Exit Sub
                                End If
                            Case "3"
                                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtpaymentmodechqben", "NO"), "NO") = 0 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vts")
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vts")
                                Exit Sub
                        End Select
                    End If
                Case Else
                    p_hashVal("REG_MODE") = "0"
            End Select

            'Achat de Devise(s)
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtachatdevises", "NO")
                Case "YES"
                    Select Case p_hashVal("ACHAT_PREALABLE").ToString()
                        Case "0", "1"
                        Case Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACHAT_DE_DEV", "", p_hwdRjFile, "vts")
                            Exit Sub
                    End Select
                Case Else
                    If m_blnStrictCtrl Then
                        If String.IsNullOrEmpty(p_hashVal("ACHAT_PREALABLE").ToString()) Then
                        Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACHAT_DE_DE", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    End If
            End Select

            Select Case p_hashVal("ACHAT_PREALABLE").ToString()
                Case "1"
                    l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtachatdevisesreference", 0)
                    If p_hashVal("REF_CONTRACTCHANGE").ToString().Length > l_intLgMax Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFER", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                        Exit Sub
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(p_hashVal("REF_CONTRACTCHANGE").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_CON", "", p_hwdRjFile, "vts")
                        Exit Sub
                    End If
            End Select

            'Date de l'achat
            Select Case p_hashVal("ACHAT_PREALABLE").ToString()
                Case "1"
                    l_strChamp = p_hashVal("DATE_ACHAT").ToString()
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If Not IsValidDate(l_strChamp) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_D", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(p_hashVal("DATE_ACHAT").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DACHAT_", "", p_hwdRjFile, "vts")
                        Exit Sub
                    End If
            End Select

            'Taux de change
            Select Case p_hashVal("ACHAT_PREALABLE").ToString()
                Case "1"
                    l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vttauxdechange", 0)
                    l_strChamp = CDbl(p_hashVal("TAUX_CHANGE")).ToString()
                    If l_strChamp.Length > l_intLgMax Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TA", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                        Exit Sub
                    Else
                        If Not IsValidRate(l_strChamp.Replace(",", ".")) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TAUX_DE_CHANG", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(p_hashVal("TAUX_CHANGE").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TAUX_DE_CHANGE", "", p_hwdRjFile, "vts")
                        Exit Sub
                    End If
            End Select

            'Avis au payé
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtpayeenotice", "NO")
                Case "YES"
                    l_strChamp = p_hashVal("ALERTBENEF").ToString()
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If (l_strChamp <> "0" AndAlso l_strChamp <> "1") Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEME", "", p_hwdRjFile, "vts")
                            Exit Sub
                        End If
                    Else
                        p_hashVal("ALERTBENEF") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ALERTBENEF").ToString()) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_AVERTISSEMEN", "", p_hwdRjFile, "vts")
                        Exit Sub
                    End If
                    p_hashVal("ALERTBENEF") = "0"

            End Select

            'Mode avertissement(=1)
            If String.Compare(p_hashVal("ALERTBENEF").ToString(), "1") = 0 Then
                Select Case p_hashVal("ALERTBENEFMODE").ToString()
                    Case "1", "2", "3", "4", "5"
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_AVERTI", "", p_hwdRjFile, "vts")
                        Exit Sub
                End Select
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFMODE").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DAVERT", "", p_hwdRjFile, "vts")
                    Exit Sub
                End If
                p_hashVal("ALERTBENEFMODE") = "0"
            End If

            'Coordonnees d'avertissement
            If String.Compare(p_hashVal("ALERTBENEFMODE").ToString(), "0") <> 0 Then
                If String.IsNullOrEmpty(p_hashVal("ALERTBENEFWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVE", "", p_hwdRjFile, "vts")
                    Exit Sub
                End If
            Else
                If Not String.IsNullOrEmpty(p_hashVal("ALERTBENEFWITH").ToString()) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NUMERO_DAVER", "", p_hwdRjFile, "vts")
                    Exit Sub
                End If
            End If

            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vttype", 0) = 1 Then
                'Instructions bilaterales
                l_strChamp = p_hashVal("INSTBILAT").ToString()
                l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtinstrbilaterale", 0)
                If Not String.IsNullOrEmpty(l_strChamp) Then
                    If l_strChamp.Length > l_intLgMax Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_INS", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            l_strChamp = p_hashVal("REGINCONTRAT").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtintracompanypayment", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_P", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal("REGINCONTRAT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) AndAlso String.Compare(l_strChamp, "0") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PA", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
            End Select

            'Instruction de paie a compenser
            l_strChamp = p_hashVal("PAYACOMPENS").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtacompenser", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PAI", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal("PAYACOMPENS") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) AndAlso String.Compare(l_strChamp, "0") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_PAIE", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    p_hashVal("PAYACOMPENS") = "0"
            End Select

            'Execution prioritaire
            l_strChamp = p_hashVal("EXECPRIORIT").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtexecutionprioritary", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_E", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal("EXECPRIORIT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) AndAlso String.Compare(l_strChamp, "0") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EX", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    p_hashVal("EXECPRIORIT") = "0"
            End Select

            'Enregistrement sous contrat
            l_strChamp = p_hashVal("REGCONTRAT").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtcorptrade", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_D", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal("REGCONTRAT") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_DE", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    p_hashVal("REGCONTRAT") = "0"
            End Select

            'Execution Rtgs
            l_strChamp = p_hashVal("EXECRTGS").ToString()
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtexecutionRTGS", "NO")
                Case "YES"
                    If Not String.IsNullOrEmpty(l_strChamp) Then
                        If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXE", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        p_hashVal("EXECRTGS") = "0"
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) AndAlso String.Compare(l_strChamp, "0") <> 0 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_EXEC", "", p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
            End Select

            If String.Compare(l_strChamp, "1") = 0 And String.Compare(p_hashVal("PAYACOMPENS").ToString(), "1") = 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INSTRUCTION_A", "", p_hwdRjFile, "vts")
                p_blnSuccess = False
                Exit Sub
            End If

            'Economic Reason Motif
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtPAYMULmode", ""), "CRG") <> 0 Then

                l_strChamp = p_hashVal("ECO_MOTIF").ToString()

                Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                    Case "YES"
                        If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                If (String.Compare(l_strCodePaysFrom, "ES") = 0) Then
                                    If Not IsEcomotifES(l_strChamp, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vtopenecoreason", "NO")) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                Else
                                    If Not IsEcomotif(l_strChamp, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vtopenecoreason", "NO")) Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    Case Else
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(l_strChamp) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                End Select

                'Pays de la contre-partie
                l_strChamp = p_hashVal("COUNTRY").ToString()
                Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtcountry", "NO")
                    Case "YES"
                        If Not String.IsNullOrEmpty(l_strChamp) Then
                            If (String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0) _
                            AndAlso _
                            Not IsCountryCode(l_strChamp) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        End If
                    Case Else
                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString()) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vts")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                End Select

                'Texte Libre
                l_strChamp = p_hashVal("TEXTELIBRE").ToString()
                l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfreetext", 0)
                If Not String.IsNullOrEmpty(l_strChamp) Then
                    If l_strChamp.Length > l_intLgMax Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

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

                If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtdecdirect", "NO"), "YES") = 0 Then
                    If Not String.IsNullOrEmpty(p_hashVal("DIRECT_DECLARANT").ToString()) Then
                        Select Case p_hashVal("DIRECT_DECLARANT").ToString()
                            Case "0", "1"
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VALEUR_DECLARANT_DIRECT_INCORRECTE", "", p_hwdRjFile, "vts")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    Else
                        p_hashVal("DIRECT_DECLARANT") = "0"
                    End If
                Else
                    p_hashVal("DIRECT_DECLARANT") = "0"
                End If

                If String.Compare(p_hashVal("DIRECT_DECLARANT").ToString(), "0") = 0 Then

                    If String.Compare(l_strCodePaysFrom, "FR") = 0 Then
                        'Economic Reason
                        Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                            Case "YES"
                                If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                    If Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                        If Not IsEcomotif(p_hashVal("MOTIF_ECO1").ToString(), GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vtopenecoreason", "NO")) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Case Else
                                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                        End Select

                        'Pays
                        Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtcountry", "NO")
                            Case "YES"
                                If Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString()) Then
                                    If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                        If Not IsCountryCode(p_hashVal("COUNTRY").ToString()) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Case Else
                                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString()) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                        End Select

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
                    ElseIf String.Compare(l_strCodePaysFrom, "ES") = 0 Then
                        'Economic Reason
                        Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                            Case "YES"
                                If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                    If Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                        If Not IsEcomotifES(p_hashVal("MOTIF_ECO1").ToString(), GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vtopenecoreason", "NO")) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            Case Else
                                If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                                    p_blnSuccess = False
                                    Exit Sub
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
                        p_hashVal("COUNTRY") = ""
                    Else
                        If String.Compare(l_strCodePaysFrom, "BE") = 0 Then
                            For i = 1 To GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEseries", 0)
                                If String.IsNullOrEmpty(p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()) And _
                                   String.IsNullOrEmpty(p_hashVal("AMOUNT" & i.ToString() & "").ToString()) And _
                                   String.IsNullOrEmpty(p_hashVal("DATE" & i.ToString() & "").ToString()) Then
                                    l_blnBE_amount_parameter(i) = False
                                Else
                                    l_blnBE_amount_parameter(i) = True
                                End If
                            Next

                            For i = 1 To GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEseries", 0)
                                If l_blnBE_amount_parameter(i) Then
                                    Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                                        Case "YES"
                                            If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                                l_strChamp = p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()
                                                If Not String.IsNullOrEmpty(l_strChamp) Then
                                                    If Not IsEcomotifBLIC(l_strChamp) Then
                                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                                        p_blnSuccess = False
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        Case Else
                                            If Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO" & i.ToString() & "").ToString()) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                    End Select

                                    'Montant
                                    If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEamount", "NO"), "YES") = 0 Then
                                        l_strChamp = p_hashVal("AMOUNT" & i.ToString() & "").ToString()
                                        If String.IsNullOrEmpty(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        Else
                                            If Not IsValidAmount(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If
                                    End If

                                    'Date
                                    If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEdate", "NO"), "YES") = 0 Then
                                        l_strChamp = p_hashVal("DATE" & i.ToString() & "").ToString()
                                        If String.IsNullOrEmpty(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        Else
                                            If Not IsValidDate(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If
                                    Else
                                        p_hashVal("DATE" & i.ToString() & "") = ""
                                    End If
                                End If
                            Next

                            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEseries", 0) - 1 < 11 Then
                                For i = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "VtBEseries", 0) To 11
                                    p_hashVal("MOTIF_ECO" & (i + 1).ToString() & "") = ""
                                    p_hashVal("AMOUNT" & (i + 1).ToString() & "") = ""
                                    p_hashVal("DATE" & (i + 1).ToString() & "") = ""
                                Next
                            End If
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
                            If String.Compare(l_strCodePaysFrom, "DE") = 0 Then
                                'Reason more than one
                                For i = 2 To 12
                                    p_hashVal("MOTIF_ECO" & i.ToString() & "") = ""
                                    p_hashVal("AMOUNT" & i.ToString() & "") = ""
                                    p_hashVal("DATE" & i.ToString() & "") = ""
                                Next

                                'Economic Reason
                                Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                                    Case "YES"
                                        If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                            l_strChamp = p_hashVal("MOTIF_ECO1").ToString()
                                            If Not String.IsNullOrEmpty(l_strChamp) _
                                            AndAlso Not IsEcomotifDE(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If
                                    Case Else
                                        If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                End Select

                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "") <> 0 Then

                                    'Pays
                                    Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtcountry", "NO")
                                        Case "YES"
                                            l_strChamp = p_hashVal("COUNTRY").ToString()
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 AndAlso Not IsCountryCode(l_strChamp) Then
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            End If
                                        Case Else
                                            If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("COUNTRY").ToString()) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                    End Select

                                    'LZB
                                    l_strChamp = p_hashVal("ID_LZB").ToString()
                                    If Not String.IsNullOrEmpty(l_strChamp) Then
                                        If l_strChamp.Length > 2 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "LZB_number", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If

                                    'Branchcode LZB
                                    l_strChamp = p_hashVal("BRANCH_ID_LZB").ToString()
                                    If Not String.IsNullOrEmpty(l_strChamp) Then
                                        If l_strChamp.Length > 3 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Branchcode_LZB", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If

                                    'Payor
                                    l_strChamp = p_hashVal("PAYOR_ID_LZB").ToString()
                                    If Not String.IsNullOrEmpty(l_strChamp) Then
                                        If l_strChamp.Length > 5 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Payor_LZBnumber", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If

                                    'Buyer
                                    If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "U") = 0 Then
                                        l_strChamp = p_hashVal("BUY_COUNTRY_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) AndAlso Not IsCountryCode(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If

                                        l_strChamp = p_hashVal("BUY_AMOUNT").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsValidAmount(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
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
                                        p_hashVal("TEXTELIBRE") = ""
                                    ElseIf String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "V") = 0 Then
                                        'Buying/Selling
                                        l_strChamp = p_hashVal("BUY_TEXT").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp.Length > 27 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "Buyingside_text", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("BUY_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp.Length > 9 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "Buyingside_code", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("BUY_COUNTRY_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) AndAlso Not IsCountryCode(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If

                                        l_strChamp = p_hashVal("BUY_AMOUNT").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsValidAmount(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("SELL_TEXT").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp.Length > 27 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_text", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("SELL_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp.Length > 9 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_code", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("SELL_COUNTRY_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) AndAlso Not IsCountryCode(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If

                                        l_strChamp = p_hashVal("SELL_AMOUNT").ToString()
                                        If l_strChamp.Length > 14 Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "Sellingside_amount", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If

                                        If Not IsValidAmount(l_strChamp) Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If

                                        l_strChamp = p_hashVal("STOCKING_PLACE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_STOCKAGE_INCORRECT", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("SELL_PLACE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_VENTE_INCORRECT", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("EXPIRATION_DATE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsValidDate(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        p_hashVal("TEXTELIBRE") = ""

                                    ElseIf String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "W") = 0 Then
                                        l_strChamp = p_hashVal("ACTION_TYPE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp <> "0" AndAlso l_strChamp <> "1" Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_ACTION_INCORRECT", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("ACTION_CODE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If l_strChamp.Length > 3 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "Action_code", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("CAPITAL_ORIG_COUNTRY").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsCountryCode(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("CAPITAL_DEST_COUNTRY").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsCountryCode(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("BUY_AMOUNT").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If Not IsValidAmount(l_strChamp) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        End If

                                        l_strChamp = p_hashVal("TEXTELIBRE").ToString()
                                        If Not String.IsNullOrEmpty(l_strChamp) Then
                                            If p_hashVal("TEXTELIBRE").ToString().Length > 140 Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", CStr(140), p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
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
                                If String.Compare(l_strCodePaysFrom, "NL") = 0 Then
                                    'Reason
                                    Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtecoreason", "NO")
                                        Case "YES"
                                            If String.Compare(l_strNonResidentFrom, l_strNonResidentTo) <> 0 Then
                                                l_strChamp = p_hashVal("MOTIF_ECO1").ToString()
                                                If Not String.IsNullOrEmpty(l_strChamp) Then
                                                    If Not IsEcomotifNL(l_strChamp) Then
                                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vts")
                                                        p_blnSuccess = False
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        Case Else
                                            If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("MOTIF_ECO1").ToString()) Then
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                    End Select

                                    If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "") <> 0 Then
                                        l_strChamp = p_hashVal("PRODUCT_CODE").ToString()
                                        'Product Code
                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "GO") = 0 Then
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If Not IsProductCode(l_strChamp) Then
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            Else
                                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vts")
                                                p_blnSuccess = False
                                                Exit Sub
                                            End If
                                        Else
                                            If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "DK") = 0 Then
                                                p_hashVal("PRODUCT_CODE") = ""
                                            Else
                                                If Not String.IsNullOrEmpty(l_strChamp) Then
                                                    If Not IsProductCode(l_strChamp) Then
                                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_CODE_PRODUIT_INVALIDE", "", p_hwdRjFile, "vts")
                                                        p_blnSuccess = False
                                                        Exit Sub
                                                    End If
                                                End If
                                            End If
                                        End If

                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "GO") <> 0 Then
                                            l_strChamp = p_hashVal("DNB_TRADING_TRANSIT_CODE").ToString()
                                            'DnB trading transit code
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If l_strChamp.Length > 4 Then
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_trading_transit_code1", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            Else
                                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "TR") = 0 Then
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_trading_transit_code2", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            End If

                                            l_strChamp = p_hashVal("DNB_RECORD_NUMBER_CODE").ToString()
                                            'DnB record number code
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If l_strChamp.Length > 8 Then
                                                    'erreur > 8 car.
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_record_number_code1", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            Else
                                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "OV") = 0 Or String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "ER") = 0 Then
                                                    'erreur mandatory
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_record_number_code2", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            End If

                                            l_strChamp = p_hashVal("DNB_GOODS_TRANSIT_CODE").ToString()
                                            'DnB goods transit code
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If l_strChamp.Length > 2 Then
                                                    'erreur > 2
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_goods_transit_code1", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            Else
                                                If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "TR") = 0 Then
                                                    'error mandatory
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "DNB_goods_transit_code2", "", p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            End If
                                        Else
                                            p_hashVal("DNB_TRADING_TRANSIT_CODE") = ""
                                            p_hashVal("DNB_RECORD_NUMBER_CODE") = ""
                                            p_hashVal("DNB_GOODS_TRANSIT_CODE") = ""
                                        End If

                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "DK") = 0 Then
                                            l_intLgMax = 80
                                        ElseIf String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "TR") <> 0 Or String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "SE") <> 0 Then
                                            l_intLgMax = 40
                                        Else
                                            l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfreetext", 0)
                                        End If

                                        If String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "TR") <> 0 And String.Compare(p_hashVal("MOTIF_ECO1").ToString(), "SE") <> 0 Then
                                            l_strChamp = p_hashVal("TEXTELIBRE").ToString()
                                            If Not String.IsNullOrEmpty(l_strChamp) Then
                                                If l_strChamp.Length > l_intLgMax Then
                                                    'err Texte libre
                                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                                                    p_blnSuccess = False
                                                    Exit Sub
                                                End If
                                            End If
                                        Else
                                            p_hashVal("TEXTELIBRE") = ""
                                        End If
                                    Else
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
                                    'Texte Libre
                                    l_intLgMax = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Vtfreetext", 0)
                                    l_strChamp = p_hashVal("TEXTELIBRE").ToString()
                                    If Not String.IsNullOrEmpty(l_strChamp) Then
                                        If l_strChamp.Length > l_intLgMax Then
                                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", l_intLgMax.ToString(), p_hwdRjFile, "vts")
                                            p_blnSuccess = False
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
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

            '---------------------------------------------------------------------------------------------------------
            '                                             INSERTION                                                   
            '------------------------------------------------------------------------------------------------------------

            m_objDateTime = m_objDateTime.AddSeconds(1)
            p_hashVal("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            'Building the INSERT request --------------------------------------------
            l_enumerator_AML = p_hashVal.GetEnumerator()
            While l_enumerator_AML.MoveNext
                If (String.Compare(l_enumerator_AML.Key.ToString(), "IDTRSVIR") <> 0) And _
                   (String.Compare(l_enumerator_AML.Key.ToString(), "NUMTRN") <> 0) And _
                   (String.Compare(l_enumerator_AML.Key.ToString(), "LIB_REMISE") <> 0) Then

                    l_strChamp = ""
                    If l_AsbSQLInsert.Length = 0 Then
                        l_AsbSQLInsert.Append(l_enumerator_AML.Key.ToString())
                    Else
                        l_AsbSQLInsert.Append(",")
                        l_AsbSQLInsert.Append(l_enumerator_AML.Key.ToString())
                    End If

                    If (String.Compare(l_enumerator_AML.Key.ToString(), "REC_DATE") = 0) Then
                        l_strChamp = "{fn now()}"
                    ElseIf (String.Compare(l_enumerator_AML.Key.ToString(), "DATE_TIME_CREAT") = 0) Then
                        l_strChamp = l_enumerator_AML.Value.ToString()
                    Else
                        l_strChamp = l_enumerator_AML.Value.ToString()
                        FormatValue(l_strChamp, p_hashType(l_enumerator_AML.Key.ToString()).ToString())
                    End If

                    If l_AsbSQLValues.Length = 0 Then
                        l_AsbSQLValues.Append(l_strChamp.ToString())
                    Else
                        l_AsbSQLValues.Append(",")
                        l_AsbSQLValues.Append(l_strChamp.ToString())
                    End If
                End If
            End While

            l_AsbSQLSelect.Append(" INSERT INTO DTSPAYVIR (")
            l_AsbSQLSelect.Append(l_AsbSQLInsert.ToString())
            l_AsbSQLSelect.Append(") VALUES (")
            l_AsbSQLSelect.Append(l_AsbSQLValues)
            l_AsbSQLSelect.Append(")")

            'Insert the line in the database
            p_oCmd.CommandText = l_AsbSQLSelect.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)

            'Get the inserted id
            l_AsbSQLSelect.Append("SELECT IDTRSVIR FROM DTSPAYVIR WHERE RANDOM = ")
            l_AsbSQLSelect.Append(p_hashVal("RANDOM").ToString())
            l_AsbSQLSelect.Append(" AND IDBATCH = ")
            l_AsbSQLSelect.Append(p_lngIdBatch.ToString())
            l_AsbSQLSelect.Append(" AND DATE_TIME_CREAT = ")
            l_AsbSQLSelect.Append(p_hashVal("DATE_TIME_CREAT").ToString())

            p_oCmd.CommandText = l_AsbSQLSelect.ToString()
            l_oRs = p_oCmd.Execute()
            l_AsbSQLSelect.Remove(0, l_AsbSQLSelect.Length)
            l_lngId = CLng(l_oRs.Fields("IDTRSVIR").Value)
            l_oRs.Close()
            l_oRs = Nothing

            'Update the statut in the database
            m_UpdateStatus(p_oCmd, l_lngId.ToString(), p_hashVal("STATUS").ToString(), p_hashVal("ACCT_FROM").ToString(), _
                    p_hashVal("AMOUNT").ToString(), p_hashVal("CURRENCY_AMOUNT").ToString(), p_hashVal("OP_DATE").ToString(), _
                    p_hashVal("BENEF_NAME").ToString(), p_hashVal("PAYE").ToString(), p_hashVal("OP_DATE_INIT").ToString(), "")

            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vturldoc", 0) = 1 Then
                p_blnSuccess = True
                m_CtrlII_urlvir(p_oCmd, p_hashVal, "vts", l_lngId, p_hwdRjFile, p_blnSuccess, p_i)
                If Not p_blnSuccess Then
                    Exit Sub
                End If
            End If

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "vtinvoicestructuredmode", "NO"), "YES") = 0 Then
                Dim l_Hsp_map As New Hashtable
                l_Hsp_map.Add("vxinvoicelibstructured", "vtinvoicelibstructured")
                l_Hsp_map.Add("vxinvoicerefstructured", "vtinvoicerefstructured")
                l_Hsp_map.Add("vxinvoicedatestructured", "vtinvoicedatestructured")
                l_Hsp_map.Add("vxinvoiceamountstructured", "vtinvoiceamountstructured")
                l_Hsp_map.Add("vxinvoicexmltype", "vtinvoicexmltype")
                l_Hsp_map.Add("vxurldoc", "vturldoc")

                p_blnSuccess = True
                m_CtrlII_invoices(l_Hsp_map, p_hashVal, p_oCmd, p_blnSuccess, p_hwdRjFile, p_i, p_lngIdBatch, "vts", l_strProfilName, l_lngId)
                l_Hsp_map = Nothing
                If Not p_blnSuccess Then
                    Exit Sub
                End If
            End If

            'Delete in the temporary table
            l_AsbSQLSelect.Append("DELETE FROM DTSPAYVIR_TMP WHERE IDTRSVIR = ")
            l_AsbSQLSelect.Append(p_hashVal("IDTRSVIR").ToString())
            p_oCmd.CommandText = l_AsbSQLSelect.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            p_blnSuccess = True

        Catch Exp As Exception
            Dim l_oCmd As ADODB.Command = Nothing
            Dim l_oCnx As ADODB.Connection = Nothing
            FreeDbContext(l_oRs, l_oCmd, l_oCnx, 0)
            l_oRs = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3001]" & Exp.Message & "<!--" & Exp.StackTrace & "-->")
            Else
                RaiseComException("[3001]" & Exp.Message)
            End If
            Exit Sub
        Finally
            If l_oRs IsNot Nothing AndAlso (l_oRs.State And ADODB.ObjectStateEnum.adStateOpen) <> 0 Then
                l_oRs.Close()
            End If
            l_oRs = Nothing
            l_enumerator_AML = Nothing

            l_AsbSQLInsert = Nothing
            l_AsbSQLValues = Nothing
            l_strChamp = Nothing

            l_strProfilName = Nothing
            l_strNonResidentFrom = Nothing
            l_strNonResidentTo = Nothing

            l_strCodePaysFrom = Nothing
            l_strBankCodeFrom = Nothing
            l_strCodePaysTo = Nothing

            l_strAML_Name = Nothing
            l_strAML_Address1 = Nothing
            l_strAML_City = Nothing
        End Try
    End Sub

End Class

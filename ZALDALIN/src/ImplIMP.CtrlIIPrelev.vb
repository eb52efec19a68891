Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Text
Imports System.IO
Imports SevenZip
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Math
Imports ADODB
Imports System.Runtime.InteropServices
Partial Public Class ImplIMP
    Inherits BASE

    '*******************************************************************************
    'Fonction permettant le controle de la structure import prelevement
    '*******************************************************************************
    Private Sub m_CtrlII_prelev(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As StreamWriter, _
                ByRef p_hwdRptFile As StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)
        Dim l_sbSqlCmd As New StringBuilder(4096)
        Dim l_sbFields As New StringBuilder(4096)
        Dim l_sbValues As New StringBuilder(4096)
        Dim l_strVal As String = ""
        Dim l_strProfilName As String = Nothing
        Dim l_strBenefNonResident As String = Nothing
        Dim l_strPayeNonResident As String = Nothing
        Dim l_strBeneCty As String = Nothing
        Dim l_strPayCty As String = Nothing
        Dim l_strPayBk As String = Nothing
        Dim l_strBenefRIB As String = Nothing
        Dim l_strBenefIBAN As String = Nothing
        Dim l_oResultSet As Recordset = Nothing
        Dim l_lngId As Long
        Dim l_intCreaMajbenef As Integer
        Dim l_blnBenefCreaMaj As Boolean = False
        Dim l_intLenprbenefAbvLabel As Integer = 0
        Dim l_intConverionRibType As Integer
        Dim l_intDeductCodeBic As Integer
        Dim l_intCodeBenefonly As Integer
        Dim l_lngIdCat As Long
        Dim l_oEnum As IDictionaryEnumerator = Nothing

        Try
            ''''''''''''''''''''''''''''''''''''''' CONTROLE TIPOIPETR '''''''''''''''''''''''''''''''''''''''

            l_strVal = p_hashVal("VIR_TYPE").ToString

            If l_strVal = "" Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            ElseIf l_strVal <> "6" Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If

            '''''''''''''''''''''''''''''''''''''''CONTROLE DE LA CATEGORIE'''''''''''''''''''''''''''''''''''''''
            If String.IsNullOrEmpty(p_hashVal("IDCAT").ToString) Then p_hashVal("IDCAT") = ""
            If Not Long.TryParse(p_hashVal("IDCAT").ToString.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture, l_lngIdCat) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If
            If Not m_HashTrnCat.ContainsKey(p_hashVal("IDCAT").ToString) Then
                l_sbSqlCmd.Append("SELECT IDCAT from DTSPAYCAT_TRANS_PAY where TYPETRANS=6 and IDCAT= ")
                l_sbSqlCmd.Append(l_lngIdCat.ToString(CultureInfo.InvariantCulture))
                l_sbSqlCmd.Append(" and VPNAME ='")
                l_sbSqlCmd.Append(Entity_Name)
                l_sbSqlCmd.Append("'")

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString()
                    l_oResultSet = p_oCmd.Execute()
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oResultSet.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                    Exit Sub
                Else
                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                    m_HashTrnCat.Add(p_hashVal("IDCAT").ToString, "")
                End If
            End If

            '''''''''''''''''''''''''''''''''''''''BANQUE EMETTEUR'''''''''''''''''''''''''''''''''''''''
            l_strVal = p_hashVal("BANKEMET").ToString

            If Not String.IsNullOrEmpty(l_strVal) Then
                If Not m_HashIsCtrlBk.ContainsKey(l_strVal) Then
                    l_sbSqlCmd.Append("SELECT VPNAME from DTSPAYPARTIES where VPNAME = '")
                    l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                    l_sbSqlCmd.Append("' and TYPE_PARTENAIRE = 1")

                    Try
                        p_oCmd.CommandText = l_sbSqlCmd.ToString()
                        l_oResultSet = p_oCmd.Execute()
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    Catch ex As Exception
                        l_oResultSet = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End Try

                    If l_oResultSet.EOF Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        l_oResultSet.Close()
                        l_oResultSet = Nothing
                        m_HashIsCtrlBk.Add(l_strVal, "")
                    End If
                End If
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If
            '''''''''''''''''''''''''''''''''''''''PROFILS'''''''''''''''''''''''''''''''''''''''

            If Not m_HashIsCtrlProf.ContainsKey(p_hashVal("IDCAT").ToString + " - " + p_hashVal("BANKEMET").ToString + " / ") Then

                l_sbSqlCmd.Append("SELECT IDPROFIL,PROFORMNAME from DTSPAYPROFIL_PAY where TYPETRANS=6 and VPNAME='")
                l_sbSqlCmd.Append(Entity_Name)
                l_sbSqlCmd.Append("' AND (CODEAGENCE=N'")
                l_sbSqlCmd.Append(p_hashVal("BANKEMET").ToString.Replace("'", "''").Trim)
                l_sbSqlCmd.Append("' OR CODEAGENCE=N'*') AND CATEGORIE=")
                l_sbSqlCmd.Append(l_lngIdCat.ToString(CultureInfo.InvariantCulture))

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString
                    l_oResultSet = p_oCmd.Execute
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oResultSet.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    l_strProfilName = l_oResultSet.Fields("PROFORMNAME").Value.ToString

                    p_hashVal("IDPROFIL") = l_oResultSet.Fields("IDPROFIL").Value.ToString
                    m_HashIsCtrlProf.Add(p_hashVal("IDCAT").ToString + " - " + p_hashVal("BANKEMET").ToString + " / ", New String() {p_hashVal("IDPROFIL").ToString, l_strProfilName})

                    l_oResultSet.Close()
                    l_oResultSet = Nothing

                End If
            Else
                l_strProfilName = (DirectCast(m_HashIsCtrlProf(p_hashVal("IDCAT").ToString + " - " + p_hashVal("BANKEMET").ToString + " / "), String()))(1)

                p_hashVal("IDPROFIL") = (DirectCast(m_HashIsCtrlProf(p_hashVal("IDCAT").ToString + " - " + p_hashVal("BANKEMET").ToString + " / "), String()))(0)
            End If
            ''''''''''''''''''''''''''''''ON RECUPERE PRTHPNAMEMAXLENGTH APRES LE PROFILS

            l_intLenprbenefAbvLabel = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "Prthpnamemaxlength", 35)
            ''''''''''''''''''''''''''''''''''''''' Presentation "crodebtor" '''''''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prpresentation", "NO") = "YES" Then
                l_strVal = p_hashVal("DONORDRE").ToString
                If Not String.IsNullOrEmpty(l_strVal) Then
                    If Not m_HashIsCtrlDon.ContainsKey(l_strVal) Then

                        l_sbSqlCmd.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                        l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                        l_sbSqlCmd.Append("'")

                        Try
                            p_oCmd.CommandText = l_sbSqlCmd.ToString
                            l_oResultSet = p_oCmd.Execute
                            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                        Catch ex As Exception
                            l_oResultSet = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oResultSet.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOTEXIST_PRESENTATIONNAME", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            l_oResultSet.Close()
                            l_oResultSet = Nothing
                            m_HashIsCtrlDon.Add(l_strVal, "")
                        End If
                    End If
                Else
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MISSING_PRESENTATIONNAME", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal("DONORDRE") = p_hashVal("PAYE").ToString
            End If
            '''''''''''''''''''''''PAYE''''''''''''''''''''''''''''''

            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "precoreason", "NO") = "YES" Then
                If Not m_HashIsCtrlPayeRes.ContainsKey(p_hashVal("PAYE").ToString) Then
                    l_sbSqlCmd.Append("SELECT NONRESIDENT from DTSPAYPARTIES where VPNAME = '")
                    l_sbSqlCmd.Append(p_hashVal("PAYE").ToString.Replace("'", "''").Trim)
                    l_sbSqlCmd.Append("'")

                    Try
                        p_oCmd.CommandText = l_sbSqlCmd.ToString
                        l_oResultSet = p_oCmd.Execute
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    Catch ex As Exception
                        l_oResultSet = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End Try

                    If Not l_oResultSet.EOF Then
                        l_strPayeNonResident = l_oResultSet.Fields("NONRESIDENT").Value.ToString
                    Else
                        l_strPayeNonResident = "0"
                    End If

                    m_HashIsCtrlPayeRes.Add(p_hashVal("PAYE").ToString, l_strPayeNonResident)

                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                Else
                    l_strPayeNonResident = m_HashIsCtrlPayeRes(p_hashVal("PAYE").ToString).ToString
                End If
            End If
            ''''''''''''''''''''''''''''''''''"Presentation Branch"
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prpresentationbranch", "NO") = "YES" Then
                l_strVal = p_hashVal("PRESENTATION_AGENCE").ToString
                If Not m_HashIsCtrlAg.ContainsKey(l_strVal) Then
                    If Not String.IsNullOrEmpty(l_strVal) Then

                        l_sbSqlCmd.Append("SELECT CODEAGENCE from DTSPAYAGENCE where CODEAGENCE = N'")
                        l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                        l_sbSqlCmd.Append("'")

                        Try
                            p_oCmd.CommandText = l_sbSqlCmd.ToString
                            l_oResultSet = p_oCmd.Execute
                            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                        Catch ex As Exception
                            l_oResultSet = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oResultSet.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOTEXIST_PRESENTATIONBRANCH", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            l_oResultSet.Close()
                            l_oResultSet = Nothing
                        End If
                    Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MISSING_PRESENTATIONBRANCH", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    m_HashIsCtrlAg.Add(l_strVal, "")
                End If
            End If
            '''''''''''''''''''''''''''CONTROLE DE LA CREATION/MAJ BENEFICIERE'''''''''''''''''''''''''''''
            If Not m_HashIsCtrlCreaMajBenef.ContainsKey(p_hashVal("IDCAT").ToString) Then

                l_sbSqlCmd.Append("SELECT MAJAUTBENEF,CONVRIBTIERS,DEDUCTCODEBIC,CODEBENEFONLY from DTSPAYOPT_IMPORT2 where VPNAME = '")
                l_sbSqlCmd.Append(Entity_Name)
                l_sbSqlCmd.Append("' and IDCAT=")
                l_sbSqlCmd.Append(l_lngIdCat.ToString(CultureInfo.InvariantCulture))

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString
                    l_oResultSet = p_oCmd.Execute
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If Not l_oResultSet.EOF Then
                    l_intCreaMajbenef = CInt(l_oResultSet.Fields("MAJAUTBENEF").Value)
                    If String.IsNullOrEmpty(l_oResultSet.Fields("CONVRIBTIERS").Value.ToString) Then
                        l_intConverionRibType = 0
                    Else
                        l_intConverionRibType = CInt(l_oResultSet.Fields("CONVRIBTIERS").Value)
                    End If
                    If String.IsNullOrEmpty(l_oResultSet.Fields("DEDUCTCODEBIC").Value.ToString) Then
                        l_intDeductCodeBic = 0
                    Else
                        l_intDeductCodeBic = CInt(l_oResultSet.Fields("DEDUCTCODEBIC").Value)
                    End If


                    If String.IsNullOrEmpty(l_oResultSet.Fields("CODEBENEFONLY").Value.ToString) Then
                        l_intCodeBenefonly = 0
                    Else
                        l_intCodeBenefonly = CInt(l_oResultSet.Fields("CODEBENEFONLY").Value)
                    End If
                Else
                    l_intCreaMajbenef = 0
                    l_intConverionRibType = 0
                    l_intDeductCodeBic = 0
                    l_intCodeBenefonly = 0
                End If

                l_oResultSet.Close()
                l_oResultSet = Nothing
                m_HashIsCtrlCreaMajBenef.Add(p_hashVal("IDCAT").ToString, New Integer() {l_intCreaMajbenef, l_intConverionRibType, l_intDeductCodeBic, l_intCodeBenefonly})
            Else
                l_intCreaMajbenef = (DirectCast(m_HashIsCtrlCreaMajBenef(p_hashVal("IDCAT").ToString), Int32()))(0)
                l_intConverionRibType = (DirectCast(m_HashIsCtrlCreaMajBenef(p_hashVal("IDCAT").ToString), Int32()))(1)
                l_intDeductCodeBic = (DirectCast(m_HashIsCtrlCreaMajBenef(p_hashVal("IDCAT").ToString), Int32()))(2)
                l_intCodeBenefonly = (DirectCast(m_HashIsCtrlCreaMajBenef(p_hashVal("IDCAT").ToString), Int32()))(3)
            End If
            If l_intCreaMajbenef = 0 Then
                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdebtor", "NO") = "YES" Then
                    ''''''''''''''''''''' correction calcul longueur destinataire '''''''''''''''''''''
                    If String.IsNullOrEmpty(p_hashVal("DESTINATAIRE").ToString) Then
                        If p_hashVal("BENEF_LABEL").ToString.Length <= 35 Then
                            p_hashVal("DESTINATAIRE") = p_hashVal("BENEF_LABEL").ToString
                        Else
                            p_hashVal("DESTINATAIRE") = p_hashVal("BENEF_LABEL").ToString.Substring(0, 35)
                        End If
                    End If
                    l_strVal = p_hashVal("DESTINATAIRE").ToString
                    If String.IsNullOrEmpty(l_strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEST_INEX", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    Else

                        l_sbSqlCmd.Append("SELECT BENEF_LABEL from DTSPAYBENEF where BENEF_NAME = N'")
                        l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                        l_sbSqlCmd.Append("' and VPNAME = '")
                        l_sbSqlCmd.Append(Entity_Name)
                        l_sbSqlCmd.Append("'")

                        Try
                            p_oCmd.CommandText = l_sbSqlCmd.ToString
                            l_oResultSet = p_oCmd.Execute
                            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                        Catch ex As Exception
                            l_oResultSet = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oResultSet.EOF Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEST_INEX", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            If l_oResultSet.Fields("BENEF_LABEL").Value.ToString.Length > l_intLenprbenefAbvLabel Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_intLenprbenefAbvLabel.ToString, p_hwdRjFile, "prelev")
                                p_blnSuccess = False
                                l_oResultSet.Close()
                                l_oResultSet = Nothing
                                Exit Sub
                            Else
                                l_oResultSet.Close()
                                l_oResultSet = Nothing
                            End If
                        End If
                    End If
                End If

                l_strVal = p_hashVal("BENEF_NAME").ToString
                '''''''''''''''''''''''PAYEUR'''''''''''''''''''''''''''''
                If String.IsNullOrEmpty(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                Else

                    l_sbSqlCmd.Append("SELECT BENEF_NON_RESIDENT,BENEF_BANK_COUNTRY,BENEF_LABEL from DTSPAYBENEF where BENEF_NAME = N'")
                    l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                    l_sbSqlCmd.Append("' and VPNAME = '")
                    l_sbSqlCmd.Append(Entity_Name)
                    l_sbSqlCmd.Append("'")

                    Try
                        p_oCmd.CommandText = l_sbSqlCmd.ToString
                        l_oResultSet = p_oCmd.Execute
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    Catch ex As Exception
                        l_oResultSet = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End Try

                    If l_oResultSet.EOF Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    l_strBenefNonResident = l_oResultSet.Fields("BENEF_NON_RESIDENT").Value.ToString

                    If String.IsNullOrEmpty(l_strBenefNonResident) Then
                        l_strBenefNonResident = "0"
                    End If

                    l_strBeneCty = l_oResultSet.Fields("BENEF_BANK_COUNTRY").Value.ToString
                    If l_oResultSet.Fields("BENEF_LABEL").Value IsNot DBNull.Value Then
                        If l_oResultSet.Fields("BENEF_LABEL").Value.ToString.Length > l_intLenprbenefAbvLabel Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_intLenprbenefAbvLabel.ToString, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If

                    l_oResultSet.Close()
                    l_oResultSet = Nothing

                    '''''''''''''''''''''''''''''''''CONTROLE BENEFICIE DEJA CREER CREACTION EST DJA FAITE''''''''''''''''
                    If l_intCodeBenefonly = 0 Then


                        l_sbSqlCmd.Append("SELECT BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB,BENEF_LABEL FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
                        l_sbSqlCmd.Append(p_hashVal("IDTRSVIR").ToString)

                        Try
                            p_oCmd.CommandText = l_sbSqlCmd.ToString
                            l_oResultSet = p_oCmd.Execute
                            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                        Catch ex As Exception
                            l_oResultSet = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End Try
                        If l_oResultSet.EOF Then
                            l_strBenefRIB = ""
                        Else
                            l_strBenefRIB = l_oResultSet.Fields("BENEF_RIB").Value.ToString
                            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "SEPA" Then
                                If Not IsCountryInSEPAZone(l_oResultSet.Fields("BENEF_BANK_COUNTRY").Value.ToString) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    l_oResultSet.Close()
                                    l_oResultSet = Nothing
                                    Exit Sub
                                ElseIf CInt(l_oResultSet.Fields("BENEF_RIB_TYPE").Value) <> 1 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    l_oResultSet.Close()
                                    l_oResultSet = Nothing
                                    Exit Sub
                                ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value Is DBNull.Value OrElse String.IsNullOrEmpty(l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString) Then
                                    If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prbiccontrol", 0), "DEBTOR") Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                                        p_blnSuccess = False
                                        l_oResultSet.Close()
                                        l_oResultSet = Nothing
                                        Exit Sub
                                    End If
                                ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 8 AndAlso l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 11 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    l_oResultSet.Close()
                                    l_oResultSet = Nothing
                                    Exit Sub
                                End If
                            End If

                            If l_oResultSet.Fields("BENEF_LABEL").Value IsNot DBNull.Value Then
                                If l_oResultSet.Fields("BENEF_LABEL").Value.ToString.Length > l_intLenprbenefAbvLabel Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_intLenprbenefAbvLabel.ToString, p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            End If

                        End If
                        l_oResultSet.Close()
                        l_oResultSet = Nothing

                        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                        If String.IsNullOrEmpty(l_strBenefRIB) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANC2", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        Else
                            l_sbSqlCmd.Append("SELECT BENEF_RIB FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                            l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                            l_sbSqlCmd.Append("' AND VPNAME = '")
                            l_sbSqlCmd.Append(Entity_Name)
                            l_sbSqlCmd.Append("'")

                            Try
                                p_oCmd.CommandText = l_sbSqlCmd.ToString
                                l_oResultSet = p_oCmd.Execute
                                l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                            Catch ex As Exception
                                l_oResultSet = Nothing
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                                p_blnSuccess = False
                                Exit Sub
                            End Try

                            If l_oResultSet.EOF Then
                                l_strBenefIBAN = ""
                            Else
                                l_strBenefIBAN = l_oResultSet.Fields("BENEF_RIB").Value.ToString
                            End If
                            l_oResultSet.Close()
                            l_oResultSet = Nothing

                            If l_strBenefRIB <> l_strBenefIBAN Then
                                l_sbSqlCmd.Append(" SELECT BENEF_RIB FROM DTSPAYBENEFCPTE WHERE BENEF_NAME=N'")
                                l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                                l_sbSqlCmd.Append("' AND VPNAME='")
                                l_sbSqlCmd.Append(Entity_Name)
                                l_sbSqlCmd.Append("'AND BENEF_RIB='")
                                l_sbSqlCmd.Append(p_hashVal("ACCT_TO").ToString.Replace("'", "''"))
                                l_sbSqlCmd.Append("'")

                                Try
                                    p_oCmd.CommandText = l_sbSqlCmd.ToString
                                    l_oResultSet = p_oCmd.Execute
                                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                                Catch ex As Exception
                                    l_oResultSet = Nothing
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End Try

                                If l_oResultSet.EOF Then
                                    l_strBenefIBAN = ""
                                Else
                                    l_strBenefIBAN = l_oResultSet.Fields("BENEF_RIB").Value.ToString
                                End If
                                l_oResultSet.Close()
                                l_oResultSet = Nothing
                                If l_strBenefRIB <> l_strBenefIBAN Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANCA2", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            End If
                        End If

                    Else

                        l_sbSqlCmd.Append("SELECT BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB,BENEF_LABEL FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                        l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                        l_sbSqlCmd.Append("' AND VPNAME = '")
                        l_sbSqlCmd.Append(Entity_Name)
                        l_sbSqlCmd.Append("'")

                        Try
                            p_oCmd.CommandText = l_sbSqlCmd.ToString
                            l_oResultSet = p_oCmd.Execute
                            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                        Catch ex As Exception
                            l_oResultSet = Nothing
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End Try

                        If l_oResultSet.EOF Then
                            l_strBenefRIB = ""
                        Else
                            l_strBenefRIB = l_oResultSet.Fields("BENEF_RIB").Value.ToString
                            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "SEPA" Then
                                If Not IsCountryInSEPAZone(l_oResultSet.Fields("BENEF_BANK_COUNTRY").Value.ToString) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                ElseIf CInt(l_oResultSet.Fields("BENEF_RIB_TYPE").Value) <> 1 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value Is DBNull.Value OrElse String.IsNullOrEmpty(l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString) Then
                                    If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prbiccontrol", 0), "DEBTOR") Then
                                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                                        p_blnSuccess = False
                                        Exit Sub
                                    End If
                                ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 8 AndAlso l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 11 Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If

                            End If

                            If l_oResultSet.Fields("BENEF_LABEL").Value IsNot DBNull.Value Then
                                If l_oResultSet.Fields("BENEF_LABEL").Value.ToString.Length > l_intLenprbenefAbvLabel Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", l_intLenprbenefAbvLabel.ToString, p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            End If

                        End If
                        l_oResultSet.Close()
                        l_oResultSet = Nothing
                        If String.IsNullOrEmpty(l_strBenefRIB) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BANC2", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If

                    End If
                End If
            Else

                m_CtrlIIBenefFromVirImp(p_hashVal, l_blnBenefCreaMaj, p_oCmd, p_i, l_intConverionRibType, l_intDeductCodeBic, p_hwdRjFile, "prelev", l_strBenefNonResident, p_hwdRptFile, l_strBeneCty, l_intLenprbenefAbvLabel)

                If l_blnBenefCreaMaj = True Then
                    p_blnSuccess = False
                    Exit Sub
                End If

                '''''''''''''''''''''''''''''''Controle BIC creditor banque tireur''''''''''''''''''''''''''''''''
                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "SEPA" Then

                    l_sbSqlCmd.Append("SELECT BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB FROM DTSPAYBENEF WHERE BENEF_NAME = N'")
                    l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                    l_sbSqlCmd.Append("' AND VPNAME = '")
                    l_sbSqlCmd.Append(Entity_Name)
                    l_sbSqlCmd.Append("'")

                    Try
                        p_oCmd.CommandText = l_sbSqlCmd.ToString
                        l_oResultSet = p_oCmd.Execute
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    Catch ex As Exception
                        l_oResultSet = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End Try

                    If Not l_oResultSet.EOF Then
                        If Not IsCountryInSEPAZone(l_oResultSet.Fields("BENEF_BANK_COUNTRY").Value.ToString) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        ElseIf CInt(l_oResultSet.Fields("BENEF_RIB_TYPE").Value) <> 1 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value Is DBNull.Value OrElse String.IsNullOrEmpty(l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString) Then
                            If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prbiccontrol", 0), "DEBTOR") Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        ElseIf l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 8 AndAlso l_oResultSet.Fields("BENEF_BIC_CODE").Value.ToString.Length <> 11 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If
                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                End If

            End If


            '''''''''''''''''''''''GROUPE''''''''''''''''''''''''''''''
            l_strVal = p_hashVal("PAYOR_GROUP").ToString
            If Not String.IsNullOrEmpty(l_strVal) Then

                l_sbSqlCmd.Append("SELECT IDGRP from DTSPAYGRP_BENEF where LIBELLE =N'")
                l_sbSqlCmd.Append(l_strVal.Replace("'", "''").Trim)
                l_sbSqlCmd.Append("' and VPNAME='")
                l_sbSqlCmd.Append(Entity_Name)
                l_sbSqlCmd.Append("' and IDGRP not in (select IDGRP from AUTOACCBENE where VUNAME='")
                l_sbSqlCmd.Append(User_Name)
                l_sbSqlCmd.Append("')")

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString
                    l_oResultSet = p_oCmd.Execute
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oResultSet.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_GROUPE_DE_BE", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    ''''''''''''''performing insertion into DTSPAYGRP_BENEF_LIST'''''''''''''''''''''''''

                    l_sbSqlCmd.Append("insert into DTSPAYGRP_BENEF_LIST (IDGRP,VPNAME,BENEF_NAME) values (")
                    l_sbSqlCmd.Append(l_oResultSet.Fields("IDGRP").Value.ToString)
                    l_sbSqlCmd.Append(", '")
                    l_sbSqlCmd.Append(Entity_Name)
                    l_sbSqlCmd.Append("',N'")
                    l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                    l_sbSqlCmd.Append("' )")

                    Try
                        p_oCmd.CommandText = l_sbSqlCmd.ToString
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    Catch ex As Exception
                        l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                    End Try

                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                End If
            End If

            '''''''''''''''''''''''''CONTROLE DES COMPTES PAYEUR''''''''''''''''''''''''''''''

            If Not m_HashIsCtrlPaye.ContainsKey(p_hashVal("PAYE").ToString + " - " + p_hashVal("ACCT_FROM").ToString + " - " + l_strProfilName + " / ") Then

                l_sbSqlCmd.Append("SELECT DTSPAYAGENCE.IDBIC,DTSPAYCPTE.FORMAT_COMPTE,CODEPAYS,DTSPAYCPTE.DEVISE,LIBBANK from DTSPAYCPTE,DTSPAYAGENCE where DTSPAYCPTE.CODEAGENCE=DTSPAYAGENCE.CODEAGENCE ")

                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "pralldebitaccount", "NO") = "NO" Then
                    l_sbSqlCmd.Append(" and VPNAME = '")
                    l_sbSqlCmd.Append(p_hashVal("PAYE").ToString.Replace("'", "''"))
                    l_sbSqlCmd.Append("'")
                End If
                l_sbSqlCmd.Append(" and COMPTE=N'")
                l_sbSqlCmd.Append(p_hashVal("ACCT_FROM").ToString.Replace("'", "''"))
                l_sbSqlCmd.Append("'")

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString
                    l_oResultSet = p_oCmd.Execute
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oResultSet.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_CR", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If

                l_strPayCty = l_oResultSet.Fields("CODEPAYS").Value.ToString.Trim
                l_strPayBk = l_oResultSet.Fields("LIBBANK").Value.ToString.Trim

                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "SEPA" Then
                    If Not IsCountryInSEPAZone(l_strPayCty) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    ElseIf CInt(l_oResultSet.Fields("FORMAT_COMPTE").Value) <> 2 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    ElseIf l_oResultSet.Fields("IDBIC").Value Is DBNull.Value OrElse String.IsNullOrEmpty(l_oResultSet.Fields("IDBIC").Value.ToString) Then
                        If IsBicMandatory(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prbiccontrol", 0), "ENTITY") Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_CRE", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    ElseIf l_oResultSet.Fields("IDBIC").Value.ToString.Trim.Length <> 8 AndAlso l_oResultSet.Fields("IDBIC").Value.ToString.Trim.Length <> 11 Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_CRE", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If

                l_oResultSet.Close()
                l_oResultSet = Nothing

                m_HashIsCtrlPaye.Add(p_hashVal("PAYE").ToString + " - " + p_hashVal("ACCT_FROM").ToString + " - " + l_strProfilName + " / ", New String() {l_strPayCty, l_strPayBk})
            Else
                l_strPayCty = (DirectCast(m_HashIsCtrlPaye(p_hashVal("PAYE").ToString + " - " + p_hashVal("ACCT_FROM").ToString + " - " + l_strProfilName + " / "), String()))(0)
                l_strPayBk = (DirectCast(m_HashIsCtrlPaye(p_hashVal("PAYE").ToString + " - " + p_hashVal("ACCT_FROM").ToString + " - " + l_strProfilName + " / "), String()))(1)
            End If

            '''''''''''''''''''''''''''Verification que la banque Emettriceest la même que la banque du compte créditeur''''''''''''''''''''''''''''''''
            If String.Compare(l_strPayBk, p_hashVal("BANKEMET").ToString) <> 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_CREDITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If
            '''''''''''''''''''''''''''''''''''''''' CONTROLE DE LA NATURE DU PRELEVEMENT''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prnature", 0) = 0 AndAlso String.Compare(l_strPayCty, l_strBeneCty) <> 0 AndAlso Not IsDomesticPayment(l_strBeneCty, l_strPayCty, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "PrDebitedCreditedAccountCountryRules", "")) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If


            '''''''''''''''''Reference USER''''''''''''''''''''''''''''''
            Dim l_intLenRef As Integer = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "pruserreference", 128)
            l_strVal = p_hashVal("USER_REFERENCE").ToString
            If l_intLenRef > 0 And String.IsNullOrEmpty(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            ElseIf l_strVal.Length > l_intLenRef Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_intLenRef.ToString, p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If

            '''''''''''''''''''''REFERENCE OPERATION''''''''''''''''''''''

            l_intLenRef = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prreference", 0)
            l_strVal = p_hashVal("REFERENCE").ToString
            If l_intLenRef > 0 And String.IsNullOrEmpty(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            ElseIf l_strVal.Length > l_intLenRef Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", l_intLenRef.ToString, p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If
            '''''''''''''''''''''''MONTANT VIREMENT'''''''''''''''''''''''
            l_intLenRef = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "pramount", 12)
            l_strVal = p_hashVal("AMOUNT").ToString
            If String.IsNullOrEmpty(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            Else
                Try
                    l_strVal = CDbl(l_strVal).ToString
                Catch ex As Exception
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                If l_strVal.Length > l_intLenRef Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", l_intLenRef.ToString, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    If Not IsValidAmount(l_strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            End If

            '''''''''''''''''''''''DEVISE DU MONTANT'''''''''''''''''''''''
            l_strVal = p_hashVal("CURRENCY_AMOUNT").ToString
            If String.IsNullOrEmpty(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            Else
                If Not IsCurrencyCode(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "SEPA" AndAlso String.Compare(l_strVal, "EUR") <> 0 Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CURRENCY_AMOUNT_SEPA", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            '''''''''''''''''''''''DATE DE PRELEVEMENT''''''''''''''''''''''
            l_strVal = p_hashVal("OP_DATE").ToString
            If String.IsNullOrEmpty(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_DATE_DECHEANCE", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            ElseIf Not IsValidDate(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If

            '''''''''''''''''''''''DATE DE VALEUR'''''''''''''''''''''''
            l_strVal = p_hashVal("VAL_DATE").ToString
            If Not IsValidDate(l_strVal) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "prelev")
                p_blnSuccess = False
                Exit Sub
            End If

            '''''''''''''''''''''''''''''''Finalite'''''''''''''''''''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinality", "NO") = "YES" And ((GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "NO") = "DB" And GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityPT", "NO") = "YES" And l_strPayCty = "PT") Or GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "NO") <> "DB") Then
                l_strVal = p_hashVal("FINALITY").ToString

                Select Case l_strVal
                    Case "1"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitystandard", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "2"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitybluenumber", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "3"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitycollection", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "4"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitydatacommunicationservice", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "5"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitydigitalnetwork", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "6"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitydiverseservices", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "7"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityearthstateservice", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "8"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityelectricity", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "9"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityfirstcustumerCLIP", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "10"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitygas", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "11"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitygasandelectricity", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "12"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitygreennumber", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "13"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitygreennumberIN", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "14"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityhouselease", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "15"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityinsurance", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "16"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityletsystem", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "17"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitymobileletsystem", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "18"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitymobilephone", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "19"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityphone", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "20"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityquota", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "21"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitysaneamento", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "22"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitysupplier", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "23"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitytelebip", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "24"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitytelecommunicationsandpost", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "25"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitytelevision", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "26"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitytelex", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "27"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitytransfert", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "28"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityvatcollection", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "29"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityvideotex", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "30"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitywater", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "31"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitywaterandelectricity", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "32"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalitywaterandsaneamento", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "33"
                        If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfinalityrent", "NO") = "NO" Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                End Select
            Else
                p_hashVal("FINALITY") = "0"
            End If
            l_intLenRef = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prreason", 0)
            l_strVal = p_hashVal("MOTIF").ToString
            If String.IsNullOrEmpty(l_strVal) Then
                p_hashVal("MOTIF") = ""
            Else
                If l_strVal.Length > l_intLenRef Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", l_intLenRef.ToString, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            '''''''''''''''''''Controle du Mandat'''''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prmandate", "NO") = "YES" Then

                l_strVal = p_hashVal("IDMANDAT").ToString
                If String.IsNullOrEmpty(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPMANDAT_ERR1", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If

                l_sbSqlCmd.Append("SELECT IDMANDAT,STATUS FROM DTSPAYMANDAT WHERE IDMANDAT = N'")
                l_sbSqlCmd.Append(l_strVal.ToString.Replace("'", "''"))
                l_sbSqlCmd.Append("' AND PAYE = N'")
                l_sbSqlCmd.Append(p_hashVal("PAYE").ToString.Replace("'", "''"))
                l_sbSqlCmd.Append("'")
                l_sbSqlCmd.Append(" AND PAYEUR = N'")
                l_sbSqlCmd.Append(p_hashVal("BENEF_NAME").ToString.Replace("'", "''"))
                l_sbSqlCmd.Append("'")
                l_sbSqlCmd.Append(" AND PAYEUR_LOCAL_RIB = N'")
                l_sbSqlCmd.Append(p_hashVal("ACCT_TO").ToString.Replace("'", "''"))
                l_sbSqlCmd.Append("'")

                Try
                    p_oCmd.CommandText = l_sbSqlCmd.ToString()
                    l_oResultSet = p_oCmd.Execute()
                    l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
                Catch ex As Exception
                    l_oResultSet = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End Try

                If l_oResultSet.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPMANDAT_ERR2", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                Else
                    If CInt(l_oResultSet.Fields("STATUS").Value) <> 1 Then
                        If CInt(l_oResultSet.Fields("STATUS").Value) = 0 Then
                            p_hashVal("STATUS") = "10"
                        Else
                            '''''''''on remonte pas status invalide on rejette'''''''''
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPMANDAT_ERR3", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Else
                        ''''''''valide''''''''''
                    End If

                    l_oResultSet.Close()
                    l_oResultSet = Nothing
                End If
            End If
            ''''''''''''''''''''''''''''''DOCUMENT REF'''''''''''''''''''''''''''
            l_intLenRef = GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdocref", 0)
            If l_intLenRef > 0 Then
                l_strVal = p_hashVal("DOCREF").ToString
                If Not String.IsNullOrEmpty(l_strVal) Then
                    If l_strVal.Length > l_intLenRef Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DOCREF_ERR", l_intLenRef.ToString, p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                End If
            Else
                p_hashVal("DOCREF") = ""
            End If

            '''''''''''''''''''''''''FRAIS''''''''''''''''''''''''''''''''''
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfees", "NO")
                Case "YES"
                    l_strVal = p_hashVal("IMP_FRAIS").ToString
                    If String.IsNullOrEmpty(l_strVal) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        Select Case l_strVal
                            Case "1"
                                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfeespayor", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "2"
                                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfeespayee", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case "3"
                                If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfeesshare", "NO") = "NO" Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "prelev")
                                    p_blnSuccess = False
                                    Exit Sub
                                End If
                            Case Else
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "prelev")
                                p_blnSuccess = False
                                Exit Sub
                        End Select
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("IMP_FRAIS").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IMPUTATION_DES_", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    p_hashVal("IMP_FRAIS") = "0"

            End Select


            '''''''''''''''''''''' Premiere presentation Debit IE '''''''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", "") = "DB" And GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prfirstpresentationdayIE", "NO") = "YES" And l_strPayCty = "IE" Then
                If String.IsNullOrEmpty(p_hashVal("FIRSTPRESENTATIONDAY").ToString) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FIRSTDAYPRESENTATION_MISSING", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal("FIRSTPRESENTATIONDAY") = ""
            End If
            '''''''''''''''''''''TYPE DE PRELEVEMENT'''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtype", "NO") = "YES" Then
                l_strVal = p_hashVal("VIR_MODE").ToString

                If String.IsNullOrEmpty(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypestandard", "NO") = "NO" And l_strVal = "0" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeaccelerated", "NO") = "NO" And l_strVal = "1" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypepreauthorized", "NO") = "NO" And l_strVal = "2" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypenonpreauthorized", "NO") = "NO" And l_strVal = "3" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypepreauthorizedrequest", "NO") = "NO" And l_strVal = "4" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypenonpreauthorizedrequest", "NO") = "NO" And l_strVal = "5" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypecollectionorder", "NO") = "NO" And l_strVal = "6" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf Not (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeATmoveauthorization", "NO") = "YES" And l_strPayCty = "AT" Or GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeDEmoveauthorization", "NO") = "YES" And l_strPayCty = "DE") And l_strVal = "7" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf Not (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeATdebitorder", "NO") = "YES" And l_strPayCty = "AT" Or GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeDEdebitorder", "NO") = "YES" And l_strPayCty = "DE") And l_strVal = "8" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeITrid", "NO") = "NO" Or l_strPayCty <> "IT") And l_strVal = "9" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeITriba", "NO") = "NO" Or l_strPayCty <> "IT") And l_strVal = "10" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeESaeb19", "NO") = "NO" Or l_strPayCty <> "ES") And l_strVal = "11" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf (GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prtypeESaeb58", "NO") = "NO" Or l_strPayCty <> "ES") And l_strVal = "12" Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_TYPE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If

            End If

            '''''''''''''''''''''''''''''''DATE FACTURE'''''''''''''''''''''''''''
            If GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prinvoicedate", "NO") = "YES" Then
                l_strVal = p_hashVal("INVOICEDATE").ToString
                If String.IsNullOrEmpty(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_FACTURE_NON_SAISIE", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                ElseIf Not IsValidDate(l_strVal) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_FACTURE_INCORRECT", "", p_hwdRjFile, "prelev")
                    p_blnSuccess = False
                    Exit Sub
                End If
            Else
                p_hashVal("INVOICEDATE") = ""
            End If

            '''''''''''''''''''''''''''''Motif economique'''''''''''''''''''''''''''''''''''''''''
            Select Case GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "precoreason", "NO")
                Case "YES"
                    l_strVal = p_hashVal("ECO_MOTIF").ToString
                    If Not String.IsNullOrEmpty(l_strVal) Then
                        If String.Compare(l_strPayCty, "ES") = 0 AndAlso String.Compare(GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "prdirdebmode", ""), "SEPA") <> 0 Then
                            If Not IsEcomotifES(l_strVal, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "viopenecoreason", "NO")) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_ECO_MOT_INC", "", p_hwdRjFile, "prelev")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        ElseIf Not IsEcomotif(l_strVal, GetValueProfilEx(Service_Name, Dsn_App, l_strProfilName, "viopenecoreason", "NO")) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_ECO_MOT_INC", "", p_hwdRjFile, "prelev")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    ElseIf l_strBenefNonResident = "1" OrElse l_strPayeNonResident = "1" Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PRELEV_ECO_MOT_NON", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(p_hashVal("ECO_MOTIF").ToString) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "prelev")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                    p_hashVal("ECO_MOTIF") = ""
            End Select


            ''''''''''''''''''''''''''''''''''''INSERTION DANS LA TABLE DES PRELEVEMENT''''''''''''''''''''''''''''
            m_objDateTime = m_objDateTime.AddSeconds(1)
            p_hashVal("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)

            l_oEnum = p_hashVal.GetEnumerator

            While l_oEnum.MoveNext
                If String.Compare(l_oEnum.Key.ToString, "IDTRSVIR") = 0 OrElse String.Compare(l_oEnum.Key.ToString, "PAYOR_GROUP") = 0 OrElse String.Compare(l_oEnum.Key.ToString, "NUMTRN") = 0 OrElse _
                String.Compare(l_oEnum.Key.ToString, "LIB_REMISE") = 0 OrElse String.Compare(l_oEnum.Key.ToString, "BENEF_LABEL") = 0 Then
                Else
                    l_strVal = ""
                    If l_sbFields.Length = 0 Then
                        l_sbFields.Append(l_oEnum.Key.ToString)
                    Else
                        l_sbFields.Append(",")
                        l_sbFields.Append(l_oEnum.Key.ToString)
                    End If

                    If String.Compare(l_oEnum.Key.ToString, "REC_DATE") = 0 Then
                        l_strVal = "{fn now()}"
                    ElseIf String.Compare(l_oEnum.Key.ToString, "DATE_TIME_CREAT") = 0 Then
                        l_strVal = l_oEnum.Value.ToString
                    Else
                        l_strVal = l_oEnum.Value.ToString
                        FormatValue(l_strVal, p_hashType(l_oEnum.Key.ToString).ToString)
                    End If
                    If l_sbValues.Length = 0 Then
                        l_sbValues.Append(l_strVal.ToString)
                    Else
                        l_sbValues.Append(",")
                        l_sbValues.Append(l_strVal.ToString)
                    End If
                End If
            End While

            l_sbSqlCmd.Append(" INSERT INTO DTSPAYVIR (")
            l_sbSqlCmd.Append(l_sbFields.ToString)
            l_sbSqlCmd.Append(") VALUES (")
            l_sbSqlCmd.Append(l_sbValues)
            l_sbSqlCmd.Append(")")
            p_oCmd.CommandText = l_sbSqlCmd.ToString
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)

            ''''''''''''''''''''''''''''''''''''''''''RECUPERER LE DERNIER IDTRSVIR INSERER'''''''''''''''''''''''''''''

            l_sbSqlCmd.Append("select IDTRSVIR from DTSPAYVIR where RANDOM = ")
            l_sbSqlCmd.Append(p_hashVal("RANDOM").ToString)
            l_sbSqlCmd.Append(" AND IDBATCH = ")
            l_sbSqlCmd.Append(p_lngIdBatch.ToString)
            l_sbSqlCmd.Append(" AND DATE_TIME_CREAT = ")
            l_sbSqlCmd.Append(p_hashVal("DATE_TIME_CREAT").ToString)
            l_sbSqlCmd.Append(" ORDER BY IDTRSVIR DESC ")

            p_oCmd.CommandText = l_sbSqlCmd.ToString
            l_oResultSet = p_oCmd.Execute
            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)

            l_lngId = CLng(l_oResultSet.Fields("IDTRSVIR").Value)
            l_oResultSet.Close()
            l_oResultSet = Nothing

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            m_UpdateStatus(p_oCmd, l_lngId.ToString, p_hashVal("STATUS").ToString, p_hashVal("ACCT_FROM").ToString, p_hashVal("AMOUNT").ToString, p_hashVal("CURRENCY_AMOUNT").ToString, _
                            p_hashVal("OP_DATE").ToString, p_hashVal("BENEF_NAME").ToString, p_hashVal("PAYE").ToString, p_hashVal("OP_DATE_INIT").ToString, "")

            ''''''''''''''''''''''''''''''''''''cancellation beneficiary changes'''''''''''''''''''''''''''

            ' The staging payor row stays as the stored debit's payor row.
            m_KeepBenefTmp(p_oCmd, p_hashVal("IDTRSVIR").ToString, l_lngId, "IS_BENEF_NAME_TIERS_OCC")
            l_sbSqlCmd.Append("DELETE FROM DTSPAYBENEF_TMP WHERE IDTRSVIR = ")
            l_sbSqlCmd.Append(p_hashVal("IDTRSVIR").ToString)
            p_oCmd.CommandText = l_sbSqlCmd.ToString
            l_sbSqlCmd.Remove(0, l_sbSqlCmd.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            l_sbSqlCmd.Append("DELETE FROM DTSPAYVIR_TMP WHERE IDTRSVIR = ")
            l_sbSqlCmd.Append(p_hashVal("IDTRSVIR").ToString)
            p_oCmd.CommandText = l_sbSqlCmd.ToString
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            p_blnSuccess = True
        Catch ex As Exception
            FreeDbContext(l_oResultSet, Nothing, Nothing, 0)
            If (WriteStackTrace = False) Then
                WriteStackTrace = True
                RaiseComException("[3021]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[3021]" + ex.Message)
            End If
            Exit Sub
        Finally
            l_oEnum = Nothing
            l_sbFields = Nothing
            l_sbValues = Nothing
            l_strVal = Nothing
            l_strProfilName = Nothing
            l_strBenefNonResident = Nothing
            l_strBeneCty = Nothing
            l_strPayCty = Nothing
            l_strPayBk = Nothing
        End Try
    End Sub

End Class

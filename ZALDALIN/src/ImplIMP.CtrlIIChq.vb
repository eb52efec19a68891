Imports System.Runtime.InteropServices
Imports System.Text
Imports ADODB
Imports RalmedexCommonPay

Partial Public Class ImplIMP
    Inherits BASE

    Private Sub m_CtrlII_chq(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As System.IO.StreamWriter, ByRef p_hwdRptFile As System.IO.StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)
        Dim sSQL1, sSQLKeys, sSQLValues As New System.Text.StringBuilder("", 4096)
        Dim sTmp As String = ""
        Dim sBenefCtryCode As String = Nothing
        Dim sAgencyCtryCode As String = Nothing
        Dim sBenefNonResident As String = Nothing
        Dim oRs As Recordset = Nothing
        Dim nMajAutBenef As Integer
        Dim bIsComptaLine As Boolean = False
        Dim lMaxLength As Integer
        Dim sProfil As String = Nothing
        Dim lIdTrsVir As Long
        Dim iTXTBENEFMAXLENGTH As Integer = 0
        Dim hashEnum As IDictionaryEnumerator = Nothing
        Dim sLibbankPayDeb As String = Nothing
        Dim lConvRibTiers As Integer
        Dim lDeductCodeBic As Integer
        Dim lCodeBenefOnly As Integer
        Dim sURL As String = Nothing

        Try

            '          Control of the field 'TYPE OF OPERATION' 
            '          *******************************
            sTmp = p_hashVal.Item("VIR_TYPE").ToString
            If String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            If String.Compare(sTmp, "5") <> 0 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '          Control of the field 'CATEGORY CODE' 
            '          *******************************
            If String.IsNullOrEmpty(p_hashVal.Item("IDCAT").ToString) Then
                p_hashVal.Item("IDCAT") = ""
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            Else
                Dim lIdCat As Long
                If Not Long.TryParse(p_hashVal.Item("IDCAT").ToString, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, lIdCat) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            sSQL1.Append("SELECT IDCAT from CAT_TRANS_PAY where TYPETRANS=5 and IDCAT= ")
            sSQL1.Append(p_hashVal.Item("IDCAT").ToString)
            sSQL1.Append(" and VPNAME ='")
            sSQL1.Append(Entity_Name)
            sSQL1.Append("' and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
            sSQL1.Append(User_Name)
            sSQL1.Append("')")
            Try
                p_oCmd.CommandText = sSQL1.ToString
                oRs = p_oCmd.Execute
                sSQL1.Remove(0, sSQL1.Length)
            Catch e As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End Try

            If oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            oRs.Close()
            oRs = Nothing

            '         Control of the field 'ISSUING BANK' 
            '         ********************************* 
            sTmp = p_hashVal.Item("BANKEMET").ToString
            If Not String.IsNullOrEmpty(sTmp) Then
                sSQL1.Append("SELECT VPNAME from ENTITE where VPNAME = '")
                sSQL1.Append(sTmp.Trim.Replace("'", "''"))
                sSQL1.Append("' and TYPE_PARTENAIRE = 1")
                ' #####################################################################################################
                Try
                    p_oCmd.CommandText = sSQL1.ToString
                    oRs = p_oCmd.Execute
                    sSQL1.Remove(0, sSQL1.Length)
                Catch e As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' #####################################################################################################
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
                oRs.Close()
                oRs = Nothing
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '         Control of the field 'ORDERING CUSTOMER' 
            '         ******************************* 
            sTmp = p_hashVal.Item("DONORDRE").ToString
            If Not String.IsNullOrEmpty(sTmp) Then
                sSQL1.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '")
                sSQL1.Append(sTmp.Trim.Replace("'", "''"))
                sSQL1.Append("'")
                ' #####################################################################################################
                Try
                    p_oCmd.CommandText = sSQL1.ToString
                    oRs = p_oCmd.Execute
                    sSQL1.Remove(0, sSQL1.Length)
                Catch e As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' #####################################################################################################
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If

                Dim igNonResident As Integer = CType(oRs.Fields("NONRESIDENT").Value, Integer)

                oRs.Close()
                oRs = Nothing
            Else
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of PROFIL 
            '        ***************** 
            sSQL1.Append("SELECT IDPROFIL,PROFORMNAME from PROFIL_PAY where TYPETRANS=5 and VPNAME='")
            sSQL1.Append(Entity_Name)
            sSQL1.Append("' AND CODEAGENCE=N'")
            sSQL1.Append(p_hashVal.Item("BANKEMET").ToString.Trim.Replace("'", "''"))
            sSQL1.Append("' AND CATEGORIE=")
            sSQL1.Append(p_hashVal.Item("IDCAT").ToString)
            ' #####################################################################################################
            Try
                p_oCmd.CommandText = sSQL1.ToString
                oRs = p_oCmd.Execute
                sSQL1.Remove(0, sSQL1.Length)
            Catch e As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End Try
            ' #####################################################################################################
            If oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If
            sProfil = oRs.Fields("PROFORMNAME").Value.ToString
            p_hashVal.Item("IDPROFIL") = oRs.Fields("IDPROFIL").Value.ToString
            oRs.Close()
            oRs = Nothing

            iTXTBENEFMAXLENGTH = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "Chqthpnamemaxlength", 35)

            sSQL1.Append("SELECT MAJAUTBENEF,CONVRIBTIERS,DEDUCTCODEBIC,CODEBENEFONLY from OPT_IMPORT2 where VPNAME = '")
            sSQL1.Append(Entity_Name)
            sSQL1.Append("' and IDCAT=")
            sSQL1.Append(p_hashVal.Item("IDCAT").ToString)
            ' #####################################################################################################
            Try
                p_oCmd.CommandText = sSQL1.ToString
                oRs = p_oCmd.Execute
                sSQL1.Remove(0, sSQL1.Length)
            Catch e As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End Try
            ' #####################################################################################################
            If Not oRs.EOF Then
                nMajAutBenef = CType(oRs.Fields("MAJAUTBENEF").Value, Integer)

                If String.IsNullOrEmpty(oRs.Fields("CONVRIBTIERS").Value.ToString) Then
                    lConvRibTiers = 0
                Else
                    lConvRibTiers = CType(oRs.Fields("CONVRIBTIERS").Value, Integer)
                End If

                If String.IsNullOrEmpty(oRs.Fields("DEDUCTCODEBIC").Value.ToString) Then
                    lDeductCodeBic = 0
                Else
                    lDeductCodeBic = CType(oRs.Fields("DEDUCTCODEBIC").Value, Integer)
                End If

                If Not String.IsNullOrEmpty(oRs.Fields("CODEBENEFONLY").Value.ToString) Then
                    lCodeBenefOnly = CType(oRs.Fields("CODEBENEFONLY").Value, Integer)
                End If
            Else
                nMajAutBenef = 0
                lConvRibTiers = 0
                lDeductCodeBic = 0
            End If
            oRs.Close()
            oRs = Nothing

            If nMajAutBenef = 0 Then

                '        MAJAUTBENEF not set , in the case of beneficiary update
                '        *******************************************************
                '       Control of the field 'BENEFICIARY' 
                '       *********************************** 
                sTmp = p_hashVal.Item("BENEF_NAME").ToString
                If String.IsNullOrEmpty(sTmp) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If

                sSQL1.Append("SELECT BENEF_NON_RESIDENT,BENEF_BANK_COUNTRY,BENEF_LABEL from BENEF where BENEF_NAME = N'")
                sSQL1.Append(sTmp.Replace("'", "''").Trim)
                sSQL1.Append("' and VPNAME = '")
                sSQL1.Append(Entity_Name)
                sSQL1.Append("'")
                ' #####################################################################################################
                Try
                    p_oCmd.CommandText = sSQL1.ToString
                    oRs = p_oCmd.Execute
                    sSQL1.Remove(0, sSQL1.Length)
                Catch e As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' #####################################################################################################
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If

                sBenefNonResident = oRs.Fields("BENEF_NON_RESIDENT").Value.ToString
                If String.IsNullOrEmpty(sBenefNonResident) Then
                    sBenefNonResident = "0"
                End If

                sBenefCtryCode = oRs.Fields("BENEF_BANK_COUNTRY").Value.ToString

                If Not oRs.Fields("BENEF_LABEL").Value Is DBNull.Value AndAlso p_hashVal.Item("BENEF_LABEL").ToString.Length > iTXTBENEFMAXLENGTH Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", iTXTBENEFMAXLENGTH.ToString, p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
                oRs.Close()
                oRs = Nothing
            Else
                ' MAJAUTBENEF not 0 , beneficiary update or insert
                ' ***********************************************
                '       Control of the field 'BENEFICIARY' 
                '       ************************************ 
                m_CtrlIIBenefFromVirImp(p_hashVal, bIsComptaLine, p_oCmd, p_i, lConvRibTiers, lDeductCodeBic, p_hwdRjFile, "chq", sBenefNonResident, p_hwdRptFile, sBenefCtryCode, iTXTBENEFMAXLENGTH)
                If bIsComptaLine Then
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            '       Start of Beneficiary Group Update
            '       ********************************* 
            sTmp = p_hashVal.Item("PAYEE_GROUP").ToString
            If Not String.IsNullOrEmpty(sTmp) Then
                sSQL1.Append("SELECT IDGRP from GRP_BENEF where LIBELLE =N'")
                sSQL1.Append(sTmp.Replace("'", "''").Trim)
                sSQL1.Append("' and VPNAME='")
                sSQL1.Append(Entity_Name)
                sSQL1.Append("' and IDGRP not in (select IDGRP from AUTOACCBENE where VUNAME='")
                sSQL1.Append(User_Name)
                sSQL1.Append("')")
                ' #######################################################################################################
                Try
                    p_oCmd.CommandText = sSQL1.ToString
                    oRs = p_oCmd.Execute
                    sSQL1.Remove(0, sSQL1.Length)
                Catch e As Exception
                    oRs = Nothing
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End Try
                ' ######################################################################################################
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_GROUPE_DE_BE", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
                sSQL1.Append("insert into GRP_BENEF_LIST (IDGRP,VPNAME,BENEF_NAME) values (")
                sSQL1.Append(oRs.Fields("IDGRP").Value.ToString)
                sSQL1.Append(", '")
                sSQL1.Append(Entity_Name)
                sSQL1.Append("',N'")
                sSQL1.Append(p_hashVal.Item("BENEF_NAME").ToString.Replace("'", "''"))
                sSQL1.Append("' )")
                ' ###########################################################################################################
                Try
                    p_oCmd.CommandText = sSQL1.ToString
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    sSQL1.Remove(0, sSQL1.Length)
                Catch e As Exception
                    sSQL1.Remove(0, sSQL1.Length)
                End Try
                oRs.Close()
                oRs = Nothing
            End If

            '  Control of PAYEUR
            '  **********************
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqonbehalfof", "NO"), "YES") = 0 Then
                sTmp = p_hashVal.Item("PAYEUR").ToString
                If Not String.IsNullOrEmpty(sTmp) Then
                    sSQL1.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '")
                    sSQL1.Append(sTmp.Trim.Replace("'", "''"))
                    sSQL1.Append("'")
                    ' ##########################################################################################################
                    Try
                        p_oCmd.CommandText = sSQL1.ToString
                        oRs = p_oCmd.Execute
                        sSQL1.Remove(0, sSQL1.Length)
                    Catch e As Exception
                        oRs = Nothing
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End Try
                    ' ###########################################################################################################
                    If oRs.EOF Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    Dim igNonResident As Integer = CType(oRs.Fields("NONRESIDENT").Value, Integer)

                    oRs.Close()
                    oRs = Nothing
                Else
                    p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString
                End If
            Else
                p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString
            End If

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqdebitaccountholder", "NO"), "YES") = 0 Then
                sSQL1.Append("SELECT COMPTE,LIBBANK,TYPE_CPTE.TYPE_TRANSACTION,AGENCE.CODEPAYS,CPTE.COMPTE from CPTE,TYPE_CPTE,AGENCE where TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE and VPNAME = '")
                sSQL1.Append(p_hashVal.Item("PAYEUR").ToString.Replace("'", "''"))
            Else
                sSQL1.Append("SELECT COMPTE,LIBBANK,TYPE_CPTE.TYPE_TRANSACTION,AGENCE.CODEPAYS,CPTE.COMPTE from CPTE,TYPE_CPTE,AGENCE where TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE and VPNAME = '")
                sSQL1.Append(p_hashVal.Item("DONORDRE").ToString.Replace("'", "''"))
            End If

            sSQL1.Append("' and (COMPTE=N'")
            sSQL1.Append(p_hashVal.Item("ACCT_FROM").ToString.Replace("'", "''"))
            sSQL1.Append("' OR CRITERE_ECLATEMENT=N'")
            sSQL1.Append(p_hashVal.Item("ACCT_FROM").ToString.Trim.Replace("'", "''"))
            sSQL1.Append("')")
            ' ########################################################################################################
            Try
                p_oCmd.CommandText = sSQL1.ToString
                oRs = p_oCmd.Execute
                sSQL1.Remove(0, sSQL1.Length)
            Catch e As Exception
                oRs = Nothing
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", e.Message, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End Try
            ' #######################################################################################################
            If oRs.EOF Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            p_hashVal.Item("ACCT_FROM") = oRs.Fields("COMPTE").Value.ToString.Trim

            If CType(oRs.Fields("TYPE_TRANSACTION").Value, Integer) <> 2 And CType(oRs.Fields("TYPE_TRANSACTION").Value, Integer) <> 3 Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            sLibbankPayDeb = oRs.Fields("LIBBANK").Value.ToString.Trim
            sAgencyCtryCode = oRs.Fields("CODEPAYS").Value.ToString.Trim
            oRs.Close()
            oRs = Nothing

            If (String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqalldebitaccount", "NO"), "NO") = 0 AndAlso String.Compare(sLibbankPayDeb, p_hashVal.Item("BANKEMET").ToString.Trim) <> 0) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DEBITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            If String.Compare(sAgencyCtryCode, sBenefCtryCode) <> 0 Then
                If Not IsDomesticPayment(sAgencyCtryCode, sBenefCtryCode, GetValueProfilEx(Service_Name, Dsn_App, sProfil, "ChqDebitedCreditedAccountCountryRules", "")) Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
            End If

            '        Control of the field 'CUSTOMER REFERENCE' 
            '        **************************************** 
            lMaxLength = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chquserreference", 128)
            sTmp = p_hashVal.Item("USER_REFERENCE").ToString

            If lMaxLength > 0 And String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            ElseIf sTmp.Length > lMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", lMaxLength.ToString, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of the field 'REFERENCE' 
            '        ******************************** 
            lMaxLength = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqreference", 12)
            sTmp = p_hashVal.Item("REFERENCE").ToString
            If lMaxLength > 0 And String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            ElseIf sTmp.Length > lMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", lMaxLength.ToString, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            lMaxLength = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqamount", 0)

            sTmp = p_hashVal.Item("AMOUNT").ToString
            If String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If
            Dim dAmount As Double
            If Not Double.TryParse(sTmp, dAmount) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If
            sTmp = CType(sTmp, Double).ToString
            If sTmp.Length > lMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", lMaxLength.ToString, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            If Not IsValidAmount(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of the field 'CURRENCY_AMOUNT' 
            '        ************************************** 
            sTmp = p_hashVal.Item("CURRENCY_AMOUNT").ToString
            If String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If
            If Not IsCurrencyCode(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of the field 'OPERATION_DATE and VALUE DATE' 
            '        *************************************************** 
            sTmp = p_hashVal.Item("OP_DATE").ToString
            If String.IsNullOrEmpty(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If
            If Not IsValidDate(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            If m_CtrlOpDate(sTmp, p_oCmd, p_hashVal, p_i, p_hwdRjFile, "chq") Then
                p_blnSuccess = False
                Exit Sub
            End If

            sTmp = p_hashVal.Item("VAL_DATE").ToString
            If Not IsValidDate(sTmp) Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of the field 'FINALITY' 
            '        ******************************* 
            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfinality", "NO"), "YES") = 0 Then
                sTmp = p_hashVal.Item("FINALITY").ToString
                Select Case sTmp
                    Case "0"
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfinalitystandard", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "1"
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfinalitysalary", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "2"
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfinalitysupplier", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case "3"
                        If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfinalitypension", "NO"), "NO") = 0 Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    Case Else
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINALITE_IN", "", p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                End Select
            Else
                p_hashVal.Item("FINALITY") = "0"
            End If

            '        Control of the field 'REASON' 
            '        ***************************** 
            lMaxLength = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqreason", 0)

            sTmp = p_hashVal.Item("MOTIF").ToString
            If Not String.IsNullOrEmpty(sTmp) AndAlso sTmp.Length > lMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MOT", lMaxLength.ToString, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Control of the field 'CHARGE' 
            '        **************************** 
            sTmp = p_hashVal.Item("IMP_FRAIS").ToString
            Select Case GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfees", "NO")
                Case "YES"
                    If String.IsNullOrEmpty(sTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    ElseIf sTmp <> "1" AndAlso sTmp <> "2" Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End If
                Case Else
                    If m_blnStrictCtrl AndAlso Not String.IsNullOrEmpty(sTmp) Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES_", "", p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    Else
                        p_hashVal.Item("IMP_FRAIS") = "0"
                    End If
            End Select

            '        Control of the field 'FREE TEXT' 
            '        ******************************** 
            lMaxLength = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqfreetext", 0)
            sTmp = p_hashVal.Item("TEXTELIBRE").ToString
            If Not String.IsNullOrEmpty(sTmp) AndAlso sTmp.Length > lMaxLength Then
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", lMaxLength.ToString, p_hwdRjFile, "chq")
                p_blnSuccess = False
                Exit Sub
            End If

            '        Insertion in table VIR 
            '        ********************** 
            m_objDateTime = m_objDateTime.AddSeconds(1)
            p_hashVal.Item("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            hashEnum = p_hashVal.GetEnumerator
            While hashEnum.MoveNext
                If String.Compare(hashEnum.Key.ToString, "IDTRSVIR") <> 0 And String.Compare(hashEnum.Key.ToString, "PAYEE_GROUP") <> 0 And String.Compare(hashEnum.Key.ToString, "NUMTRN") <> 0 And String.Compare(hashEnum.Key.ToString, "LIB_REMISE") <> 0 Then
                    sTmp = ""
                    If sSQLKeys.Length = 0 Then
                        sSQLKeys.Append(hashEnum.Key.ToString)
                    Else
                        sSQLKeys.Append(",")
                        sSQLKeys.Append(hashEnum.Key.ToString)
                    End If

                    If String.Compare(hashEnum.Key.ToString, "REC_DATE") = 0 Then
                        sTmp = "{fn now()}"
                    Else
                        If String.Compare(hashEnum.Key.ToString, "DATE_TIME_CREAT") = 0 Then
                            sTmp = hashEnum.Value.ToString
                        Else
                            sTmp = hashEnum.Value.ToString
                            FormatValue(sTmp, p_hashType.Item(hashEnum.Key.ToString).ToString)
                        End If
                    End If

                    If sSQLValues.Length = 0 Then
                        sSQLValues.Append(sTmp.ToString)
                    Else
                        sSQLValues.Append(",")
                        sSQLValues.Append(sTmp.ToString)
                    End If
                End If
            End While

            sSQL1.Append(" INSERT INTO VIR (")
            sSQL1.Append(sSQLKeys.ToString)
            sSQL1.Append(") VALUES (")
            sSQL1.Append(sSQLValues)
            sSQL1.Append(")")
            p_oCmd.CommandText = sSQL1.ToString
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            sSQL1.Remove(0, sSQL1.Length)
            sSQL1.Append("select IDTRSVIR from VIR where RANDOM = ")
            sSQL1.Append(p_hashVal.Item("RANDOM").ToString)
            sSQL1.Append(" AND IDBATCH = ")
            sSQL1.Append(p_lngIdBatch.ToString)
            sSQL1.Append(" AND DATE_TIME_CREAT = ")
            sSQL1.Append(p_hashVal.Item("DATE_TIME_CREAT").ToString)
            p_oCmd.CommandText = sSQL1.ToString
            oRs = p_oCmd.Execute
            sSQL1.Remove(0, sSQL1.Length)
            lIdTrsVir = CLng(oRs.Fields("IDTRSVIR").Value)
            oRs.Close()
            oRs = Nothing

            ' ###################################################################################################
            m_UpdateStatus(p_oCmd, lIdTrsVir.ToString, p_hashVal.Item("STATUS").ToString, p_hashVal.Item("ACCT_FROM").ToString, p_hashVal.Item("AMOUNT").ToString, p_hashVal.Item("CURRENCY_AMOUNT").ToString, p_hashVal.Item("OP_DATE").ToString, p_hashVal.Item("BENEF_NAME").ToString, "", p_hashVal.Item("OP_DATE_INIT").ToString, "")
            ' ####################################################################################################

            If (GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqurldoc", 0) = 1) Then
                p_blnSuccess = True
                m_CtrlII_urlvir(p_oCmd, p_hashVal, "chq", lIdTrsVir, p_hwdRjFile, p_blnSuccess, p_i)
                If p_blnSuccess = False Then
                    Exit Sub
                End If
            End If

            If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicestructuredmode", "NO"), "YES") = 0 Then
                Dim dAmountTotal As Decimal = 0
                Dim sSigne As String
                Dim sType As String
                Dim sDateSais As String
                Dim sMontantPaye As String
                Dim iArray As Integer
                Dim sArray() As String = Nothing
                Dim sTmp1 As String = ""

                sSQL1.Append("SELECT * FROM DTSPAYFACT_VIRCOM_TMP WHERE IDTRSVIR = ")
                sSQL1.Append(p_hashVal.Item("IDTRSVIR").ToString)
                p_oCmd.CommandText = sSQL1.ToString
                oRs = p_oCmd.Execute
                sSQL1.Remove(0, sSQL1.Length)
                If oRs.EOF Then
                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DETA_FACT_NR", "", p_hwdRjFile, "chq")
                    p_blnSuccess = False
                    Exit Sub
                End If
                iArray = 0
                While Not oRs.EOF
                    sType = ""
                    sSigne = ""
                    sURL = ""

                    DeductFactTypeSign(sType, sSigne, "chq", "NO", GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicesign", "NO"), "NO", "", oRs.Fields("SIGNE").Value.ToString, "")
                    Dim lLenLabel As Integer = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicelabel", 15)
                    sTmp1 = oRs.Fields("LIBELLE").Value.ToString
                    If Not String.IsNullOrEmpty(sTmp1) AndAlso sTmp1.Length > lLenLabel Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_LI", lLenLabel.ToString, p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    ' SIGNE
                    If GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicesign", "NO") = "YES" Then
                        If Not String.IsNullOrEmpty(sSigne) Then
                            If sSigne <> "1" AndAlso sSigne <> "2" Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_SIGNE_FACTU", "", p_hwdRjFile, "chq")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        Else
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_SIGNE_FACTUR", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                    End If

                    Dim lLenRefInt As Integer = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoiceintref", 15)

                    ' REFINTERNE
                    sTmp1 = oRs.Fields("REFINTERNE").Value.ToString
                    If Not String.IsNullOrEmpty(sTmp1) AndAlso sTmp1.Length > lLenRefInt Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REF", lLenRefInt.ToString, p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    ' REFBENEF
                    Dim lLenRefbenef As Integer = GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicebenefref", 15)
                    sTmp1 = oRs.Fields("REFBENEF").Value.ToString
                    If Not String.IsNullOrEmpty(sTmp1) AndAlso sTmp1.Length > lLenRefbenef Then
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFE", lLenRefbenef.ToString, p_hwdRjFile, "chq")
                        p_blnSuccess = False
                        Exit Sub
                    End If

                    ' DATESAIS
                    Select Case GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicedate", "NO")
                        Case "YES"
                            If String.IsNullOrEmpty(oRs.Fields("DATESAIS").Value.ToString) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_EMISSI", "", p_hwdRjFile, "chq")
                                p_blnSuccess = False
                                Exit Sub
                            Else
                                If Not IsValidDate(CType(oRs.Fields("DATESAIS").Value, Date).ToString("MM-dd-yyyy")) Then
                                    m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_", "", p_hwdRjFile, "chq")
                                    p_blnSuccess = False
                                    Exit Sub
                                Else
                                    sDateSais = CType(oRs.Fields("DATESAIS").Value, Date).ToString("MM-dd-yyyy")
                                    sDateSais = "{ts '" & sDateSais.Substring(6, 4) & "-" & sDateSais.Substring(0, 2) & "-" & sDateSais.Substring(3, 2) & " 00:00:00'}"
                                End If
                            End If
                        Case Else
                            sDateSais = "null"
                    End Select

                    ' MONTANTPAYE
                    Select Case GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicepaidamount", "NO")
                        Case "YES"
                            sTmp1 = oRs.Fields("MONTANTPAYE").Value.ToString
                            If String.IsNullOrEmpty(sTmp1) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_", "", p_hwdRjFile, "chq")
                                p_blnSuccess = False
                                Exit Sub
                            ElseIf Not IsValidAmount(sTmp1) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_I", "", p_hwdRjFile, "chq")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                            sMontantPaye = AmountToSql(sTmp1)
                            If String.Compare(sSigne, "1") = 0 Then
                                dAmountTotal = dAmountTotal + CType(AmountToDbl(sTmp1), Decimal)
                            Else
                                dAmountTotal = dAmountTotal - CType(AmountToDbl(sTmp1), Decimal)
                            End If
                        Case Else
                            sMontantPaye = "null"
                    End Select

                    ' FACTURE PDF
                    If GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqurldoc", 0) = 2 Then
                        If oRs.Fields("URL").Value Is DBNull.Value Then
                            sURL = "null"
                        Else
                            sURL = "'" & oRs.Fields("URL").Value.ToString.Replace("'", "''") & "'"
                        End If
                    Else
                        sURL = "null"
                    End If

                    ReDim Preserve sArray(iArray)

                    sSQL1.Append("INSERT INTO FACT_VIRCOM (VUNAME,VPNAME,SIGNE,NUMLIGFACT,IDTRSVIR,TYPE,LIBELLE,REFINTERNE,DATESAIS,MONTANTPAYE,REFBENEF,MONTANTFACTURE,JUSTIFICATION,URL) VALUES ('")
                    sSQL1.Append(oRs.Fields("VUNAME").Value.ToString)
                    sSQL1.Append("','")
                    sSQL1.Append(oRs.Fields("VPNAME").Value.ToString)
                    sSQL1.Append("',")
                    sSQL1.Append(If(String.IsNullOrEmpty(sSigne), "null", sSigne))
                    sSQL1.Append(",")
                    sSQL1.Append(CStr(iArray + 1))
                    sSQL1.Append(",")
                    sSQL1.Append(lIdTrsVir.ToString)
                    sSQL1.Append(",")
                    sSQL1.Append(sType)
                    sSQL1.Append(",N'")
                    sSQL1.Append(oRs.Fields("LIBELLE").Value.ToString.Replace("'", "''"))
                    sSQL1.Append("',N'")
                    sSQL1.Append(oRs.Fields("REFINTERNE").Value.ToString.Replace("'", "''"))
                    sSQL1.Append("',")
                    sSQL1.Append(sDateSais)
                    sSQL1.Append(",")
                    sSQL1.Append(sMontantPaye)
                    sSQL1.Append(",N'")
                    sSQL1.Append(oRs.Fields("REFBENEF").Value.ToString.Replace("'", "''"))
                    sSQL1.Append("',null,null,")
                    sSQL1.Append(sURL)
                    sSQL1.Append(")")
                    sArray(iArray) = sSQL1.ToString
                    sSQL1.Remove(0, sSQL1.Length)
                    iArray = iArray + 1

                    oRs.MoveNext()
                End While
                oRs.Close()
                oRs = Nothing

                If Not sArray Is Nothing Then
                    Dim imax As Integer = sArray.Length - 1

                    iArray = 0
                    While iArray <= imax
                        p_oCmd.CommandText = sArray(iArray)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        iArray = iArray + 1
                    End While
                End If

                Select Case GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicepaidamount", "NO")
                    Case "YES"
                        If GetValueProfilEx(Service_Name, Dsn_App, sProfil, "chqinvoicesign", "NO") = "YES" Then
                            If dAmountTotal <> CType(AmountToDbl(p_hashVal.Item("AMOUNT").ToString), Decimal) Then
                                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_MONTANT_T", "", p_hwdRjFile, "chq")
                                p_blnSuccess = False
                                Exit Sub
                            End If
                        ElseIf Math.Abs(dAmountTotal) <> Math.Abs(CType(AmountToDbl(p_hashVal.Item("AMOUNT").ToString), Decimal)) Then
                            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_MONTANT_T", "", p_hwdRjFile, "chq")
                            p_blnSuccess = False
                            Exit Sub
                        End If
                End Select

            End If

            p_blnSuccess = True


        Catch e As Exception
            Dim oCmdCpte As Command = Nothing
            Dim oCnxCpte As Connection = Nothing
            FreeDbContext(oRs, oCmdCpte, oCnxCpte, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3014]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[3014]" & e.Message)
            End If
            Exit Sub
        Finally
            If Not oRs Is Nothing Then
                If oRs.State = ObjectStateEnum.adStateOpen Then oRs.Close()
                oRs = Nothing
            End If
            hashEnum = Nothing
            sSQLKeys = Nothing
            sSQLValues = Nothing
            sTmp = Nothing
            sProfil = Nothing
            sBenefNonResident = Nothing
            sBenefCtryCode = Nothing
            sAgencyCtryCode = Nothing
            sLibbankPayDeb = Nothing
            sURL = Nothing
        End Try
    End Sub

End Class

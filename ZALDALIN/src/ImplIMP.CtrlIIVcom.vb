Imports ADODB
Imports System.IO
Imports System.Text
Imports System.Globalization

Partial Public Class ImplIMP
	Inherits BASE

	''' <summary>
	''' Methode CtrlII_vcom: Controle de coherence du fichier d'entree
	'''	                    du flux vcom)
	''' </summary>
	''' <param name="p_hashType">Pointeur sur la table de hashage des types de champs</param>
	''' <param name="p_hashVal">Pointeur sur la table de hashage des variables d'input</param>
	''' <param name="p_oCmd">Pointeur sur la commande ADO</param>
	''' <param name="p_blnSuccess">Valeur de retour (true si pas d'erreurs sur la transaction, false sinon)</param>
	''' <param name="p_hwdRjFile">Handle du fichier de rejet</param>
	''' <param name="p_hwdRptFile">Handle du fichier de rapport</param>
	''' <param name="p_i">Numero de la transaction en cours de traitement</param>
	''' <param name="p_lngIdBatch">Numero du batch de transactions</param>
	Private Sub m_CtrlII_vcom(ByRef p_hashType As Hashtable, ByRef p_hashVal As Hashtable, ByRef p_oCmd As ADODB.Command, ByRef p_blnSuccess As Boolean, ByRef p_hwdRjFile As StreamWriter, ByRef p_hwdRptFile As StreamWriter, ByVal p_i As Integer, ByVal p_lngIdBatch As Long)

		Dim sqlQuery As New StringBuilder("", 4096)
		Dim sqlField As New StringBuilder("", 4096)
		Dim sqlData As New StringBuilder("", 4096)
		Dim strVal As String = ""
		Dim oRs As ADODB.Recordset = Nothing
		Dim intmajautbenef As Integer
		Dim blnKO As Boolean = False
		Dim strProfil As String = Nothing
		Dim strNonResidentDonOrdre As String = Nothing
		Dim strNonResidentBenef As String = Nothing
		Dim strCountryCodeBank As String = Nothing
		Dim strCountryEmetteur As String = Nothing
		Dim strAgenceNameEmetteur As String = Nothing
		Dim intVarLen As Integer = 0
		Dim intCptCalc As Integer
		Dim i As Integer
		Dim intNbFacture As Integer
		Dim intVcType As Integer
		Dim lngIdTrsVir As Long
		Dim strURL As String = Nothing
		Dim arrSqlAutrRel() As String = Nothing
		Dim ikey As IDictionaryEnumerator = Nothing
		Dim intConvRibBenef As Integer
		Dim intDeductCodeBic As Integer
		Dim intcodebenefonly As Integer
		Dim decSumTmp As Decimal = 0
		Dim strCurrencyFact As String
		Dim strDoc As String
		Dim strDateSaisie As String
		Dim strSign As String
		Dim strMontantPaye As String
		Dim strMontantFactu As String
		Dim strMontantEcar As String
		Dim strJustifEcar As String
		Dim strDateCheance As String
		Dim blnGlobalCurrencyAmount As Boolean = True

		Try

			'CAT_TRANS
			strVal = p_hashVal.Item("VIR_TYPE").ToString()
			If String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSA", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			If String.Compare(strVal, "4") <> 0 Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_TRANSAC", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			If String.IsNullOrEmpty(p_hashVal.Item("IDCAT").ToString()) = True Then
				p_hashVal.Item("IDCAT") = ""
			End If
			If m_IsInteger(p_hashVal.Item("IDCAT").ToString()) = False Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			sqlQuery.Append("SELECT IDCAT from CAT_TRANS_PAY where TYPETRANS=4 and IDCAT= ")
			sqlQuery.Append(p_hashVal.Item("IDCAT").ToString())
			sqlQuery.Append(" and VPNAME ='")
			sqlQuery.Append(Entity_Name)
			sqlQuery.Append("' and IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
			sqlQuery.Append(User_Name)
			sqlQuery.Append("')")
			Try
				p_oCmd.CommandText = sqlQuery.ToString()
				oRs = p_oCmd.Execute
				sqlQuery.Remove(0, sqlQuery.Length)
			Catch objExcept As Exception
				oRs = Nothing
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End Try
			If oRs.EOF = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CATEGORIE_DE_TRA", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			oRs.Close()
			oRs = Nothing

			' ---------------------------------------------------------------------------------
			' Controles table ENTITE colonne VPNAME : Banque emetteur virement
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("BANKEMET").ToString()
			If String.IsNullOrEmpty(strVal) = False Then
				' Check ENTITE
				sqlQuery.Append("SELECT VPNAME from ENTITE where VPNAME = '")
				sqlQuery.Append(strVal.Trim().Replace("'", "''"))
				sqlQuery.Append("' and TYPE_PARTENAIRE = 1")
				Try
					p_oCmd.CommandText = sqlQuery.ToString()
					oRs = p_oCmd.Execute
					sqlQuery.Remove(0, sqlQuery.Length)
				Catch objExcept As Exception
					oRs = Nothing
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End Try
				If oRs.EOF = True Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMET", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				oRs.Close()
				oRs = Nothing
			Else
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BANQUE_EMETT", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			strVal = p_hashVal.Item("DONORDRE").ToString()
			If String.IsNullOrEmpty(strVal) = False Then
				'Check SIGN_ENT
				sqlQuery.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '")
				sqlQuery.Append(strVal.Trim().Replace("'", "''"))
				sqlQuery.Append("'")
				Try
					p_oCmd.CommandText = sqlQuery.ToString()
					oRs = p_oCmd.Execute
					sqlQuery.Remove(0, sqlQuery.Length)
				Catch objExcept As Exception
					oRs = Nothing
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End Try
				If oRs.EOF = True Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DOR", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				strNonResidentDonOrdre = CInt(oRs.Fields.Item("NONRESIDENT").Value).ToString
				If String.IsNullOrEmpty(strNonResidentDonOrdre) = True Then
					strNonResidentDonOrdre = "0"
				End If
				oRs.Close()
				oRs = Nothing
			Else
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DONNEUR_DORD", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			' Verification de l'existence du profil pour le paiement importe
			sqlQuery.Append("SELECT IDPROFIL,PROFORMNAME from PROFIL_PAY where TYPETRANS=4 and VPNAME='")
			sqlQuery.Append(Entity_Name)
			sqlQuery.Append("' AND CODEAGENCE=N'")
			sqlQuery.Append(p_hashVal.Item("BANKEMET").ToString().Trim().Replace("'", "''"))
			sqlQuery.Append("' AND CATEGORIE=")
			sqlQuery.Append(p_hashVal.Item("IDCAT").ToString())
			Try
				p_oCmd.CommandText = sqlQuery.ToString()
				oRs = p_oCmd.Execute
				sqlQuery.Remove(0, sqlQuery.Length)
			Catch objExcept As Exception
				oRs = Nothing
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End Try
			If oRs.EOF = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAS_DE_PROF", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			strProfil = oRs.Fields.Item("PROFORMNAME").Value.ToString()
			p_hashVal.Item("IDPROFIL") = oRs.Fields.Item("IDPROFIL").Value.ToString()
			oRs.Close()
			oRs = Nothing
			intVcType = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vctype", 0)
			intVarLen = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "Vcthpnamemaxlength", 35)

			sqlQuery.Append("SELECT MAJAUTBENEF,CONVRIBTIERS,DEDUCTCODEBIC,CODEBENEFONLY from OPT_IMPORT2 where VPNAME = '")
			sqlQuery.Append(Entity_Name)
			sqlQuery.Append("' and IDCAT=")
			sqlQuery.Append(p_hashVal.Item("IDCAT").ToString())
			Try
				p_oCmd.CommandText = sqlQuery.ToString()
				oRs = p_oCmd.Execute
				sqlQuery.Remove(0, sqlQuery.Length)
			Catch objExcept As Exception
				oRs = Nothing
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End Try
			If oRs.EOF = False Then
				intmajautbenef = CInt(oRs.Fields.Item("MAJAUTBENEF").Value)
				If String.IsNullOrEmpty(oRs.Fields.Item("CONVRIBTIERS").Value.ToString) Then
					intConvRibBenef = 0
				Else
					intConvRibBenef = CInt(oRs.Fields.Item("CONVRIBTIERS").Value)
				End If
				If String.IsNullOrEmpty(oRs.Fields.Item("DEDUCTCODEBIC").Value.ToString) Then
					intDeductCodeBic = 0
				Else
					intDeductCodeBic = CInt(oRs.Fields.Item("DEDUCTCODEBIC").Value)
				End If

				If String.IsNullOrEmpty(oRs.Fields.Item("CODEBENEFONLY").Value.ToString) Then
					intcodebenefonly = 0
				Else
					intcodebenefonly = CInt(oRs.Fields.Item("CODEBENEFONLY").Value)
				End If
			Else
				intmajautbenef = 0
				intConvRibBenef = 0
				intDeductCodeBic = 0
				intcodebenefonly = 0
			End If
			oRs.Close()
			oRs = Nothing

			' ---------------------------------------------------------------------------------
			' Controles table BENEF : PAYE
			' ---------------------------------------------------------------------------------
			If intmajautbenef = 0 Then
				strVal = p_hashVal.Item("PAYE").ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					' Check BENEF
					sqlQuery.Append("SELECT BENEF_NON_RESIDENT,BENEF_BANK_COUNTRY from BENEF where BENEF_NAME = '")
					sqlQuery.Append(strVal.Replace("'", "''").Trim())
					sqlQuery.Append("' and VPNAME = '")
					sqlQuery.Append(Entity_Name)
					sqlQuery.Append("'")
					Try
						p_oCmd.CommandText = sqlQuery.ToString()
						oRs = p_oCmd.Execute
						sqlQuery.Remove(0, sqlQuery.Length)
					Catch objExcept As Exception
						oRs = Nothing
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End Try
					If oRs.EOF = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_INEXIS", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
					strNonResidentBenef = oRs.Fields.Item("BENEF_NON_RESIDENT").Value.ToString()
					If String.IsNullOrEmpty(strNonResidentBenef) = True Then
						strNonResidentBenef = "0"
					End If
					strCountryCodeBank = oRs.Fields.Item("BENEF_BANK_COUNTRY").Value.ToString()
					oRs.Close()
					oRs = Nothing
					If intcodebenefonly = 0 Then
						sqlQuery.Append("SELECT BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY,BENEF_LABEL FROM BENEF_TMP WHERE IDTRSVIR = ")
						sqlQuery.Append(p_hashVal.Item("IDTRSVIR").ToString())
						Try
							p_oCmd.CommandText = sqlQuery.ToString()
							oRs = p_oCmd.Execute
							sqlQuery.Remove(0, sqlQuery.Length)
						Catch objExcept As Exception
							oRs = Nothing
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End Try
						If oRs.EOF = True Then
							strVal = ""
						Else
							strVal = oRs.Fields.Item("BENEF_RIB").Value.ToString()

							If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VcPAYMULmode", ""), "SEPA") = 0 Then
								If IsCountryInSEPAZone(oRs.Fields.Item("BENEF_BANK_COUNTRY").Value.ToString()) = False Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If CInt(oRs.Fields.Item("BENEF_RIB_TYPE").Value) <> 1 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If oRs.Fields.Item("BENEF_BIC_CODE").Value Is DBNull.Value Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 8 AndAlso oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 11 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							End If

							'RQ-00000-4318
							If oRs.Fields.Item("BENEF_LABEL").Value IsNot DBNull.Value AndAlso
							   oRs.Fields.Item("BENEF_LABEL").Value.ToString().Length > intVarLen Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", intVarLen.ToString(), p_hwdRjFile,
												 "vcom")
								p_blnSuccess = False
								Exit Sub
							End If

						End If
						oRs.Close()
						oRs = Nothing
						If String.IsNullOrEmpty(strVal) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
						sqlQuery.Append("SELECT BENEF_NAME from BENEF where BENEF_RIB=N'")
						sqlQuery.Append(strVal.Replace("'", "''"))
						sqlQuery.Append("' and BENEF_NAME = '")
						sqlQuery.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''").Trim())
						sqlQuery.Append("' and VPNAME = '")
						sqlQuery.Append(Entity_Name)
						sqlQuery.Append("'")
						Try
							p_oCmd.CommandText = sqlQuery.ToString()
							oRs = p_oCmd.Execute
							sqlQuery.Remove(0, sqlQuery.Length)
						Catch objExcept As Exception
							oRs = Nothing
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End Try
						If oRs.EOF = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BAN", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
						oRs.Close()
						oRs = Nothing
					Else
						sqlQuery.Append("SELECT BENEF_BIC_CODE,BENEF_RIB,BENEF_RIB_TYPE,BENEF_BANK_COUNTRY,BENEF_LABEL FROM BENEF WHERE BENEF_NAME = N'")
						sqlQuery.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''"))
						sqlQuery.Append("' AND VPNAME = '")
						sqlQuery.Append(Entity_Name)
						sqlQuery.Append("'")
						Try
							p_oCmd.CommandText = sqlQuery.ToString()
							oRs = p_oCmd.Execute
							sqlQuery.Remove(0, sqlQuery.Length)
						Catch objExcept As Exception
							oRs = Nothing
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End Try
						If oRs.EOF = True Then
							strVal = ""
						Else
							strVal = oRs.Fields.Item("BENEF_RIB").Value.ToString()

							If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VcPAYMULmode", ""), "SEPA") = 0 Then
								If IsCountryInSEPAZone(oRs.Fields.Item("BENEF_BANK_COUNTRY").Value.ToString()) = False Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If CInt(oRs.Fields.Item("BENEF_RIB_TYPE").Value) <> 1 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If oRs.Fields.Item("BENEF_BIC_CODE").Value Is DBNull.Value Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
								If oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 8 AndAlso oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 11 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							End If

							'RQ-00000-4318
							If oRs.Fields.Item("BENEF_LABEL").Value IsNot DBNull.Value AndAlso
							   oRs.Fields.Item("BENEF_LABEL").Value.ToString().Length > intVarLen Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", intVarLen.ToString(), p_hwdRjFile,
												 "vcom")
								p_blnSuccess = False
								Exit Sub
							End If

						End If
						oRs.Close()
						oRs = Nothing
						If String.IsNullOrEmpty(strVal) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IDENTIFIANT_BA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
				Else
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYE_NON_RE", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			Else
				m_CtrlIIBenefFromVirImp(p_hashVal, blnKO, p_oCmd, p_i, intConvRibBenef, intDeductCodeBic, p_hwdRjFile, "vcom", strNonResidentBenef, p_hwdRptFile, strCountryCodeBank, intVarLen)
				If blnKO = True Then
					p_blnSuccess = False
					Exit Sub
				End If
				If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VcPAYMULmode", ""), "SEPA") = 0 Then
					sqlQuery.Append("SELECT BENEF_BANK_COUNTRY,BENEF_RIB_TYPE,BENEF_BIC_CODE,BENEF_RIB FROM BENEF WHERE BENEF_NAME = N'")
					sqlQuery.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''"))
					sqlQuery.Append("' AND VPNAME = '")
					sqlQuery.Append(Entity_Name)
					sqlQuery.Append("'")
					Try
						p_oCmd.CommandText = sqlQuery.ToString()
						oRs = p_oCmd.Execute
						sqlQuery.Remove(0, sqlQuery.Length)
					Catch objExcept As Exception
						oRs = Nothing
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End Try
					If oRs.EOF = False Then
						If IsCountryInSEPAZone(oRs.Fields.Item("BENEF_BANK_COUNTRY").Value.ToString()) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_ZONE_SEPA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
						If CInt(oRs.Fields.Item("BENEF_RIB_TYPE").Value) <> 1 Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTCR_TYPE_IBAN", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
						If oRs.Fields.Item("BENEF_BIC_CODE").Value Is DBNull.Value Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
						If oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 8 AndAlso oRs.Fields.Item("BENEF_BIC_CODE").Value.ToString().Length <> 11 Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_BK_TIERS", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
					oRs.Close()
					oRs = Nothing
				End If
			End If

			'Controles table GRP_BENEF
			strVal = p_hashVal.Item("PAYEE_GROUP").ToString()
			'Check GRP_BENEF
			If String.IsNullOrEmpty(strVal) = False Then
				sqlQuery.Append("SELECT IDGRP from GRP_BENEF where LIBELLE =N'")
				sqlQuery.Append(strVal.Replace("'", "''").Trim())
				sqlQuery.Append("' and VPNAME='")
				sqlQuery.Append(Entity_Name)
				sqlQuery.Append("' and IDGRP not in (select IDGRP from AUTOACCBENE where VUNAME='")
				sqlQuery.Append(User_Name)
				sqlQuery.Append("')")
				Try
					p_oCmd.CommandText = sqlQuery.ToString()
					oRs = p_oCmd.Execute
					sqlQuery.Remove(0, sqlQuery.Length)
				Catch objExcept As Exception
					oRs = Nothing
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End Try
				If oRs.EOF = True Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_GROUPE_DE_BE", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				Else
					sqlQuery.Append("insert into GRP_BENEF_LIST (IDGRP,VPNAME,BENEF_NAME) values (")
					sqlQuery.Append(oRs.Fields.Item("IDGRP").Value.ToString())
					sqlQuery.Append(", '")
					sqlQuery.Append(Entity_Name)
					sqlQuery.Append("',N'")
					sqlQuery.Append(p_hashVal.Item("PAYE").ToString().Replace("'", "''"))
					sqlQuery.Append("' )")
					Try
						p_oCmd.CommandText = sqlQuery.ToString()
						p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
						sqlQuery.Remove(0, sqlQuery.Length)
					Catch objExcept As Exception
						sqlQuery.Remove(0, sqlQuery.Length)
					End Try
				End If
				oRs.Close()
				oRs = Nothing
			End If
			' ---------------------------------------------------------------------------------
			' Controles table SIGN_ENT : DONNEUR_ORDRE
			' ---------------------------------------------------------------------------------
			If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
								strProfil, "vconbehalfof", "NO"), "YES") = 0 Then
				strVal = p_hashVal.Item("PAYEUR").ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					'Check SIGN_ENT
					sqlQuery.Append("SELECT NONRESIDENT from SIGN_ENT where VPNAME = '")
					sqlQuery.Append(strVal.Trim().Replace("'", "''"))
					sqlQuery.Append("'")
					Try
						p_oCmd.CommandText = sqlQuery.ToString()
						oRs = p_oCmd.Execute
						sqlQuery.Remove(0, sqlQuery.Length)
					Catch objExcept As Exception
						oRs = Nothing
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End Try
					If oRs.EOF = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYEUR_INEX", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
					strNonResidentDonOrdre = CInt(oRs.Fields.Item("NONRESIDENT").Value).ToString
					If String.IsNullOrEmpty(strNonResidentDonOrdre) = True Then
						strNonResidentDonOrdre = "0"
					End If
					oRs.Close()
					oRs = Nothing
				Else
					p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString()
				End If
			Else
				p_hashVal.Item("PAYEUR") = p_hashVal.Item("DONORDRE").ToString()
			End If

			' ---------------------------------------------------------------------------------
			' Controles table CPTE : ACCT_FROM
			' ---------------------------------------------------------------------------------
			'RQ-00000-4080
			'RQ-00000-4433
			sqlQuery.Append(
				"SELECT AGENCE.IDBIC,AGENCE.CODEPAYS,COMPTE,LIBBANK,TYPE_CPTE.TYPE_TRANSACTION,CPTE.FORMAT_COMPTE,CPTE.COMPTE from CPTE,TYPE_CPTE,AGENCE where TYPE_CPTE.NOM_COMPTE=CPTE.NOM_COMPTE and CPTE.CODEAGENCE=AGENCE.CODEAGENCE and VPNAME = '")
			sqlQuery.Append(p_hashVal.Item("PAYEUR").ToString().Replace("'", "''"))
			sqlQuery.Append("' and (COMPTE=N'")
			sqlQuery.Append(p_hashVal.Item("ACCT_FROM").ToString().Replace("'", "''"))
			sqlQuery.Append("' OR CRITERE_ECLATEMENT=N'")
			sqlQuery.Append(p_hashVal.Item("ACCT_FROM").ToString().Trim().Replace("'", "''"))
			sqlQuery.Append("')")
			Try
				p_oCmd.CommandText = sqlQuery.ToString()
				oRs = p_oCmd.Execute
				sqlQuery.Remove(0, sqlQuery.Length)
			Catch objExcept As Exception
				oRs = Nothing
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End Try
			If oRs.EOF = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_A_DEBIT", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			p_hashVal.Item("ACCT_FROM") = oRs.Fields.Item("COMPTE").Value.ToString().Trim()
			'RQ-00000-4080
			If ((CInt(oRs.Fields.Item("TYPE_TRANSACTION").Value) <> 2) And (CInt(oRs.Fields.Item("TYPE_TRANSACTION").Value) <> 3)) Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			strAgenceNameEmetteur = oRs.Fields.Item("LIBBANK").Value.ToString.Trim()
			strCountryEmetteur = oRs.Fields.Item("CODEPAYS").Value.ToString.Trim()

			If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
								strProfil, "VcPAYMULmode", ""), "SEPA") = 0 Then
				If IsCountryInSEPAZone(strCountryEmetteur) = False Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_ZONE_SEPA", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				If CInt(oRs.Fields.Item("FORMAT_COMPTE").Value) <> 2 Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CPTDB_TYPE_IBAN", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				If oRs.Fields.Item("IDBIC").Value Is DBNull.Value Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				If oRs.Fields.Item("IDBIC").Value.ToString().Trim().Length <> 8 AndAlso oRs.Fields.Item("IDBIC").Value.ToString().Trim().Length <> 11 Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODEBIC_AG_CPTE_DEB", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			End If
			oRs.Close()
			oRs = Nothing

			If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
							strProfil, "Vcalldebitaccount", "NO"), "NO") = 0 _
				AndAlso String.Compare(strAgenceNameEmetteur, p_hashVal.Item("BANKEMET").ToString.Trim) <> 0 Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DEBITER_NOT_IN_THE_BANK", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			If intVcType = 0 AndAlso String.Compare(strCountryEmetteur.Trim(), strCountryCodeBank.Trim()) <> 0 AndAlso
			   Not IsDomesticPayment(strCountryEmetteur, strCountryCodeBank,
												GetValueProfilEx(Service_Name, Dsn_App, strProfil,
																 "VcDebitedCreditedAccountCountryRules", "")) Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			' ---------------------------------------------------------------------------------
			' Controle du champs BENEF_NAME
			' ---------------------------------------------------------------------------------
			If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcbeneficiary", "NO"), "YES") = 0 Then
				If String.IsNullOrEmpty(p_hashVal.Item("BENEF_NAME").ToString()) = True Then
					If p_hashVal.Item("BENEF_LABEL").ToString().Length <= 35 Then
						p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("BENEF_LABEL").ToString()
					Else
						p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("BENEF_LABEL").ToString().Substring(0, 35)
					End If
				End If

				If String.IsNullOrEmpty(p_hashVal.Item("BENEF_NAME").ToString()) = True Then
					p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("PAYE").ToString()
				End If
				sqlQuery.Append("SELECT BENEF_NON_RESIDENT,BENEF_LABEL from BENEF where BENEF_NAME = N'")
				sqlQuery.Append(p_hashVal.Item("BENEF_NAME").ToString.Replace("'", "''").Trim())
				sqlQuery.Append("' and VPNAME = '")
				sqlQuery.Append(Entity_Name)
				sqlQuery.Append("'")
				Try
					p_oCmd.CommandText = sqlQuery.ToString()
					oRs = p_oCmd.Execute
					sqlQuery.Remove(0, sqlQuery.Length)
				Catch objExcept As Exception
					oRs = Nothing
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End Try
				If oRs.EOF = True Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAY_TIERS_INEXISTANT", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				If oRs.Fields.Item("BENEF_LABEL").Value.ToString().Length > intVarLen Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_BENEF_LABEL_LEN", intVarLen.ToString(), p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
				oRs.Close()
				oRs = Nothing
			Else
				p_hashVal.Item("BENEF_NAME") = p_hashVal.Item("PAYE").ToString()
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs USER_REFERENCE
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("USER_REFERENCE").ToString()
			intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcuserreference", 128)
			If intCptCalc > 0 And String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_USERREFERENCE_N", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			Else
				If strVal.Length > intCptCalc Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", intCptCalc.ToString(), p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs REFERENCE
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("REFERENCE").ToString()

			intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcreference", 16)
			If intCptCalc > 0 And String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_REFERENCE_N", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			Else
				If strVal.Length > intCptCalc Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_RE", intCptCalc.ToString(), p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs AMOUNT : montant du virement
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("AMOUNT").ToString()
			intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcamount", 0)
			If String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			'RQ-00000-4344
			Try
				strVal = CDbl(strVal).ToString()
			Catch Exp As InvalidCastException
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End Try
			If strVal.Length > intCptCalc Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MO", intCptCalc.ToString(), p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If
			If IsValidAmount(strVal) = False Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_DE_T", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs CURRENCY_AMOUNT : code devise
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("CURRENCY_AMOUNT").ToString()
			If String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			Else
				' Check CURRENCY_AMOUNT
				If IsCurrencyCode(strVal) = False Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				Else
					If String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VcPAYMULmode", ""), "SEPA") = 0 Then
						If String.Compare(strVal, "EUR") <> 0 Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CURRENCY_AMOUNT_SEPA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
				End If
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs OP_DATE : date execution souhaitee
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("OP_DATE").ToString()
			If String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_DEXECUTION", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			Else
				If IsValidDate(strVal) = False Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs VAL_DATE : date de valeur
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("VAL_DATE").ToString()
			' La date de valeur peut etre Null
			If IsValidDate(strVal) = False Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_VALDATE", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs IMP_FRAIS : imputation des frais
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("IMP_FRAIS").ToString()
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcfees", "NO")
				Case "YES"
					' Obligatoire
					If String.IsNullOrEmpty(strVal) = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DE", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					Else
						' Check IMP_FRAIS
						Select Case strVal
							Case "1"
								If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
												strProfil, "vcfeespayor", "NO"), "NO") = 0 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Case "2"
								If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
												strProfil, "vcfeespayor", "NO"), "NO") = 0 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Case "3"
								If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
												strProfil, "vcfeesshare", "NO"), "NO") = 0 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Case Else
								' Contole rends obligatoire
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
						End Select
					End If

				Case Else
					If String.IsNullOrEmpty(strVal) = False Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_IMPUTATION_DES_", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
					p_hashVal.Item("IMP_FRAIS") = "0"
			End Select

			' ---------------------------------------------------------------------------------
			' Controle du champs FRAIS_ACCOUNT : compte spec. pour debiter frais virement
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("FRAIS_ACCOUNT").ToString()
			Select Case p_hashVal.Item("IMP_FRAIS").ToString()
				Case "1", "3"
					If String.IsNullOrEmpty(strVal) = True Then
						' Valeur par defaut : compte a debiter du virement
						p_hashVal.Item("FRAIS_ACCOUNT") = p_hashVal.Item("ACCT_FROM").ToString()
					Else
						' Check CPTE au niveau du partenaire payeur
						sqlQuery.Append("SELECT COMPTE from CPTE where VPNAME = '")
						sqlQuery.Append(p_hashVal.Item("PAYEUR").ToString().Replace("'", "''"))
						sqlQuery.Append("' and COMPTE=N'")
						sqlQuery.Append(strVal.Replace("'", "''"))
						sqlQuery.Append("'")
						Try
							p_oCmd.CommandText = sqlQuery.ToString()
							oRs = p_oCmd.Execute
							sqlQuery.Remove(0, sqlQuery.Length)
						Catch objExcept As Exception
							oRs = Nothing
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", objExcept.Message, p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End Try
						If oRs.EOF = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAI", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						Else
							oRs.Close()
							oRs = Nothing
						End If
					End If
				Case Else
					If String.IsNullOrEmpty(p_hashVal.Item("FRAIS_ACCOUNT").ToString()) = False Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_COMPTE_DE_FRAIS", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
			End Select

			' ---------------------------------------------------------------------------------
			' Controle du champs REG_MODE : mode de reglement
			' ---------------------------------------------------------------------------------
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcpaymentmode", "NO")
				Case "YES"			    ' Obligatoire
					strVal = p_hashVal.Item("REG_MODE").ToString()
					If String.IsNullOrEmpty(strVal) = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGL", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					Else
						Select Case strVal
							Case "1"
								If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
												strProfil, "vcpaymentmodest", "NO"), "NO") = 0 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Case "5"
								If String.Compare(GetValueProfilEx(Service_Name, Dsn_App,  _
												strProfil, "vcpaymentmodelchq", "NO"), "NO") = 0 Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Case Else
								' Contole rends obligatoire
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MODE_DE_REGLE", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
						End Select
					End If  ' mode de reglement
				Case Else
					p_hashVal.Item("REG_MODE") = "0"
			End Select
			' ---------------------------------------------------------------------------------
			' Controle du champs BENEF_LETCHQ :
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("BENEF_LETCHQ").ToString()
			intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcbenefletchq", 0)
			If String.IsNullOrEmpty(strVal) = False Then
				If strVal.Length > intCptCalc Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_DU", intCptCalc.ToString(), p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If
			End If
			' ---------------------------------------------------------------------------------
			' Compter le nombre d'occurrence de factures pr verif nombre factures
			' ---------------------------------------------------------------------------------
			p_oCmd.CommandText = "SELECT count(*) AS CN FROM DTSPAYFACT_VIRCOM_TMP WHERE IDTRSVIR = " & p_hashVal.Item("IDTRSVIR").ToString()
			oRs = p_oCmd.Execute
			intNbFacture = CInt(oRs.Fields.Item("CN").Value)
			oRs.Close()
			oRs = Nothing

			' ---------------------------------------------------------------------------------
			' Controle du champs NBR_FACTURE : nombre de factures (occurrences)
			' ---------------------------------------------------------------------------------
			strVal = p_hashVal.Item("NBR_FACTURE").ToString()
			If String.IsNullOrEmpty(strVal) = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FAC", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			Else
				If IsValidNumber(strVal) = False Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FACT", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				Else
					If CInt(strVal) <> intNbFacture Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_NOMBRE_DE_FACTU", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If
			End If

			' ---------------------------------------------------------------------------------
			' Controle du champs ECO_MOTIF : motif economique
			' ---------------------------------------------------------------------------------
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcecoreason", "NO")
				Case "YES"			    ' Obligatoire
					If CInt(strNonResidentDonOrdre) <> CInt(strNonResidentBenef) Then
						strVal = p_hashVal.Item("ECO_MOTIF").ToString()
						If (String.IsNullOrEmpty(strVal) = False) Then
							If String.Compare(strCountryEmetteur, "ES") = 0 AndAlso
							   String.Compare(GetValueProfilEx(Service_Name, Dsn_App, strProfil, "VcPAYMULmode", ""), "SEPA") <> 0 Then
								If IsEcomotifES(strVal, GetValueProfilEx(Service_Name, Dsn_App,  _
											strProfil, "vcopenecoreason", "NO")) = False Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							Else
								If IsEcomotif(strVal, GetValueProfilEx(Service_Name, Dsn_App,  _
											strProfil, "vcopenecoreason", "NO")) = False Then
									m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOM", "", p_hwdRjFile, "vcom")
									p_blnSuccess = False
									Exit Sub
								End If
							End If
						End If
					Else
						' Si le paiement est domestique
						p_hashVal.Item("ECO_MOTIF") = ""
					End If

				Case Else
					If m_blnStrictCtrl = True Then
						If String.IsNullOrEmpty(p_hashVal.Item("ECO_MOTIF").ToString()) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MOTIF_ECONOMI", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
			End Select

			' ---------------------------------------------------------------------------------
			' Controle du champs COUNTRY : pays declarant
			' ---------------------------------------------------------------------------------
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vccountrycode", "NO")
				Case "YES"			    ' Obligatoire
					strVal = p_hashVal.Item("COUNTRY").ToString()
					If String.IsNullOrEmpty(strVal) = False Then
						' Controle uniquement si le paiement est international
						If CInt(strNonResidentDonOrdre) <> CInt(strNonResidentBenef) Then
							If IsCountryCode(strVal) = False Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLAR", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							End If
						Else
							' Si le paiement est domestique
							' Le pays declarant n'est pas saisi
							p_hashVal.Item("COUNTRY") = ""
						End If
					End If
				Case Else
					If m_blnStrictCtrl = True Then
						If String.IsNullOrEmpty(p_hashVal.Item("COUNTRY").ToString()) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_PAYS_DECLARA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
			End Select

			' -----------------------------------------------------------------
			' Controle du champs INDIC_PAIEMENT : indicateur de paiement
			' -----------------------------------------------------------------
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcindpayment", "NO")
				Case "YES"			    ' Obligatoire
					Select Case p_hashVal.Item("INDIC_PAIEMENT").ToString()
						Case "1", "2"
							' Ok
						Case Else
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_INDICATEUR_P", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
					End Select

				Case Else
					If m_blnStrictCtrl = True Then
						If String.IsNullOrEmpty(p_hashVal.Item("INDIC_PAIEMENT").ToString()) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINANCEMENT_", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
					' Valeur par defaut
					p_hashVal.Item("INDIC_PAIEMENT") = "1"
			End Select

			' --------------------------------------------------------------------------
			' Controle du champs ACTION_PAIEMENT : action souhaitee
			' --------------------------------------------------------------------------
			Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcactionpayment", "NO")
				Case "YES"	' Obligatoire
					Select Case p_hashVal.Item("ACTION_PAIEMENT").ToString()
						Case "1", "2", "3"
							' On verifie aussi les valeurs possibles en fonction de
							' l'indicateur de paiement. "0", "1"
							If String.Compare(p_hashVal.Item("INDIC_PAIEMENT").ToString(), "1") = 0 And _
								(String.Compare(p_hashVal.Item("ACTION_PAIEMENT").ToString(), "1") <> 0 And _
								String.Compare(p_hashVal.Item("ACTION_PAIEMENT").ToString(), "2") <> 0) Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACTION_PAIEME", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							End If
							If String.Compare(p_hashVal.Item("INDIC_PAIEMENT").ToString(), "2") = 0 And _
								String.Compare(p_hashVal.Item("ACTION_PAIEMENT").ToString(), "3") <> 0 Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACTION_PAIEME", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							End If

						Case Else
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ACTION_PAIEM", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
					End Select

				Case Else
					If m_blnStrictCtrl = True Then
						If String.IsNullOrEmpty(p_hashVal.Item("ACTION_PAIEMENT").ToString()) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FINANCEMENT_", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
					p_hashVal.Item("ACTION_PAIEMENT") = "3"
			End Select

			If String.Compare(p_hashVal.Item("ACTION_PAIEMENT").ToString(), "1") = 0 Then
				' Indice VCC
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcindex", 0)
				strVal = p_hashVal.Item("INDEX_VCC").ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_IND", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				' MARGE
				strVal = p_hashVal.Item("MARGE").ToString()
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcmarge", 0)
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_MA", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				Else
					p_hashVal.Item("MARGE") = "0"
				End If

				' TEXTE LIBRE
				strVal = p_hashVal.Item("TEXTELIBRE").ToString()
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcfreetext", 0)
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_TEX", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If
			Else
				p_hashVal.Item("INDEX_VCC") = ""
				p_hashVal.Item("MARGE") = "0"
				p_hashVal.Item("TEXTELIBRE") = ""
			End If

			' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
			' Inserer dans la table VIR
			' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
			m_objDateTime = m_objDateTime.AddSeconds(1)
			p_hashVal.Item("DATE_TIME_CREAT") = m_objDateTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)

			' --- Compoze le SQL
			ikey = p_hashVal.GetEnumerator()
			While ikey.MoveNext()
				If _
					(String.Compare(ikey.Key.ToString(), "IDTRSVIR") <> 0 AndAlso _
					String.Compare(ikey.Key.ToString(), "PAYEE_GROUP") <> 0 AndAlso _
					String.Compare(ikey.Key.ToString(), "NUMTRN") <> 0) And _
					String.Compare(ikey.Key.ToString(), "LIB_REMISE") <> 0 AndAlso _
					String.Compare(ikey.Key.ToString(), "BENEF_LABEL") <> 0 _
					Then
					strVal = ""
					If sqlField.Length = 0 Then
						sqlField.Append(ikey.Key.ToString())
					Else
						sqlField.Append(",")
						sqlField.Append(ikey.Key.ToString())
					End If
					If String.Compare(ikey.Key.ToString(), "REC_DATE") = 0 Then
						strVal = "{fn now()}"
					ElseIf String.Compare(ikey.Key.ToString(), "DATE_TIME_CREAT") = 0 Then
						strVal = ikey.Value.ToString()
					Else
						strVal = ikey.Value.ToString()
						FormatValue(strVal, p_hashType.Item(ikey.Key.ToString()).ToString())
					End If
					If sqlData.Length = 0 Then
						sqlData.Append(strVal.ToString())
					Else
						sqlData.Append(",")
						sqlData.Append(strVal.ToString())
					End If
				End If
			End While

			' --- Insert dans la table VIR
			sqlQuery.Append(" INSERT INTO VIR (")
			sqlQuery.Append(sqlField.ToString())
			sqlQuery.Append(") VALUES (")
			sqlQuery.Append(sqlData)
			sqlQuery.Append(")")
			p_oCmd.CommandText = sqlQuery.ToString()
			p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
			sqlQuery.Remove(0, sqlQuery.Length)

			' --- Recuperation de l'ID de VIR inserer
			sqlQuery.Append("select IDTRSVIR from VIR where RANDOM = ")
			sqlQuery.Append(p_hashVal.Item("RANDOM").ToString())
			sqlQuery.Append(" AND IDBATCH = ")
			sqlQuery.Append(p_lngIdBatch.ToString())
			sqlQuery.Append(" AND DATE_TIME_CREAT = ")
			sqlQuery.Append(p_hashVal.Item("DATE_TIME_CREAT").ToString())
			p_oCmd.CommandText = sqlQuery.ToString()
			oRs = p_oCmd.Execute
			sqlQuery.Remove(0, sqlQuery.Length)
			lngIdTrsVir = CLng(oRs.Fields.Item("IDTRSVIR").Value)
			oRs.Close()
			oRs = Nothing

			'maj des statuts d'ordre
			m_UpdateStatus(p_oCmd, lngIdTrsVir.ToString(), p_hashVal.Item("STATUS").ToString(), p_hashVal.Item("ACCT_FROM").ToString(), p_hashVal.Item("AMOUNT").ToString(), p_hashVal.Item("CURRENCY_AMOUNT").ToString(), p_hashVal.Item("OP_DATE").ToString(), p_hashVal.Item("BENEF_NAME").ToString(), p_hashVal.Item("PAYE").ToString(), p_hashVal.Item("OP_DATE_INIT").ToString(), "")

			' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
			' Controle des informations de factures : table FACT_VIRCOM
			' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
			' ==============================================================================
			' On verifie l' URL si present (option PARAM)
			'==============================================================================
			If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcurldoc", 0) = 1 Then
				' L'existance du fichier sera controlee lors de la generation du script .xml
				p_blnSuccess = True
				Call m_CtrlII_urlvir(p_oCmd, p_hashVal, "vcom", lngIdTrsVir, p_hwdRjFile, p_blnSuccess, p_i)
				If p_blnSuccess = False Then
					Exit Sub
				End If
			End If
			'RQ-00000-4916
			sqlQuery.Append("SELECT * FROM DTSPAYFACT_VIRCOM_TMP WHERE IDTRSVIR = ")
			sqlQuery.Append(p_hashVal.Item("IDTRSVIR").ToString())
			p_oCmd.CommandText = sqlQuery.ToString()
			oRs = p_oCmd.Execute
			sqlQuery.Remove(0, sqlQuery.Length)

			If oRs.EOF = True Then
				m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DETA_FACT_NR", "", p_hwdRjFile, "vcom")
				p_blnSuccess = False
				Exit Sub
			End If

			i = 0

			While (oRs.EOF = False)
				strDoc = ""
				strSign = ""
				strURL = ""
				DeductFactTypeSign(strDoc, strSign, "vcom", _
									GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicetype", "NO"), _
									GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicesign", "NO"), _
									GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicexmltype", "NO"), _
									oRs.Fields.Item("TYPE").Value.ToString(), _
									oRs.Fields.Item("SIGNE").Value.ToString(), _
									oRs.Fields.Item("TYPE_XML").Value.ToString())

				If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicetype", "NO") = "YES" Then
					If String.IsNullOrEmpty(strDoc) = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_FAC", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					Else
						If IsInvoiceType(strDoc) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_TYPE_DE_FACT", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					End If
				End If

				strVal = oRs.Fields.Item("TYPE_XML").Value.ToString()
				If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicexmltype", "NO") = "YES" Then
					If String.IsNullOrEmpty(strVal) = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPE", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					Else
						Select Case strVal
							Case "CINV", "CNFA", "CREN", "DEBN", "DNFA", "HIRI", "MSIN", "SBIN"
								' Ok
							Case Else
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_XMLTYPE_INVALID", strVal, p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
						End Select
					End If
				End If

				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoiceaddinfo", 0)
				strVal = oRs.Fields.Item("ADD_INFO").Value.ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_ADDINFO", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				' --- Libelle facture
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicelabel", 15)
				strVal = oRs.Fields.Item("LIBELLE").Value.ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_LI", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicenumber", 0)
				strVal = oRs.Fields.Item("NUMDOC").Value.ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VCOM_IMP_ERR1", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				ElseIf intCptCalc > 0 Then
					m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VCOM_IMP_ERR2", "", p_hwdRjFile, "vcom")
					p_blnSuccess = False
					Exit Sub
				End If

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du signe de la facture
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicesign", "NO") = "YES" Then
					If String.IsNullOrEmpty(strSign) = False Then
						' Valeur saisie : controle validite
						If strSign <> "1" AndAlso strSign <> "2" Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_SIGNE_FACTU", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If
					Else
						' Sign obligatoire
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_SIGNE_FACTUR", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				' --- Reference interne facture
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoiceintref", 15)
				strVal = oRs.Fields.Item("REFINTERNE").Value.ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REF", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				' --- Reference beneficiaire facture
				intCptCalc = GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicebenefref", 15)
				strVal = oRs.Fields.Item("REFBENEF").Value.ToString()
				If String.IsNullOrEmpty(strVal) = False Then
					If strVal.Length > intCptCalc Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LONGUEUR_REFE", intCptCalc.ToString, p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If
				End If

				' --- Date d'emission de la facture
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicedate", "NO")
					Case "YES"
						If String.IsNullOrEmpty(oRs.Fields.Item("DATESAIS").Value.ToString()) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DATE_EMISSI", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						Else
							If IsValidDate(CDate(oRs.Fields.Item("DATESAIS").Value).ToString("MM-dd-yyyy")) = False Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_FORMAT_DATE_", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							Else
								strDateSaisie = CDate(oRs.Fields.Item("DATESAIS").Value).ToString("MM-dd-yyyy")
								strDateSaisie = "{ts '" & strDateSaisie.Substring(6, 4) & "-" & _
													strDateSaisie.Substring(0, 2) & "-" & _
													strDateSaisie.Substring(3, 2) & " 00:00:00'}"
							End If
						End If
					Case Else
						strDateSaisie = "null"
				End Select
				' --- Date d'echeance de la facture
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoiceduedate", "NO")
					Case "YES"
						If String.IsNullOrEmpty(oRs.Fields.Item("DATEECH").Value.ToString()) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VCOM_IMP_ERR3", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						Else
							If IsValidDate(CDate(oRs.Fields.Item("DATEECH").Value).ToString("MM-dd-yyyy")) = False Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_VCOM_IMP_ERR4", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							Else
								' --- Date d'echeance facture
								strDateCheance = CDate(oRs.Fields.Item("DATEECH").Value).ToString("MM-dd-yyyy")
								strDateCheance = "{ts '" & strDateCheance.Substring(6, 4) & "-" & _
													strDateCheance.Substring(0, 2) & "-" & _
													strDateCheance.Substring(3, 2) & " 00:00:00'}"
							End If
						End If

					Case Else
						strDateCheance = "null"

				End Select

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du champs Montant facture deja paye
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicepaidamount", "NO")
					Case "YES"
						strVal = oRs.Fields.Item("MONTANTPAYE").Value.ToString()
						If String.IsNullOrEmpty(strVal) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						If IsValidAmount(strVal) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_PAYE_I", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						strMontantPaye = AmountToSql(strVal)

						' Selon le signe, le montant paye s'ajoute ou se soustrait du total
						If String.Compare(strSign, "1") = 0 Then
							decSumTmp = decSumTmp + CDec(AmountToDbl(strVal))
						Else
							decSumTmp = decSumTmp - CDec(AmountToDbl(strVal))
						End If
					Case Else
						strMontantPaye = "null"
				End Select

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du champs Montant de l'occurence de facture
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicedueamount", "NO")
					Case "YES"
						strVal = oRs.Fields.Item("MONTANTFACTURE").Value.ToString()
						If String.IsNullOrEmpty(strVal) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_FACTU", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						If IsValidAmount(strVal) = False Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_FACTUR", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						strMontantFactu = AmountToSql(strVal)
					Case Else
						strMontantFactu = "null"
				End Select

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du champs Montant ecart facture
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoiceamountgap", "NO")
					Case "YES"			' Obligatoire
						strVal = oRs.Fields.Item("AMOUNTGAP").Value.ToString()
						If String.IsNullOrEmpty(strVal) = True Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_ECA", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						' montantfacture - montantpaye = montantecart
						If (AmountToDbl(strMontantFactu) - AmountToDbl(strMontantPaye)) <> AmountToDbl(strVal) Then
							m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_ECAR", "", p_hwdRjFile, "vcom")
							p_blnSuccess = False
							Exit Sub
						End If

						strMontantEcar = AmountToSql(strVal)
					Case Else
						strMontantEcar = "null"
				End Select

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du champs JUSTIFICATION : motif economique / ecart facture
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicegapreason", "NO")
					Case "YES"
						' Si montant d'ecart = 0 : pas d'ecart = pas de justificatif
						' Sinon le champ justification prend une valeur de 1 a 9
						If AmountToDbl(strMontantEcar) = 0 Then
							If String.IsNullOrEmpty(oRs.Fields.Item("JUSTIFICATION").Value.ToString()) = False Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_MONTANT_ECAR_2", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							Else
								strJustifEcar = "0"
							End If
						Else
							strJustifEcar = oRs.Fields.Item("JUSTIFICATION").Value.ToString()
							If String.IsNullOrEmpty(strJustifEcar) = True Then
								' --- Erreur : Refus de la facture entiere
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_JUSTIFICATIO", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							Else
								Select Case strJustifEcar
									Case "1", "2", "3", "4", "5", "6", "7", "8", "9"
										' Ok
									Case Else
										' Erreur : justification inexistante dans la nomenclature
										m_GenXmlRptRejet(p_i, p_hashVal, "IDS_JUSTIFICATION_", "", p_hwdRjFile, "vcom")
										p_blnSuccess = False
										Exit Sub
								End Select
							End If
						End If
					Case Else
						strJustifEcar = "0"
				End Select

				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				' Controle du champs feuille de route (Devise facture)
				' --------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
				If intVcType = 1 Then
					strVal = oRs.Fields.Item("CURRENCY_AMOUNT").Value.ToString()
					If String.IsNullOrEmpty(strVal) = True Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_DEVISE_NON_", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If

					' Controle du format du code devise
					If IsCurrencyCode(strVal) = False Then
						m_GenXmlRptRejet(p_i, p_hashVal, "IDS_CODE_DEVISE_", "", p_hwdRjFile, "vcom")
						p_blnSuccess = False
						Exit Sub
					End If

					' Gestion du cas où la devise de la facture est hétérogène à celle du virement
					If String.Compare(p_hashVal.Item("CURRENCY_AMOUNT").ToString(), strVal) <> 0 Then
						blnGlobalCurrencyAmount = False
					End If

					strCurrencyFact = strVal
				Else
					strCurrencyFact = "null"
				End If

				' --- Chemin d'acces + Nom du document facture
				If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcurldoc", 0) = 2 Then
					If oRs.Fields.Item("URL").Value Is DBNull.Value Then
						strURL = "null"
					Else
						strURL = "'" & oRs.Fields.Item("URL").Value.ToString().Replace("'", "''") & "'"
					End If
				Else
					strURL = "null"
				End If

				ReDim Preserve arrSqlAutrRel(i)
				sqlQuery.Append("INSERT INTO FACT_VIRCOM (VUNAME,VPNAME,SIGNE,NUMLIGFACT,IDTRSVIR,TYPE,LIBELLE,REFINTERNE,DATESAIS,MONTANTPAYE,REFBENEF,MONTANTFACTURE,JUSTIFICATION,TYPE_XML,ADD_INFO,NUMDOC,DATEECH,CURRENCY_AMOUNT,URL) VALUES ('")
				sqlQuery.Append(oRs.Fields.Item("VUNAME").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("','")
				sqlQuery.Append(oRs.Fields.Item("VPNAME").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',")
				sqlQuery.Append(If(String.IsNullOrEmpty(strSign), "null", strSign))
				sqlQuery.Append(",")
				sqlQuery.Append(CStr(i + 1))
				sqlQuery.Append(",")
				sqlQuery.Append(lngIdTrsVir.ToString())
				sqlQuery.Append(",")
				sqlQuery.Append(strDoc)
				sqlQuery.Append(",N'")
				sqlQuery.Append(oRs.Fields.Item("LIBELLE").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',N'")
				sqlQuery.Append(oRs.Fields.Item("REFINTERNE").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',")
				sqlQuery.Append(strDateSaisie)
				sqlQuery.Append(",")
				sqlQuery.Append(strMontantPaye) ' Montant paye
				sqlQuery.Append(",N'")
				sqlQuery.Append(oRs.Fields.Item("REFBENEF").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',")
				sqlQuery.Append(strMontantFactu)
				sqlQuery.Append(",")
				sqlQuery.Append(strJustifEcar)
				sqlQuery.Append(",N'")
				sqlQuery.Append(oRs.Fields.Item("TYPE_XML").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',N'")
				sqlQuery.Append(oRs.Fields.Item("ADD_INFO").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',N'")
				sqlQuery.Append(oRs.Fields.Item("NUMDOC").Value.ToString().Replace("'", "''"))
				sqlQuery.Append("',")
				sqlQuery.Append(strDateCheance)
				sqlQuery.Append(",")
				If intVcType = 1 Then
					sqlQuery.Append("'")
					sqlQuery.Append(strCurrencyFact)
					sqlQuery.Append("'")
				Else
					sqlQuery.Append(strCurrencyFact)
				End If
				sqlQuery.Append(",")
				sqlQuery.Append(strURL)
				sqlQuery.Append(")")
				arrSqlAutrRel(i) = sqlQuery.ToString()
				sqlQuery.Remove(0, sqlQuery.Length)

				i = i + 1
				oRs.MoveNext()
			End While
			oRs.Close()
			oRs = Nothing
			'--- Execute SQL
			If arrSqlAutrRel IsNot Nothing Then
				For i = 0 To arrSqlAutrRel.Length - 1
					p_oCmd.CommandText = arrSqlAutrRel(i)
					p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
				Next
			End If
			'--- Verification du Montant total paye avec le montant saisi (montant virement)
			If blnGlobalCurrencyAmount = True Then
				Select Case GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicepaidamount", "NO")
					Case "YES"
						If GetValueProfilEx(Service_Name, Dsn_App, strProfil, "vcinvoicesign", "NO") = "YES" Then
							If decSumTmp <> CDec(AmountToDbl(p_hashVal.Item("AMOUNT").ToString())) Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_MONTANT_T", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							End If
						Else
							If Math.Abs(decSumTmp) <> Math.Abs(CDec(AmountToDbl(p_hashVal.Item("AMOUNT").ToString()))) Then
								m_GenXmlRptRejet(p_i, p_hashVal, "IDS_LE_MONTANT_T", "", p_hwdRjFile, "vcom")
								p_blnSuccess = False
								Exit Sub
							End If
						End If
				End Select
			End If
			p_blnSuccess = True

		Catch e As Exception
			FreeDbContext(oRs, Nothing, Nothing, 0)
			If WriteStackTrace = False Then
				WriteStackTrace = True
				RaiseComException("[3017]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[3017]" & e.Message)
			End If
			Exit Sub
		Finally
			If oRs IsNot Nothing AndAlso (oRs.State And ADODB.ObjectStateEnum.adStateOpen) = ADODB.ObjectStateEnum.adStateOpen Then
				oRs.Close()
			End If
			oRs = Nothing
			ikey = Nothing
			sqlField = Nothing
			sqlData = Nothing
			strVal = Nothing
			strProfil = Nothing
			strNonResidentDonOrdre = Nothing
			strNonResidentBenef = Nothing
			strCountryCodeBank = Nothing
			strCountryEmetteur = Nothing
			strAgenceNameEmetteur = Nothing
			strDateCheance = Nothing
			strDoc = Nothing
			strDateSaisie = Nothing
			strSign = Nothing
			strMontantPaye = Nothing
			strMontantFactu = Nothing
			strMontantEcar = Nothing
			strJustifEcar = Nothing
		End Try

	End Sub

	Private Shared Function m_IsInteger(ByVal p_strValue As String) As Boolean
		Dim lngValue As Long
		Return Long.TryParse(p_strValue, NumberStyles.Integer, CultureInfo.InvariantCulture, lngValue)
	End Function

End Class

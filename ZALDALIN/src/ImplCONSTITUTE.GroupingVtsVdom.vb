' Groups pending transfers into remises. VIR_TYPE 1 transfers go through
' m_MakeSecondLevelGroupmentVts and VIR_TYPE 2 transfers through m_MakeSecondLevelGroupmentVdom,
' while m_MakeSecondLevelGroupmentUnitaryVdom opens one remise per transfer. The grouped variants
' read YES/NO flags from the named profile and turn the enabled flags into an ORDER BY appended to
' the caller's SELECT. They then walk the sorted rows and open a new remise whenever any enabled
' key differs from the previous row's. Every row is then set to STATUS 6 with its remise ID in
' DTSPAYVIR, logged through UpdateTableStatus into DTSPAYSTATUS_VIR and written to the report by
' m_DisplayListe. All three use the caller's Command for the SELECT and for every update, and add
' the number of remises opened to the caller's ByRef counter.
Imports System.IO
Imports System.Text
Imports ADODB

Partial Public Class ImplCONSTITUTE : Inherits BASE
	'************************************************************************************************
	'Fonction: m_MakeSecondLevelGroupmentVts
	'Objet:	pre-identification des virements SEPA reccurents NATIONAUX ou EXPORT (VTS)
	'Entrée:  p_oCmd           -> Command
	'         p_strSqlSortRemise -> clause order by de l'instruction SQL extrayant les virements NATIONAUX ou EXPORT (VTS)
	'         P_iCompteurRemise  -> Compteur de remises
	'Sortie :  P_iCompteurRemise  -> Compteur de remises
	'************************************************************************************************
	Private Sub m_MakeSecondLevelGroupmentVts(ByRef p_oCmd As ADODB.Command, ByVal p_strProfilName As String, ByVal p_strSqlSortRemise As String, ByRef p_iCompteurRemise As Integer, _
				ByRef p_oRptFile As StreamWriter)
		' The profile flags decide both the sort columns and the break keys, and the two lists
		' must stay aligned. Grouping only compares each row with the one before it, so rows with
		' equal keys form a single remise only if the ORDER BY makes them adjacent. Example: with
		' only Vtsamecurrency set to YES and sorted currencies EUR, EUR, USD, the first row opens
		' remise A, the second joins it, the third opens remise B, and p_iCompteurRemise grows by
		' 2.
		Dim strGrpByAgence As String
		Dim strGrpByApplicant As String
		Dim strGrpByPayor As String
		Dim strGrpByDebitedAccount As String
		Dim strGrpByValueDate As String
		Dim strGrpByExecutDate As String
		Dim strGrpByCurrency As String
		Dim strGrpByPriority As String
		Dim strGrpByFinality As String

		' strSortCriteria collects the comma-separated ORDER BY columns. strSqlSelect is reused
		' first for the SELECT and then for each UPDATE, and is emptied with Remove after every
		' use so statements never run together.
		Dim strSortCriteria As New StringBuilder("", 512)
		Dim strSqlSelect As New StringBuilder("", 2048)

		Dim oRecordset As ADODB.Recordset = Nothing

		Dim strPreCodeAgence As String
		Dim strPreDonordre As String
		Dim strPrePayeur As String
		Dim strPrePayeurAcct As String
		Dim strPreValueDate As String
		Dim strPreExecutDate As String
		Dim strPreVtsCurrency As String
		Dim strPreVtsPriority As String
		Dim strPreVtsFinality As String

		Dim strCurCodeAgence As String
		Dim strCurDonordre As String
		Dim strCurPayeur As String
		Dim strCurPayeurAcct As String
		Dim strCurValueDate As String
		Dim strCurExecutDate As String
		Dim strCurVtsCurrency As String
		Dim strCurVtsPriority As String
		Dim strCurVtsFinality As String

		' Starts True so the first row always opens a remise, even when no criterion is enabled
		' and every key equals its initial value. In that case every row of the result lands in
		' one single remise.
		Dim bFirstLoop As Boolean = True
		Dim strIdRemise As String = ""
		Try
			strPreCodeAgence = ""
			strPreDonordre = ""
			strPrePayeur = ""
			strPrePayeurAcct = ""
			strPreValueDate = ""
			strPreExecutDate = ""
			strPreVtsCurrency = ""
			strPreVtsFinality = "0"
			strPreVtsPriority = ""
			'Ordonner les virements en fonction du profil
			strGrpByAgence = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameagencyfordebitedaccount", "NO")
			strGrpByApplicant = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameapplicant", "NO")
			strGrpByPayor = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamepayor", "NO")
			strGrpByDebitedAccount = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamedebitedaccount", "NO")
			strGrpByValueDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamevaluedate", "NO")
			strGrpByExecutDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsameexecutiondate", "NO")
			strGrpByCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamecurrency", "NO")
			strGrpByPriority = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamepriority", "NO")
			strGrpByFinality = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vtsamefinality", "NO")

			Dim strGrpByFeesImputation As String = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName,
																	"Vtsamefeesimputation", "NO")
			Dim strPreFeesImputation As String = ""

			' The append order is the sort priority: agency, applicant, payor, debited account,
			' execution date, value date, currency, finality, priority, fees imputation. The "c1."
			' and "VIR." prefixes must be aliases defined in the SELECT passed as
			' p_strSqlSortRemise. Example: applicant and currency enabled give
			' "VIR.DONORDRE,VIR.CURRENCY_AMOUNT".
			If (String.Compare(strGrpByAgence, "YES") = 0) Then
				strSortCriteria.Append("c1.CODEAGENCE")
			End If
			If (String.Compare(strGrpByApplicant, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.DONORDRE")
			End If
			If (String.Compare(strGrpByPayor, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.PAYEUR")
			End If
			If (String.Compare(strGrpByDebitedAccount, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.ACCT_FROM")
			End If
			If (String.Compare(strGrpByExecutDate, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.OP_DATE")
			End If
			If (String.Compare(strGrpByValueDate, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.VAL_DATE")
			End If
			If (String.Compare(strGrpByCurrency, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.CURRENCY_AMOUNT")
			End If
			If (String.Compare(strGrpByFinality, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.FINALITY")
			End If

			If (String.Compare(strGrpByPriority, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.EXECPRIORIT")
			End If

			If (String.Compare(strGrpByFeesImputation, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("VIR.IMP_FRAIS")
			End If


			' p_strSqlSortRemise is used as the whole SELECT, and " order by" is added after it
			' only when at least one criterion is enabled. The passed statement therefore cannot
			' end with its own ORDER BY, and with no criterion the rows come back in whatever
			' order the query gives.
			strSqlSelect.Append(p_strSqlSortRemise)
			If (strSortCriteria.Length <> 0) Then
				strSqlSelect.Append(" order by ")
				strSqlSelect.Append(strSortCriteria.ToString())
			End If
			p_oCmd.CommandText = strSqlSelect.ToString()
			strSqlSelect.Remove(0, strSqlSelect.Length)
			oRecordset = p_oCmd.Execute()
			Do While (Not oRecordset.EOF)
				' The transfer ID is read before MoveNext, and MoveNext runs before the update.
				' The update, status record and report therefore still target this row.
				Dim strIdVreVts As String = oRecordset.Fields("IDTRSVIR").Value.ToString()
				'Ordonnancement des opérations
				If (String.Compare(strGrpByAgence, "YES") = 0) Then
					If (oRecordset.Fields("CODEAGENCE").Value Is Nothing) Then
						strCurCodeAgence = ""
					Else
						strCurCodeAgence = oRecordset.Fields("CODEAGENCE").Value.ToString().Trim()
					End If
				Else
					strCurCodeAgence = ""
					strPreCodeAgence = ""
				End If
				If (String.Compare(strGrpByApplicant, "YES") = 0) Then
					If (oRecordset.Fields("DONORDRE").Value Is Nothing) Then
						strCurDonordre = ""
					Else
						strCurDonordre = oRecordset.Fields("DONORDRE").Value.ToString().Trim()
					End If
				Else
					strCurDonordre = ""
					strPreDonordre = ""
				End If
				If (String.Compare(strGrpByPayor, "YES") = 0) Then
					If (oRecordset.Fields("PAYEUR").Value Is Nothing) Then
						strCurPayeur = ""
					Else
						strCurPayeur = oRecordset.Fields("PAYEUR").Value.ToString().Trim()
					End If
				Else
					strCurPayeur = ""
					strPrePayeur = ""
				End If
				If (String.Compare(strGrpByDebitedAccount, "YES") = 0) Then
					If (oRecordset.Fields("ACCT_FROM").Value Is Nothing) Then
						strCurPayeurAcct = ""
					Else
						strCurPayeurAcct = oRecordset.Fields("ACCT_FROM").Value.ToString().Trim()
					End If
				Else
					strCurPayeurAcct = ""
					strPrePayeurAcct = ""
				End If
				If (String.Compare(strGrpByValueDate, "YES") = 0) Then
					If (oRecordset.Fields("VAL_DATE").Value Is Nothing) Then
						strCurValueDate = ""
					Else
						' Dates are compared as their default string form, untrimmed.
						strCurValueDate = oRecordset.Fields("VAL_DATE").Value.ToString()

					End If
				Else
					strCurValueDate = ""
					strPreValueDate = ""
				End If
				If (String.Compare(strGrpByExecutDate, "YES") = 0) Then
					If (oRecordset.Fields("OP_DATE").Value Is Nothing) Then
						strCurExecutDate = ""
					Else
						strCurExecutDate = oRecordset.Fields("OP_DATE").Value.ToString()
					End If
				Else
					strCurExecutDate = ""
					strPreExecutDate = ""
				End If
				If (String.Compare(strGrpByCurrency, "YES") = 0) Then
					If (oRecordset.Fields("CURRENCY_AMOUNT").Value Is Nothing) Then
						strCurVtsCurrency = ""
					Else
						strCurVtsCurrency = oRecordset.Fields("CURRENCY_AMOUNT").Value.ToString().
								Trim()
					End If

				Else
					strCurVtsCurrency = ""
					strPreVtsCurrency = ""
				End If
				If (String.Compare(strGrpByFinality, "YES") = 0) Then
					' IsDBNull is tested as well because CType of a DBNull to Integer would throw.
					' A NULL finality becomes "", so a row with NULL finality after a row with
					' finality 0 ("0") opens a new remise.
					If (oRecordset.Fields("FINALITY").Value Is Nothing OrElse IsDBNull(oRecordset.Fields("FINALITY").Value)) Then
						strCurVtsFinality = ""
					Else
						strCurVtsFinality = (CType(oRecordset.Fields("FINALITY").Value, Integer)).
								ToString()
					End If
				Else
					strCurVtsFinality = "0"
					strPreVtsFinality = "0"
				End If

				If (String.Compare(strGrpByPriority, "YES") = 0) Then
					If (oRecordset.Fields("EXECPRIORIT").Value Is Nothing) Then
						strCurVtsPriority = ""
					Else
						strCurVtsPriority = oRecordset.Fields("EXECPRIORIT").Value.ToString()
					End If
				Else
					strCurVtsPriority = ""
					strPreVtsPriority = ""
				End If
				' Fees imputation is declared per row and stays "" when disabled. Convert.ToString
				' turns a NULL column into "", so no separate Nothing test is needed.
				Dim strCurFeesImputation As String = ""
				If (String.Compare(strGrpByFeesImputation, "YES") = 0) Then
					strCurFeesImputation = Convert.ToString(oRecordset.Fields("IMP_FRAIS").Value).Trim()
				End If


				' Any enabled key differing from the previous row's marks the start of a new
				' group. Disabled keys always compare equal, so only enabled criteria can split a
				' remise.
				If ((strCurCodeAgence <> strPreCodeAgence) Or (strCurDonordre <> strPreDonordre) Or
					(strCurPayeur <> strPrePayeur) _
					Or (strCurPayeurAcct <> strPrePayeurAcct) Or (strCurValueDate <> strPreValueDate) Or
					(strCurExecutDate <>
					 strPreExecutDate) Or (strCurVtsCurrency <> strPreVtsCurrency) Or
					(strCurVtsFinality <> strPreVtsFinality) Or (strCurVtsPriority <> strPreVtsPriority) Or
					(strCurFeesImputation <> strPreFeesImputation)) Then
					bFirstLoop = True
				End If
				' Advancing here is harmless because every value this iteration still needs was
				' already copied into local strings.
				oRecordset.MoveNext()
				If (bFirstLoop = True) Then
					' Opens a new remise with the arguments "1","2". The strIdRemise passed here
					' is then written as IDREMISE for this row and for each following row until
					' the next break. The current keys become the reference for the next
					' comparison, and the counter counts remises opened, not transfers.
					m_GetRemiseID(p_oCmd, strIdRemise, "1", "2", "", "", "")
					bFirstLoop = False
					strPreCodeAgence = strCurCodeAgence
					strPreDonordre = strCurDonordre
					strPrePayeur = strCurPayeur
					strPrePayeurAcct = strCurPayeurAcct
					strPreValueDate = strCurValueDate
					strPreExecutDate = strCurExecutDate
					strPreVtsCurrency = strCurVtsCurrency
					strPreVtsFinality = strCurVtsFinality
					strPreVtsPriority = strCurVtsPriority
					strPreFeesImputation = strCurFeesImputation
					p_iCompteurRemise = p_iCompteurRemise + 1
				End If
				' MAJ des statuts et des références obligation
				strSqlSelect.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
				' The remise and transfer IDs are appended unquoted, as numeric literals. User and
				' entity names have their single quotes doubled so a name containing an apostrophe
				' stays inside its literal, and the full name is written as an N'' Unicode
				' literal. VPNAME and VIR_TYPE=1 restrict the update to this entity's transfers of
				' this family.
				strSqlSelect.Append(strIdRemise)
				strSqlSelect.Append(",STATUS_VUNAME='")
				strSqlSelect.Append(Replace(User_Name, "'", "''"))
				strSqlSelect.Append("',STATUS_FULLVUNAME=N'")
				strSqlSelect.Append(FullUser_Name.Replace("'", "''"))
				strSqlSelect.Append("' where VPNAME='")
				strSqlSelect.Append(Replace(Entity_Name, "'", "''"))
				strSqlSelect.Append("' and VIR_TYPE=1 and IDTRSVIR=")
				strSqlSelect.Append(strIdVreVts)
				p_oCmd.CommandText = strSqlSelect.ToString()
				strSqlSelect.Remove(0, strSqlSelect.Length)
				p_oCmd.Execute()
				' Records status 6 for the transfer in DTSPAYSTATUS_VIR with the same user names.
				' The report line is then written through m_DisplayListe with the "vts" kind.
				UpdateTableStatus(p_oCmd, strIdVreVts, "6", User_Name, FullUser_Name, "", "", "", "", "",
								  "DTSPAYSTATUS_VIR", "")
				'Edition
				m_DisplayListe("vts", p_oCmd, strIdVreVts, p_oRptFile)

			Loop
			' On normal exit the recordset is closed and released, while p_oCmd stays with the
			' caller.
			oRecordset.Close()
			oRecordset = Nothing

			strSortCriteria = Nothing
			strSqlSelect = Nothing
		Catch e As Exception
			strSortCriteria = Nothing
			strSqlSelect = Nothing
			' Only the recordset is passed to FreeDbContext. The command and connection arguments
			' are fresh Nothing locals, so the caller's p_oCmd is not handed over.
			Dim oCom1 As Command = Nothing
			Dim oConn As Connection = Nothing
			FreeDbContext(oRecordset, oCom1, oConn, 0)
			' WriteStackTrace is state kept outside this method. Only the error raised while it is
			' still False carries the stack trace, embedded in an HTML comment after the message.
			' Later errors carry just the [11014] code and message.
			If (Not WriteStackTrace) Then
				WriteStackTrace = True
				RaiseComException("[11014]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				RaiseComException("[11014]" & e.Message)
			End If
		End Try
	End Sub
	'************************************************************************************************
	'Fonction: m_MakeSecondLevelGroupmentVdom
	'Objet:	pre-identification des virement LBT ET VGM reccurents (VDOM)
	'Entrée:  p_ocmd -> Command
	'         p_strSqlSortRemise -> clause order by de l'instruction SQL extrayant les virement LBT(VDOM)
	'         P_iCompteurRemise -> Compteur de remises
	'Sortie :  P_iCompteurRemise -> Compteur de remises
	'************************************************************************************************
	Private Sub m_MakeSecondLevelGroupmentVdom(ByRef p_oCmd As ADODB.Command, ByVal p_strProfilName As String,
		ByVal p_strSqlSortRemise As String, ByRef p_iCompteurRemise As Integer, ByRef p_oRptFile As StreamWriter)
		' Applies the same grouping as m_MakeSecondLevelGroupmentVts to VIR_TYPE 2, reading the
		' Vd* profile keys and adding EXECRTGS as a further sort and break key after priority. The
		' sort columns are qualified with DTSPAYCPTE and DTSPAYVIR, so the SELECT in
		' p_strSqlSortRemise must expose those table names and the columns read below. Remises are
		' opened with the arguments "2","2".
		Dim strGrpByAgence As String
		Dim strGrpByApplicant As String
		Dim strGrpByPayor As String
		Dim strGrpByDebitedAccount As String
		Dim strGrpByValueDate As String
		Dim strGrpByExecutDate As String
		Dim strGrpByCurrency As String
		Dim strGrpByPriority As String
		Dim strGrpByRTGS As String
		Dim strGrpByFinality As String

		Dim strSortCriteria As New StringBuilder("", 512)
		Dim strSqlSelect As New StringBuilder("", 2048)

		Dim oRecordset As ADODB.Recordset = Nothing

		Dim strPreCodeAgence As String
		Dim strPreDonordre As String
		Dim strPrePayeur As String
		Dim strPrePayeurAcct As String
		Dim strPreValueDate As String
		Dim strPreExecutDate As String
		Dim strPreVdsCurrency As String
		Dim strPreVdsPriority As String
		Dim strPreVdsRtgs As String
		Dim strPreVdsFinality As String

		Dim strCurCodeAgence As String
		Dim strCurDonordre As String
		Dim strCurPayeur As String
		Dim strCurPayeurAcct As String
		Dim strCurValueDate As String
		Dim strCurExecutDate As String
		Dim strCurVdsCurrency As String
		Dim strCurVdsPriority As String
		Dim strCurVdsRtgs As String
		Dim strCurVdsFinality As String

		' Starts True so the first row opens a remise even when every enabled or disabled key
		' matches its initial value.
		Dim bFirstLoop As Boolean = True
		Dim strIdRemise As String = ""
		Try
			strPreCodeAgence = ""
			strPreDonordre = ""
			strPrePayeur = ""
			strPrePayeurAcct = ""
			strPreValueDate = ""
			strPreExecutDate = ""
			strPreVdsCurrency = ""
			strPreVdsFinality = "0"
			strPreVdsPriority = ""
			strPreVdsRtgs = ""

			'Ordonner les virements en fonction du profil
			strGrpByAgence = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameagencyfordebitedaccount",
											  "NO")
			strGrpByApplicant = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameapplicant", "NO")
			strGrpByPayor = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamepayor", "NO")
			strGrpByDebitedAccount = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamedebitedaccount",
													  "NO")
			strGrpByValueDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamevaluedate", "NO")
			strGrpByExecutDate = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsameexecutiondate", "NO")
			strGrpByCurrency = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamecurrency", "NO")
			strGrpByFinality = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamefinality", "NO")
			strGrpByPriority = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamepriority", "NO")
			strGrpByRTGS = GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamertgs", "NO")

		Dim strGrpByFeesImputation As String =
				GetValueProfilEx(Service_Name, Dsn_App, p_strProfilName, "Vdsamefeesimputation", "NO")
		Dim strPreFeesImputation As String = ""

		' The sort priority is agency, applicant, payor, debited account, execution date, value
		' date, currency, finality, priority, RTGS, fees imputation. The break test below compares
		' the same keys, so adding a criterion means adding it both here and there.
		If (String.Compare(strGrpByAgence, "YES") = 0) Then
			strSortCriteria.Append("DTSPAYCPTE.CODEAGENCE")
		End If
		If (String.Compare(strGrpByApplicant, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.DONORDRE")
		End If
		If (String.Compare(strGrpByPayor, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.PAYEUR")
		End If
		If (String.Compare(strGrpByDebitedAccount, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.ACCT_FROM")
		End If
		If (String.Compare(strGrpByExecutDate, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.OP_DATE")
		End If
		If (String.Compare(strGrpByValueDate, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.VAL_DATE")
		End If
		If (String.Compare(strGrpByCurrency, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.CURRENCY_AMOUNT")
		End If
		If (String.Compare(strGrpByFinality, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.FINALITY")
		End If
		If (String.Compare(strGrpByPriority, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
			strSortCriteria.Append("DTSPAYVIR.EXECPRIORIT")
		End If
			If (String.Compare(strGrpByRTGS, "YES") = 0) Then
				If (strSortCriteria.Length > 0) Then
					strSortCriteria.Append(",")
				End If
				strSortCriteria.Append("DTSPAYVIR.EXECRTGS")
			End If

			If (String.Compare(strGrpByFeesImputation, "YES") = 0) Then
			If (strSortCriteria.Length > 0) Then
				strSortCriteria.Append(",")
			End If
				strSortCriteria.Append("DTSPAYVIR.IMP_FRAIS")
			End If


			' The caller's SELECT gets " order by" only when a criterion is enabled. The builder
			' is emptied right after so it can hold each UPDATE.
			strSqlSelect.Append(p_strSqlSortRemise)
			If (strSortCriteria.Length <> 0) Then
				strSqlSelect.Append(" order by ")
				strSqlSelect.Append(strSortCriteria.ToString())
			End If
			p_oCmd.CommandText = strSqlSelect.ToString()
			strSqlSelect.Remove(0, strSqlSelect.Length)
			oRecordset = p_oCmd.Execute()
			Do While (Not oRecordset.EOF)
				' The ID is captured before MoveNext so the update and report below still refer to
				' this row.
				Dim strIdVreVds As String = oRecordset.Fields("IDTRSVIR").Value.ToString()
				'Ordonnancement des opérations
				If (String.Compare(strGrpByAgence, "YES") = 0) Then
					If (oRecordset.Fields("CODEAGENCE").Value Is Nothing) Then
						strCurCodeAgence = ""
					Else
						strCurCodeAgence = oRecordset.Fields("CODEAGENCE").Value.ToString().Trim()
					End If
				Else
					strCurCodeAgence = ""
					strPreCodeAgence = ""
				End If
				If (String.Compare(strGrpByApplicant, "YES") = 0) Then
					If (oRecordset.Fields("DONORDRE").Value Is Nothing) Then
						strCurDonordre = ""
					Else
						strCurDonordre = oRecordset.Fields("DONORDRE").Value.ToString().Trim()
					End If
				Else
					strCurDonordre = ""
					strPreDonordre = ""
				End If
				If (String.Compare(strGrpByPayor, "YES") = 0) Then
					If (oRecordset.Fields("PAYEUR").Value Is Nothing) Then
						strCurPayeur = ""
					Else
						strCurPayeur = oRecordset.Fields("PAYEUR").Value.ToString().Trim()
					End If
				Else
					strCurPayeur = ""
					strPrePayeur = ""
				End If
				If (String.Compare(strGrpByDebitedAccount, "YES") = 0) Then
					If (oRecordset.Fields("ACCT_FROM").Value Is Nothing) Then
						strCurPayeurAcct = ""
					Else
						strCurPayeurAcct = oRecordset.Fields("ACCT_FROM").Value.ToString().Trim()
					End If
				Else
					strCurPayeurAcct = ""
					strPrePayeurAcct = ""
				End If
				If (String.Compare(strGrpByValueDate, "YES") = 0) Then
					If (oRecordset.Fields("VAL_DATE").Value Is Nothing) Then
						strCurValueDate = ""
					Else
						strCurValueDate = oRecordset.Fields("VAL_DATE").Value.ToString()

					End If
				Else
					strCurValueDate = ""
					strPreValueDate = ""
				End If
				If (String.Compare(strGrpByExecutDate, "YES") = 0) Then
					If (oRecordset.Fields("OP_DATE").Value Is Nothing) Then
						strCurExecutDate = ""
					Else
						strCurExecutDate = oRecordset.Fields("OP_DATE").Value.ToString()
					End If
				Else
					strCurExecutDate = ""
					strPreExecutDate = ""
				End If
				If (String.Compare(strGrpByCurrency, "YES") = 0) Then
					If (oRecordset.Fields("CURRENCY_AMOUNT").Value Is Nothing) Then
						strCurVdsCurrency = ""
					Else
						' The currency value is compared as read, without Trim, unlike the VTS
						' method.
						strCurVdsCurrency = oRecordset.Fields("CURRENCY_AMOUNT").Value.
								ToString()
					End If
				Else
					strCurVdsCurrency = ""
					strPreVdsCurrency = ""
				End If
				If (String.Compare(strGrpByFinality, "YES") = 0) Then
					If (oRecordset.Fields("FINALITY").Value Is Nothing OrElse IsDBNull(oRecordset.Fields("FINALITY").Value)) Then
						strCurVdsFinality = ""
					Else
						strCurVdsFinality = (CType(oRecordset.Fields("FINALITY").Value, Integer)).
								ToString()
					End If
				Else
					strCurVdsFinality = "0"
					strPreVdsFinality = "0"
				End If

				If (String.Compare(strGrpByPriority, "YES") = 0) Then
					' A NULL priority or RTGS value reaches ToString as DBNull and yields "", the
					' same key a disabled criterion uses.
					If (oRecordset.Fields("EXECPRIORIT") Is Nothing) Then
						strCurVdsPriority = ""
					Else
						strCurVdsPriority = oRecordset.Fields("EXECPRIORIT").Value.
								ToString()
					End If
				Else
					strCurVdsPriority = ""
					strPreVdsPriority = ""
				End If

					If (String.Compare(strGrpByRTGS, "YES") = 0) Then
						If (oRecordset.Fields("EXECRTGS") Is Nothing) Then
							strCurVdsRtgs = ""
						Else
							strCurVdsRtgs = oRecordset.Fields("EXECRTGS").Value.ToString()
						End If
					Else
						strCurVdsRtgs = ""
						strPreVdsRtgs = ""
					End If
					Dim strCurFeesImputation As String = ""
					If (String.Compare(strGrpByFeesImputation, "YES") = 0) Then
						strCurFeesImputation = Convert.ToString(oRecordset.Fields("IMP_FRAIS").Value).Trim()
					End If

					' Because OrElse stops at the first differing key, the result is the same as
					' testing every key. Any difference, including a change of RTGS flag, starts a
					' new remise.
					If ((strCurCodeAgence <> strPreCodeAgence) OrElse (strCurDonordre <> strPreDonordre) OrElse
						(strCurPayeur <> strPrePayeur) _
						OrElse (strCurPayeurAcct <> strPrePayeurAcct) OrElse
						(strCurValueDate <> strPreValueDate) OrElse
						(strCurExecutDate <>
						 strPreExecutDate) OrElse (strCurVdsCurrency <> strPreVdsCurrency) OrElse
						(strCurVdsFinality <> strPreVdsFinality) OrElse (strCurVdsPriority <> strPreVdsPriority) _
						OrElse (strCurVdsRtgs <> strPreVdsRtgs) OrElse (strCurFeesImputation <> strPreFeesImputation)) Then
						bFirstLoop = True
					End If
					' Advancing here is harmless, since the ID and keys of this row are already
					' held in locals.
					oRecordset.MoveNext()
					If (bFirstLoop = True) Then
						' Opens a new remise with "2","2" and copies the current keys into the Pre
						' values. The counter is incremented once per remise, so ten rows sharing
						' all enabled keys add only 1.
						m_GetRemiseID(p_oCmd, strIdRemise, "2", "2", "", "", "")
						bFirstLoop = False
						strPreCodeAgence = strCurCodeAgence
						strPreDonordre = strCurDonordre
						strPrePayeur = strCurPayeur
						strPrePayeurAcct = strCurPayeurAcct
						strPreValueDate = strCurValueDate
						strPreExecutDate = strCurExecutDate
						strPreVdsCurrency = strCurVdsCurrency
						strPreVdsFinality = strCurVdsFinality
						strPreVdsPriority = strCurVdsPriority
						strPreVdsRtgs = strCurVdsRtgs
						strPreFeesImputation = strCurFeesImputation
						p_iCompteurRemise = p_iCompteurRemise + 1
					End If
					' MAJ des statuts et des références obligation
					strSqlSelect.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()},IDREMISE=")
					' The IDs are appended unquoted, and names have their quotes doubled.
					' VIR_TYPE=2 limits the update to this transfer family within the current
					' entity.
					strSqlSelect.Append(strIdRemise)
					strSqlSelect.Append(",STATUS_VUNAME='")
					strSqlSelect.Append(Replace(User_Name, "'", "''"))
					strSqlSelect.Append("',STATUS_FULLVUNAME=N'")
					strSqlSelect.Append(FullUser_Name.Replace("'", "''"))
					strSqlSelect.Append("' where VPNAME='")
					strSqlSelect.Append(Replace(Entity_Name, "'", "''"))
					strSqlSelect.Append("' and VIR_TYPE=2 and IDTRSVIR=")
					strSqlSelect.Append(strIdVreVds)
					p_oCmd.CommandText = strSqlSelect.ToString()
					strSqlSelect.Remove(0, strSqlSelect.Length)
					p_oCmd.Execute()
					' Logs status 6 into DTSPAYSTATUS_VIR, then writes the report line with the
					' "vdom" kind.
					UpdateTableStatus(p_oCmd, strIdVreVds, "6", User_Name, FullUser_Name, "", "", "", "", "",
									  "DTSPAYSTATUS_VIR", "")

					'Edition
					m_DisplayListe("vdom", p_oCmd, strIdVreVds, p_oRptFile)

				Loop
				oRecordset.Close()
				oRecordset = Nothing

				strSortCriteria = Nothing
				strSqlSelect = Nothing
			Catch e As Exception
				strSortCriteria = Nothing
				strSqlSelect = Nothing
				Dim oCom1 As Command = Nothing
				Dim oConn As Connection = Nothing
				' Releases only the recordset, then raises [11015], with the stack trace only
				' while WriteStackTrace is still False.
				FreeDbContext(oRecordset, oCom1, oConn, 0)
				If (Not WriteStackTrace) Then
					WriteStackTrace = True
					RaiseComException("[11015]" & e.Message & "<!--" & e.StackTrace & "-->")
				Else
					RaiseComException("[11015]" & e.Message)
				End If
			End Try
		End Sub

		'************************************************************************************************
		'Fonction: m_MakeSecondLevelGroupmentUnitaryVdom
		'Objet:	constitution des remises LBT unitaires
		'Entrée:    p_oCmd -> Command
		'           p_strSqlSortRemise -> clause order by de l'instruction SQL extrayant les virement VGM(VDOM)
		'Sortie :   P_iCompteurRemise -> Compteur de remises
		'************************************************************************************************
		Private Sub m_MakeSecondLevelGroupmentUnitaryVdom(ByRef p_oCmd As ADODB.Command, _
			ByVal p_strSqlSortRemise As String, ByRef p_iCompteurRemise As Integer,
			ByRef p_oRptFile As StreamWriter)
			' Builds one remise per transfer. No profile or ORDER BY is applied,
			' p_strSqlSortRemise runs exactly as given, and every row opens its own remise with
			' "2","2", so p_iCompteurRemise grows by the row count. Example: three rows give three
			' remises and add 3, and an empty result adds nothing. Updates, status logging and
			' reporting are the same as in the grouped VDOM method.
			Dim oRecordset As ADODB.Recordset = Nothing
			Dim strSqlSelect As New StringBuilder("", 1024)

			Try
				Dim strIdVreVds As String
				Dim strIdRemise As String = ""
				p_oCmd.CommandText = p_strSqlSortRemise
				oRecordset = p_oCmd.Execute()
				Do While (Not oRecordset.EOF)
					strIdVreVds = oRecordset.Fields("IDTRSVIR").Value.ToString()
					' A new remise ID is requested for every row. The strIdRemise passed here is
					' written as IDREMISE for this transfer only.
					m_GetRemiseID(p_oCmd, strIdRemise, "2", "2", "", "", "")
					p_iCompteurRemise = p_iCompteurRemise + 1
					strSqlSelect.Append("update DTSPAYVIR set STATUS=6,STATUS_DATE={fn now()}, IDREMISE=")
					strSqlSelect.Append(strIdRemise)
					strSqlSelect.Append(",STATUS_VUNAME='")
					strSqlSelect.Append(Replace(User_Name, "'", "''"))
					strSqlSelect.Append("',STATUS_FULLVUNAME=N'")
					strSqlSelect.Append(FullUser_Name.Replace("'", "''"))
					strSqlSelect.Append("' where VPNAME='")
					strSqlSelect.Append(Replace(Entity_Name, "'", "''"))
					strSqlSelect.Append("' and VIR_TYPE=2 and IDTRSVIR=")
					strSqlSelect.Append(strIdVreVds)
					p_oCmd.CommandText = strSqlSelect.ToString()
					strSqlSelect.Remove(0, strSqlSelect.Length)
					p_oCmd.Execute()
					UpdateTableStatus(p_oCmd, strIdVreVds, "6", User_Name, FullUser_Name, "", "", "", "", "",
									  "DTSPAYSTATUS_VIR", "")

					'Edition
					m_DisplayListe("vdom", p_oCmd, strIdVreVds, p_oRptFile)
					' Here MoveNext comes last, after the update and report for the current row.
					oRecordset.MoveNext()
				Loop
				oRecordset.Close()
				oRecordset = Nothing
				strSqlSelect = Nothing
			Catch e As Exception
				strSqlSelect = Nothing
				Dim oCom1 As Command = Nothing
				Dim oConn As Connection = Nothing
				' Only the recordset goes to FreeDbContext. The error is then raised with code
				' [11016], with the stack trace only while WriteStackTrace is still False.
				FreeDbContext(oRecordset, oCom1, oConn, 0)
				If (Not WriteStackTrace) Then
					WriteStackTrace = True
					RaiseComException("[11016]" & e.Message & "<!--" & e.StackTrace & "-->")
				Else
					RaiseComException("[11016]" & e.Message)
				End If
			End Try


		End Sub

End Class

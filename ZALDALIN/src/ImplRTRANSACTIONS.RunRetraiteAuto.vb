' Finds transfers of type 6 whose status lies between 20001 and 20007 and matches each one to a
' return rule in PAYREGLERET, keeping the most specific rule. Each transfer is then handled in its
' own database transaction. With option 1 it is cloned into a new transfer with status 1, the
' original moves to status 20, and its échéance is repointed to the clone. With option 0 it moves
' to status 13. Processed transfers whose rule has ALERTFLAG 1 are counted by rule key, and the
' result is returned as "key|count|timestamp;" entries.
Imports ADODB
Imports System.Text
Public Class ImplRTRANSACTIONS
	Inherits BASE
	Public Function ImplRunRetraiteAuto() As String
		Dim RSRTR As Recordset = New Recordset
		Dim Query As New StringBuilder("", 1024)
		Dim ConnectionRTR As Connection = New Connection
		Dim CommandRTR As Command = New Command
		Dim Recordsdb As Array
		Dim i As Integer
		Dim MyDate As String, MyRandom As String
		Dim mytime As DateTime = New Date()
		Dim MyRandomizer As Random = New Random
		' Stays 0 until BeginTrans returns a nesting level, so a nonzero value means a transaction
		' is open; the per-transfer catch uses it to decide whether to roll back.
		Dim TransactionContext As Integer = 0
		'recup destination, emetteur, motif du retour, quantite
		Dim htTransactionMarkers As New Hashtable(50)
		' Records each IDTRSVIR already handled, because a tie between rules can make the query
		' return the same transfer more than once.
		Dim htProcessedTransfers As New Hashtable(50)
		Dim MessageContent As New StringBuilder("", 4096)
		Dim myEnumerator As IDictionaryEnumerator = Nothing

		ImplRunRetraiteAuto = ""
		Try
			InitCommand(CommandRTR, True)

			ConnectionRTR.CursorLocation = CursorLocationEnum.adUseClient
			ConnectionRTR.Open(Dsn_Fi)
			InitConnection(ConnectionRTR)

			'renseigner le champ retire et changer le status de la pres d'origine
			CommandRTR.ActiveConnection = ConnectionRTR
			' RETKEY joins BANK, MOTIFINC, TYPEINC and VPNAME with '|' through nested ODBC concat
			' escapes. For example, BANK '*', MOTIFINC 'M', TYPEINC 20003 and VPNAME 'P' give
			' '*|M|20003|P'.
			Query.Append("SELECT T2.IDTRSVIR, T2.OPTION_MODE_RET, {fn concat ({fn concat ({fn concat ({fn concat ({fn concat ({fn concat (T2.BANK,'|')},T2.MOTIFINC)},'|')},")
			' Dsn_FiType 1 selects SQL Server syntax (convert, getdate); any other value selects
			' Oracle syntax (TO_CHAR, sysdate).
			If (Dsn_FiType = 1) Then
				Query.Append("convert(varchar,T2.TYPEINC)")
			Else
				Query.Append("TO_CHAR(T2.TYPEINC)")
			End If
			Query.Append(")},'|')},T2.VPNAME)} AS RETKEY, T2.ALERTFLAG FROM")
			Query.Append(" (SELECT VIR.IDTRSVIR,PAYREGLERET.OPTION_MODE_RET,PAYREGLERET.BANK,PAYREGLERET.MOTIFINC,PAYREGLERET.TYPEINC,PAYREGLERET.VPNAME,PAYREGLERET.ALERTFLAG,")
			' NUM scores a rule by counting its exact matches on bank and return reason, while a
			' '*' wildcard adds nothing. A rule with an exact bank and MOTIFINC '*' scores 1, one
			' with both '*' scores 0, and both exact scores 2.
			Query.Append(" CASE WHEN {fn rtrim(VIR.BANKEMET)} = {fn rtrim(PAYREGLERET.BANK)} THEN 1 ELSE 0 END")
			Query.Append(" +")
			Query.Append(" CASE WHEN VIR.RTRN_MOTIFINC = PAYREGLERET.MOTIFINC THEN 1 ELSE 0 END AS NUM FROM VIR,PAYREGLERET WHERE")
			' A rule applies only if its TYPEINC equals the transfer's current status and its
			' VPNAME matches, in addition to the bank and reason tests.
			Query.Append(" VIR.VIR_TYPE = 6 And VIR.STATUS >= 20001 And VIR.STATUS <= 20007")
			Query.Append(" AND PAYREGLERET.FLAG_MODE_RET = 1 AND PAYREGLERET.VPNAME = VIR.VPNAME")
			Query.Append(" AND ({fn rtrim(VIR.BANKEMET)} = {fn rtrim(PAYREGLERET.BANK)} OR PAYREGLERET.BANK = '*')")
			Query.Append(" AND (VIR.RTRN_MOTIFINC = PAYREGLERET.MOTIFINC OR PAYREGLERET.MOTIFINC = '*')")
			Query.Append(" AND VIR.STATUS = PAYREGLERET.TYPEINC) T2")
			Query.Append(" ,")
			' T3 holds the best score per transfer. The join below keeps only the rule or rules
			' reaching it, so a specific rule overrides a wildcard. Two rules tied at the top both
			' survive, but the loop below processes the transfer only for the first of them.
			Query.Append(" (SELECT MAX(T.NUM) AS NUM, T.IDTRSVIR FROM (SELECT VIR.IDTRSVIR,")
			Query.Append(" CASE WHEN {fn rtrim(VIR.BANKEMET)} = {fn rtrim(PAYREGLERET.BANK)} THEN 1 ELSE 0 END")
			Query.Append(" +")
			Query.Append(" CASE WHEN VIR.RTRN_MOTIFINC = PAYREGLERET.MOTIFINC THEN 1 ELSE 0 END AS NUM FROM VIR,PAYREGLERET WHERE")
			Query.Append(" VIR.VIR_TYPE = 6 And VIR.STATUS >= 20001 And VIR.STATUS <= 20007")
			Query.Append(" AND PAYREGLERET.FLAG_MODE_RET = 1 AND PAYREGLERET.VPNAME = VIR.VPNAME")
			Query.Append(" AND ({fn rtrim(VIR.BANKEMET)} = {fn rtrim(PAYREGLERET.BANK)} OR PAYREGLERET.BANK = '*')")
			Query.Append(" AND (VIR.RTRN_MOTIFINC = PAYREGLERET.MOTIFINC OR PAYREGLERET.MOTIFINC = '*')")
			Query.Append(" AND VIR.STATUS = PAYREGLERET.TYPEINC) T GROUP BY T.IDTRSVIR) T3")
			Query.Append(" WHERE T2.IDTRSVIR = T3.IDTRSVIR AND T2.NUM = T3.NUM")

			CommandRTR.CommandText = Query.ToString
			' The builder is reused for every statement, so it is emptied right after each
			' CommandText assignment to keep statements from running together.
			Query.Remove(0, Query.Length)

			RSRTR = CommandRTR.Execute()

			If Not RSRTR.EOF Then
				' GetRows yields a (column, row) array with column 0 IDTRSVIR, 1 OPTION_MODE_RET,
				' 2 RETKEY and 3 ALERTFLAG. Dimension 1 is therefore the row count.
				Recordsdb = CType(RSRTR.GetRows, Array)
				RSRTR.Close()
				RSRTR = Nothing

				For i = 0 To Recordsdb.GetLength(1) - 1
					' Only the first row seen for a transfer is acted on; later tied rows are
					' skipped before any transaction starts.
					If htProcessedTransfers.ContainsKey(CStr(Recordsdb.GetValue(0, i))) Then Continue For
					htProcessedTransfers.Add(CStr(Recordsdb.GetValue(0, i)), Nothing)
					Try
						' Each transfer gets its own transaction, so a failure undoes only that
						' transfer's statements and the loop continues.
						TransactionContext = ConnectionRTR.BeginTrans()

						'destination et quantite capturees par la cle
						If CInt(Recordsdb.GetValue(3, i)) = 1 Then
							' The in-memory count is raised before the SQL runs, so a later
							' rollback of this transfer does not reduce it.
							If Not htTransactionMarkers.ContainsKey(Recordsdb.GetValue(2, i)) Then
								htTransactionMarkers.Add(Recordsdb.GetValue(2, i), 0)
							End If

							' CLng turns the stored value into a Long, so the first occurrence
							' goes from 0 to 1.
							htTransactionMarkers.Item(Recordsdb.GetValue(2, i)) = CLng(htTransactionMarkers.Item(Recordsdb.GetValue(2, i))) + 1
						End If

						' OPTION_MODE_RET 1 re-presents the transfer and 0 rejects it. Any other
						' value runs no statement, and only an empty transaction is committed.
						If CInt(Recordsdb.GetValue(1, i)) = 1 Then
							'from pres
							mytime = Date.Now
							' The escaped pattern produces an ODBC timestamp literal with second
							' precision. Together with MyRandom it is written into the clone and
							' used afterwards to find the clone again, because the new IDTRSVIR is
							' never read back.
							MyDate = mytime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
							'{ts 'yyyy-mm-dd hh:nn:ss.ns'}
							'attention la date est utilisee plusloin
							MyRandom = MyRandomizer.Next(MyRandomizer.GetHashCode).ToString
							'cloner la transaction
							Query.Append("INSERT INTO VIR (RTRN_IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,REC_DATE,VUNAME,FULLVUNAME,DATE_TIME_CREAT,RANDOM")
							' The INSERT column list pairs with the SELECT list below by position
							' only. A column added or moved in one list must change identically in
							' the other.
							Query.Append(",BENEF_NAME,VPNAME,VIR_TYPE,ACCT_FROM,ACCT_TO,AMOUNT,CURRENCY_AMOUNT,VIR_MODE")
							Query.Append(",OP_DATE,VAL_DATE,ACC_FRAIS,IMP_FRAIS,INT_BANK_BIC_CODE,MOTIF,CAUSE,RECCURRENT,FINALITY")
							Query.Append(",COUNTRY,ECO_MOTIF,FRAIS_ACCOUNT,REG_MODE,ACHAT_PREALABLE,DATE_ACHAT,REF_CONTRACTCHANGE,TAUX_CHANGE,MODE_ALERTE")
							Query.Append(",EXTRA_ALERTE,BINST,IDCAT,BANKEMET,DONORDRE,PAYEUR,REFERENCE,ALERTBENEF,ALERTBENEFMODE,ALERTBENEFWITH,ALERTBENEFBQ")
							Query.Append(",ALERTBENEFBQMODE,ALERTBENEFBQWITH,REGCONTRAT,REGEXCLUSIF,IDNECBENEF,TEXTELIBRE,IDPROFIL,COORDONES,MONTANTENDEVT,REGINCONTRAT,PAYACOMPENS")
							Query.Append(",EXECPRIORIT,EXECRTGS,INSTBILAT,BENEF_LETCHQ,NBR_FACTURE,INDIC_PAIEMENT,ACTION_PAIEMENT,INDEX_VCC,MARGE,PAYE,INVOICEREF")
							Query.Append(",INVOICEDATE,AMOUNTPAID,ORIGINAMOUNT,DISCOUNTAMOUNT,SOURCE,AMOUNT1,DATE1,MOTIF_ECO1,AMOUNT2,DATE2,MOTIF_ECO2")
							Query.Append(",AMOUNT3,DATE3,MOTIF_ECO3,AMOUNT4,DATE4,MOTIF_ECO4,AMOUNT5,DATE5,MOTIF_ECO5,AMOUNT6,DATE6")
							Query.Append(",MOTIF_ECO6,AMOUNT7,DATE7,MOTIF_ECO7,AMOUNT8,DATE8,MOTIF_ECO8,AMOUNT9,DATE9,MOTIF_ECO9,AMOUNT10")
							Query.Append(",DATE10,MOTIF_ECO10,AMOUNT11,DATE11,MOTIF_ECO11,AMOUNT12,DATE12,MOTIF_ECO12,ID_LZB,BRANCH_ID_LZB,PAYOR_ID_LZB")
							Query.Append(",BUY_TEXT,BUY_CODE,BUY_COUNTRY_CODE,BUY_AMOUNT,SELL_TEXT,SELL_CODE,SELL_COUNTRY_CODE,SELL_AMOUNT,STOCKING_PLACE,SELL_PLACE,EXPIRATION_DATE")
							Query.Append(",ACTION_TYPE,ACTION_CODE,CAPITAL_ORIG_COUNTRY,CAPITAL_DEST_COUNTRY,PRODUCT_CODE,DNB_TRADING_TRANSIT_CODE,DNB_RECORD_NUMBER_CODE,DNB_GOODS_TRANSIT_CODE,BANK_INTER_COUNTRY_CODE,DIRECT_DECLARANT,REC_INTERVAL")
							Query.Append(",PRESENTATION_AGENCE,REF_AUTORISATION,IMPAID_CODE,IMPAID_REF,INVOICEDETAIL,BONIF_CURRENCY,DESTINATAIRE,FIRSTPRESENTATIONDAY,MODIFIABLE_FLAGS,IS_BENEF_NAME_TIERS_OCC,IS_PAYE_TIERS_OCC")
							Query.Append(",IS_DESTINATAIRE_TIERS_OCC,PAYMENTNUMBER,SUBMISSIONCODE,REPARTI,REFERENCE_BENEF,PAYMENT_CCC,GOODS_BUY,NIF,NOF,ISIN,OP_DATE_INIT")
							Query.Append(",AVP_MISD_ADDR1,AVP_MISD_ADDR2,AVP_MISD_ISOPAYS,AVP_MISD_NAME,AVP_MISD_TEXT,AVP_MISD_TYPE,AVP_REF,IDMANDAT,DOCREF,STATUS_TVA,AMOUNT_TVA)")
							' The clone records the original IDTRSVIR in RTRN_IDTRSVIR and starts
							' at status 1.
							Query.Append(" SELECT VIR.IDTRSVIR,1,")
							' STATUS_DATE becomes now plus 5 days when PAYPRELRANK.SEQ is 1, and
							' now plus 2 days otherwise. That includes a transfer with no rank
							' row, since the left join then leaves SEQ null.
							If (Dsn_FiType = 1) Then
								Query.Append("CASE WHEN PAYPRELRANK.SEQ = 1 THEN getdate() + 5 ELSE getdate() + 2 END")
							Else
								Query.Append("CASE WHEN PAYPRELRANK.SEQ = 1 THEN sysdate + 5 ELSE sysdate + 2 END")
							End If
							Query.Append(",'")
							' Single quotes are doubled so the user name stays inside the SQL
							' literal, and a null User_Name is written as an empty string.
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("',{fn now()},'")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("',")
							Query.Append(MyDate)
							Query.Append(",")
							Query.Append(MyRandom)
							Query.Append(",BENEF_NAME,VIR.VPNAME,VIR_TYPE,ACCT_FROM,ACCT_TO,AMOUNT,CURRENCY_AMOUNT,VIR_MODE")
							Query.Append(",OP_DATE,VAL_DATE,ACC_FRAIS,IMP_FRAIS,INT_BANK_BIC_CODE,MOTIF,CAUSE,RECCURRENT,FINALITY")
							Query.Append(",COUNTRY,ECO_MOTIF,FRAIS_ACCOUNT,REG_MODE,ACHAT_PREALABLE,DATE_ACHAT,REF_CONTRACTCHANGE,TAUX_CHANGE,MODE_ALERTE")
							Query.Append(",EXTRA_ALERTE,BINST,IDCAT,BANKEMET,DONORDRE,PAYEUR,REFERENCE,ALERTBENEF,ALERTBENEFMODE,ALERTBENEFWITH,ALERTBENEFBQ")
							Query.Append(",ALERTBENEFBQMODE,ALERTBENEFBQWITH,REGCONTRAT,REGEXCLUSIF,IDNECBENEF,TEXTELIBRE,IDPROFIL,COORDONES,MONTANTENDEVT,REGINCONTRAT,PAYACOMPENS")
							Query.Append(",EXECPRIORIT,EXECRTGS,INSTBILAT,BENEF_LETCHQ,NBR_FACTURE,INDIC_PAIEMENT,ACTION_PAIEMENT,INDEX_VCC,MARGE,PAYE,INVOICEREF")
							Query.Append(",INVOICEDATE,AMOUNTPAID,ORIGINAMOUNT,DISCOUNTAMOUNT,SOURCE,AMOUNT1,DATE1,MOTIF_ECO1,AMOUNT2,DATE2,MOTIF_ECO2")
							Query.Append(",AMOUNT3,DATE3,MOTIF_ECO3,AMOUNT4,DATE4,MOTIF_ECO4,AMOUNT5,DATE5,MOTIF_ECO5,AMOUNT6,DATE6")
							Query.Append(",MOTIF_ECO6,AMOUNT7,DATE7,MOTIF_ECO7,AMOUNT8,DATE8,MOTIF_ECO8,AMOUNT9,DATE9,MOTIF_ECO9,AMOUNT10")
							Query.Append(",DATE10,MOTIF_ECO10,AMOUNT11,DATE11,MOTIF_ECO11,AMOUNT12,DATE12,MOTIF_ECO12,ID_LZB,BRANCH_ID_LZB,PAYOR_ID_LZB")
							Query.Append(",BUY_TEXT,BUY_CODE,BUY_COUNTRY_CODE,BUY_AMOUNT,SELL_TEXT,SELL_CODE,SELL_COUNTRY_CODE,SELL_AMOUNT,STOCKING_PLACE,SELL_PLACE,EXPIRATION_DATE")
							Query.Append(",ACTION_TYPE,ACTION_CODE,CAPITAL_ORIG_COUNTRY,CAPITAL_DEST_COUNTRY,PRODUCT_CODE,DNB_TRADING_TRANSIT_CODE,DNB_RECORD_NUMBER_CODE,DNB_GOODS_TRANSIT_CODE,BANK_INTER_COUNTRY_CODE,DIRECT_DECLARANT,REC_INTERVAL")
							Query.Append(",PRESENTATION_AGENCE,REF_AUTORISATION,IMPAID_CODE,IMPAID_REF,INVOICEDETAIL,BONIF_CURRENCY,DESTINATAIRE,FIRSTPRESENTATIONDAY,MODIFIABLE_FLAGS,IS_BENEF_NAME_TIERS_OCC,IS_PAYE_TIERS_OCC")
							Query.Append(",IS_DESTINATAIRE_TIERS_OCC,PAYMENTNUMBER,SUBMISSIONCODE,REPARTI,REFERENCE_BENEF,PAYMENT_CCC,GOODS_BUY,NIF,NOF,ISIN,OP_DATE_INIT")
							Query.Append(",AVP_MISD_ADDR1,AVP_MISD_ADDR2,AVP_MISD_ISOPAYS,AVP_MISD_NAME,AVP_MISD_TEXT,AVP_MISD_TYPE,AVP_REF,VIR.IDMANDAT,DOCREF,STATUS_TVA,AMOUNT_TVA FROM VIR LEFT OUTER JOIN PAYPRELRANK ON VIR.IDTRSVIR = PAYPRELRANK.IDTRSVIR")
							' The transfer ID from the first query is appended as a bare value in
							' every statement of this iteration.
							Query.Append(" WHERE VIR.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

							'mettre le status de la transaction de retraite à 1
							Query.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,1,{fn now()},'")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("',8 FROM VIR WHERE DATE_TIME_CREAT = ")
							Query.Append(MyDate)
							Query.Append(" AND RANDOM = ")
							Query.Append(MyRandom)

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
							'mettre le status de la transaction d'origine à 20
							Query.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,20,{fn now()},'")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("',7 FROM VIR ")
							Query.Append(" WHERE VIR.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

							' The status column on VIR is updated separately so it agrees with the
							' history row just added.
							Query.Append("UPDATE VIR SET STATUS = 20, STATUS_VUNAME = '")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',STATUS_FULLVUNAME = N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("'")
							Query.Append(" WHERE VIR.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

							'mettre à jour le IDTRSVIR de l'échéance
							Query.Append("UPDATE ECHEANCE SET ECHEANCE.IDTRSVIR = (SELECT VIR.IDTRSVIR FROM VIR WHERE ECHEANCE.IDTRSVIR=VIR.RTRN_IDTRSVIR) WHERE ECHEANCE.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

						ElseIf CInt(Recordsdb.GetValue(1, i)) = 0 Then
							' The rejection path writes a history row with status 13 and cause 9,
							' then sets VIR.STATUS to 13 to match.
							Query.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,13,{fn now()},'")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("',9 FROM VIR ")
							Query.Append(" WHERE VIR.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

							Query.Append("UPDATE VIR SET STATUS = 13, STATUS_VUNAME = '")
							Query.Append(If(User_Name, "").Replace("'", "''"))
							Query.Append("',STATUS_FULLVUNAME = N'")
							Query.Append(FullUser_Name.Replace("'", "''"))
							Query.Append("'")
							Query.Append(" WHERE VIR.IDTRSVIR = ")
							Query.Append(Recordsdb.GetValue(0, i))

							CommandRTR.CommandText = Query.ToString
							Query.Remove(0, Query.Length)

							CommandRTR.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
						End If

						' Committing here makes the clone, both history rows, the status update
						' and the échéance change permanent together.
						ConnectionRTR.CommitTrans()
					Catch ex As Exception
						' Rollback is attempted only if BeginTrans succeeded. The error is then
						' logged as a warning and the loop goes on to the next row.
						If TransactionContext <> 0 Then
							ConnectionRTR.RollbackTrans()
						End If
						WriteEventLog("PAYMENT", ex.Message, EventLogEntryType.Warning)
					End Try
					' Reset so the next iteration's catch cannot roll back a transaction that has
					' already ended.
					TransactionContext = 0
				Next
			Else
				RSRTR = Nothing
			End If

			CommandRTR = Nothing

			' The connection is closed before the result string is built, since the counts are
			' held only in memory.
			ConnectionRTR.Close()
			ConnectionRTR = Nothing
			' Each key becomes "key|count|yyyy-MM-dd HH:mm:ss;". Entry order follows the
			' Hashtable, which is not insertion order, and an empty table returns "".
			myEnumerator = htTransactionMarkers.GetEnumerator()
			While myEnumerator.MoveNext
				MessageContent.Append(myEnumerator.Key.ToString())
				MessageContent.Append("|")
				MessageContent.Append(myEnumerator.Value.ToString())
				MessageContent.Append("|")
				MessageContent.Append(Date.Now.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.DateTimeFormatInfo.InvariantInfo))
				MessageContent.Append(";")
			End While
			ImplRunRetraiteAuto = MessageContent.ToString

		Catch ex As Exception
			' A failure outside the per-transfer handler releases the recordset, command and
			' connection, passing along any transaction still marked open.
			FreeDbContext(RSRTR, CommandRTR, ConnectionRTR, TransactionContext)
			' The stack trace is appended inside an HTML-style comment only while the flag is
			' unset. Once the flag is set, later errors carry just the code and message.
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[30521]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				RaiseComException("[30521]" & ex.Message)
			End If
		Finally
			' The cleanup clears local references whether the function returns normally or raises.
			Query = Nothing
			MyDate = Nothing
			MyRandom = Nothing
			mytime = Nothing
			MyRandomizer = Nothing
			htTransactionMarkers = Nothing
			myEnumerator = Nothing
			MessageContent = Nothing
		End Try
	End Function

End Class

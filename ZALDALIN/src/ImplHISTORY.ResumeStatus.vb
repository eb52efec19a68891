' Builds XML summaries from the payment history tables and applies the statuses found in a
' returned status XML file. Each of the three query methods follows the same steps: it opens an
' ADODB connection on Dsn_Fi, starts a transaction that it only rolls back, runs one SELECT built
' by concatenation, and returns the rows as an XML string. Ids go through Long.Parse and
' Entity_Name has its quotes doubled before they are put into the SQL. ImplProcessStatusFile walks
' each pain.xrt.001 entry and hands every file, interchange, message, group and transaction status
' to m_UpdateStatus. On error each method frees its objects and calls RaiseComException with its
' own numbered prefix; the stack trace is included only while WriteStackTrace is still False.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.Runtime.InteropServices
Imports SevenZip
Imports ADODB

Partial Public Class ImplHISTORY
	Inherits BASE

	'--- Resume d'un batch
	Public Function ImplResumeHstBatch(ByVal p_strIdBatch As String, ByVal p_strType As String) As String

		' The catch block passes these objects and the transaction level to FreeDbContext, so they
		' must exist before the Try starts.
		Dim objConnection As New ADODB.Connection
		Dim objCommand As New ADODB.Command
		Dim objRecordset As ADODB.Recordset = Nothing

		Dim sbResume As New System.Text.StringBuilder("", 512)
		Dim sbRequest As New System.Text.StringBuilder("", 1024)

		Dim l_lNbTrs As Long = 0
		Dim l_TransacId As Integer = 0

		' Stays empty unless the whole Try completes, because the result is assigned only after
		' the XML is closed.
		ImplResumeHstBatch = ""

		Try


			'--- Creation de la commande (on l'active avec le prochain ActiveConnection
			InitCommand(objCommand, True)

			' A client-side cursor gives the recordset an accurate RecordCount, which the type "7"
			' branch relies on to detect a single currency.
			objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient

			' The isolation level is set before Open, so with Dsn_FiType 1 the summary can count
			' rows that are not yet committed.
			If (Me.Dsn_FiType = 1) Then
				objConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
			End If
			objConnection.Open((Me.Dsn_Fi))

			Call InitConnection(objConnection)
			objCommand.ActiveConnection = objConnection

			' The transaction is never committed; after the read it is rolled back, which discards
			' nothing because only a SELECT runs.
			l_TransacId = objConnection.BeginTrans

			' Type "3" counts remises and transfers without amounts. For example, a batch with
			' remises of 3 and 5 VIR rows gives NBRM=2 and NBTRS=8. An aggregate without GROUP BY
			' always returns one row, even when no row matches.
			If (String.Compare(p_strType, "3") = 0) Then

				sbRequest.Append(" SELECT count(*) AS NBRM, sum(TRS.NBTRSBYRM) AS NBTRS FROM ")
				sbRequest.Append(" ( SELECT COUNT(*) AS NBTRSBYRM, VIR.IDREMISE FROM VIR WHERE VIR.IDBATCH = ")
				' A non-numeric id makes Long.Parse throw, which ends up in the catch as error
				' 17003 before any SQL runs.
				sbRequest.Append(Long.Parse(p_strIdBatch))
				sbRequest.Append(" AND VIR.VPNAME = '")
				' Doubling single quotes keeps an entity name such as O'Neil inside the SQL string
				' literal.
				sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
				sbRequest.Append("' GROUP BY VIR.IDREMISE ) TRS ")

			ElseIf (String.Compare(p_strType, "7") = 0) Then

				' Type "7" reads ORDERPAYDATA rather than VIR and returns one row per currency,
				' with its transfer count and total amount.
				sbRequest.Append(" SELECT COUNT(*) AS NBTRSBYCURRENCY, SUM(AMOUNT) AS TOTALBYCURRENCY, ORDERPAYDATA.CURRENCY_AMOUNT FROM ORDERPAYDATA WHERE ORDERPAYDATA.IDBATCH = ")
				sbRequest.Append(Long.Parse(p_strIdBatch))
				sbRequest.Append(" AND ORDERPAYDATA.VPNAME = '")
				sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
				sbRequest.Append("' GROUP BY ORDERPAYDATA.CURRENCY_AMOUNT ")
                ' When CP_Type is 1, rows of entities whose NAME_CP is this entity and whose
                ' IDBATCHOPCP is this batch are added. The same currency can then appear on two
                ' rows. UNION also merges rows that are identical in count, sum and currency.
                If Me.CP_Type = 1 Then
                    sbRequest.Append(" UNION ")
                    sbRequest.Append(" SELECT COUNT(*) AS NBTRSBYCURRENCY, SUM(AMOUNT) AS TOTALBYCURRENCY, ORDERPAYDATA.CURRENCY_AMOUNT FROM ORDERPAYDATA ")
                    sbRequest.Append(" WHERE ORDERPAYDATA.IDBATCHOPCP = ")
                    sbRequest.Append(Long.Parse(p_strIdBatch))
                    sbRequest.Append(" AND ORDERPAYDATA.VPNAME in (select VPNAME from ENTITE where NAME_CP = '")
                    sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
                    sbRequest.Append("') ")
                    sbRequest.Append("GROUP BY ORDERPAYDATA.CURRENCY_AMOUNT ")
                End If
			Else

				' The inner query counts and sums per remise and currency, and the outer query
				' regroups by currency. The result is one row per currency holding the number of
				' remises, the number of transfers and the total.
				sbRequest.Append(" SELECT count(*) AS NBRM, sum(TRS.NBTRSBYRM) AS NBTRS, sum(TRS.TOTALBYRM) AS TOTAL, TRS.CURRENCY_AMOUNT  FROM ")
				sbRequest.Append(" ( SELECT COUNT(*) AS NBTRSBYRM, SUM(AMOUNT) AS TOTALBYRM, VIR.CURRENCY_AMOUNT, VIR.IDREMISE FROM VIR WHERE VIR.IDBATCH = ")
				sbRequest.Append(Long.Parse(p_strIdBatch))
				sbRequest.Append(" AND VIR.VPNAME = '")
				sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
				sbRequest.Append("' GROUP BY VIR.CURRENCY_AMOUNT, VIR.IDREMISE ) TRS GROUP BY TRS.CURRENCY_AMOUNT")

			End If
			objCommand.CommandText = sbRequest.ToString()

			objRecordset = objCommand.Execute

			sbResume.Append("<resume>")


			' With no row, the result is just "<resume></resume>".
			If (Not (objRecordset.EOF)) Then

				' sum for currency in case of cancel no 102
				If (String.Compare(p_strType, "7") = 0) Then

					' Transfer counts are added over every currency row, so nbtrs covers the whole
					' batch.
					While (objRecordset.EOF = False)
						l_lNbTrs = l_lNbTrs + CLng(objRecordset.Fields("NBTRSBYCURRENCY").Value)

						' A sum is only meaningful for a single currency. For example, EUR (3
						' transfers) and USD (2 transfers) give nbtrs 5 with no sum and no cur
						' elements.
						If (objRecordset.RecordCount = 1) Then
							sbResume.Append("<sum>")
							' The total is converted by AmountToDbl and rounded to 3 decimals
							' before FormatISOAmount formats it for the row's currency.
							sbResume.Append(FormatISOAmount(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(objRecordset.Fields("TOTALBYCURRENCY").Value.ToString()), 3)))
							sbResume.Append("</sum>")

							sbResume.Append("<cur>")
							sbResume.Append(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString())
							sbResume.Append("</cur>")
						End If
						objRecordset.MoveNext()
					End While

					sbResume.Append("<nbtrs>")
					sbResume.Append(l_lNbTrs)
					sbResume.Append("</nbtrs>")
				Else

					' Only the first row is read here. For type "3" a NULL NBTRS (no matching
					' transfer) appends as an empty value, so the output is nbrm 0 and an empty
					' nbtrs.
					sbResume.Append("<nbrm>")
					sbResume.Append(objRecordset.Fields("NBRM").Value)
					sbResume.Append("</nbrm>")

					sbResume.Append("<nbtrs>")
					sbResume.Append(objRecordset.Fields("NBTRS").Value)
					sbResume.Append("</nbtrs>")

					' Type "3" selects no TOTAL or CURRENCY_AMOUNT columns, so asking for those
					' fields would fail.
					If (String.Compare(p_strType, "3") <> 0) Then

						sbResume.Append("<sum>")
						sbResume.Append(FormatISOAmount(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(objRecordset.Fields("TOTAL").Value.ToString()), 3)))
						sbResume.Append("</sum>")

						sbResume.Append("<cur>")
						sbResume.Append(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString())
						sbResume.Append("</cur>")

					End If

				End If

			End If

			sbResume.Append("</resume>")

			sbRequest = Nothing
			objRecordset = Nothing
			objCommand = Nothing

			' The rollback must come before Close, and it ends the transaction opened at
			' BeginTrans.
			objConnection.RollbackTrans()
			objConnection.Close()
			objConnection = Nothing

			ImplResumeHstBatch = sbResume.ToString()

		Catch e As Exception

			sbRequest = Nothing
			sbResume = Nothing

			' Cleanup here replaces the release-and-rollback steps of the success path, which an
			' exception skips.
			Call FreeDbContext(objRecordset, objCommand, objConnection, l_TransacId)

			' Only the first failure puts the stack trace into the message, inside an XML comment;
			' later failures send just the message.
			If WriteStackTrace = False Then
				WriteStackTrace = True
				Me.RaiseComException("[17003]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Me.RaiseComException("[17003]" & e.Message)
			End If
		End Try

	End Function

	'--- Resume d'une remise
	Public Function ImplResumeHstRm(ByVal p_strIdRemise As String, ByVal p_strType As String) As String

		' Same connection, transaction and error handling as ImplResumeHstBatch, but keyed on a
		' single remise (IDREMISE) and reported as error 17004.
		Dim objConnection As New ADODB.Connection
		Dim objCommand As New ADODB.Command
		Dim objRecordset As ADODB.Recordset = Nothing

		Dim sbResume As New System.Text.StringBuilder("", 512)
		Dim sbRequest As New System.Text.StringBuilder("", 1024)

		Dim l_TransacId As Integer = 0

		ImplResumeHstRm = ""

		Try

			'--- Creation de la commande (on l'active avec le prochain ActiveConnection
			InitCommand(objCommand, True)

			objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient

			If (Me.Dsn_FiType = 1) Then
				objConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
			End If
			objConnection.Open((Me.Dsn_Fi))

			Call InitConnection(objConnection)
			objCommand.ActiveConnection = objConnection

			l_TransacId = objConnection.BeginTrans

			If (String.Compare(p_strType, "3") = 0) Then

				' Type "3" gives a single count row, with 0 when the remise has no transfer for
				' this entity.
				sbRequest.Append(" SELECT count(*) AS NBTRS FROM VIR WHERE VIR.IDREMISE = ")
				sbRequest.Append(Long.Parse(p_strIdRemise))
				sbRequest.Append(" AND VIR.VPNAME = '")
				sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
				sbRequest.Append("'")
			Else

				' One row per currency. Only the first row is turned into XML below, so a remise
				' in several currencies reports just one of them.
				sbRequest.Append(" SELECT count(*) AS NBTRS, sum(VIR.AMOUNT) AS TOTAL, VIR.CURRENCY_AMOUNT  FROM VIR WHERE VIR.IDREMISE = ")
				sbRequest.Append(Long.Parse(p_strIdRemise))
				sbRequest.Append(" AND VIR.VPNAME = '")
				sbRequest.Append(Replace(Me.Entity_Name, "'", "''"))
				sbRequest.Append("' GROUP BY VIR.CURRENCY_AMOUNT")
			End If

			objCommand.CommandText = sbRequest.ToString()
			objRecordset = objCommand.Execute


			sbResume.Append("<resume>")

			' For the grouped query, an unknown remise returns no row and yields an empty
			' "<resume></resume>".
			If (Not (objRecordset.EOF)) Then


				sbResume.Append("<nbtrs>")
				sbResume.Append(objRecordset.Fields("NBTRS").Value)
				sbResume.Append("</nbtrs>")

				If (String.Compare(p_strType, "3") <> 0) Then


					sbResume.Append("<sum>")
					sbResume.Append(FormatISOAmount(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(objRecordset.Fields("TOTAL").Value.ToString()), 3)))
					sbResume.Append("</sum>")

					sbResume.Append("<cur>")
					sbResume.Append(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString())
					sbResume.Append("</cur>")

				End If

			End If

			sbResume.Append("</resume>")

			sbRequest = Nothing
			objRecordset = Nothing
			objCommand = Nothing

			objConnection.RollbackTrans()
			objConnection.Close()
			objConnection = Nothing

			ImplResumeHstRm = sbResume.ToString()

		Catch e As Exception

			sbRequest = Nothing
			sbResume = Nothing

			Call FreeDbContext(objRecordset, objCommand, objConnection, l_TransacId)

			If WriteStackTrace = False Then
				WriteStackTrace = True
				Me.RaiseComException("[17004]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Me.RaiseComException("[17004]" & e.Message)
			End If
		End Try

	End Function

	''' <summary>
	''' Returns every status of one transaction as a row inside "&lt;strs&gt;", newest STATUS_DATE
	''' first. Type "7" reads ORDERPAYSTATUS, type "6" adds the linked return transfers, and any
	''' other type reads STATUS_VIR. Errors are raised as 17005.
	''' </summary>
	Public Function ImplHstTrsStatusList(ByVal p_strType As String, ByVal p_strIdTrs As String) As String

		Dim objConnection As New ADODB.Connection
		Dim objCommand As New ADODB.Command
		Dim objRecordset As ADODB.Recordset = Nothing

		Dim sbResume As New System.Text.StringBuilder("", 512)
		Dim sbRequest As New System.Text.StringBuilder("", 1024)
		Dim sStatusDate As String
		Dim nState As Integer

		Dim l_TransacId As Integer = 0

		ImplHstTrsStatusList = ""

		Try


			InitCommand(objCommand, True)

			objConnection.CursorLocation = ADODB.CursorLocationEnum.adUseClient

			If (Me.Dsn_FiType = 1) Then
				objConnection.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
			End If
			objConnection.Open((Me.Dsn_Fi))

			Call InitConnection(objConnection)
			objCommand.ActiveConnection = objConnection

			l_TransacId = objConnection.BeginTrans

			If (String.Compare(p_strType, "7") = 0) Then

				'--- Statuses for the order pay command
				sbRequest.Append(" SELECT STATUS,STATUS_DATE,STATUS_FULLVUNAME,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,CAUSE,IDCAUSE from ORDERPAYSTATUS where IDTRSVIR=")
				sbRequest.Append(Long.Parse(p_strIdTrs))
				sbRequest.Append(" ORDER BY STATUS_DATE DESC")
			ElseIf (String.Compare(p_strType, "6") = 0) Then

				' The left join finds transfers V whose RTRN_IDTRSVIR points at this transfer. If
				' several transfers do so, each status row comes back once per such transfer.
				sbRequest.Append(" SELECT STATUS_VIR.STATUS,STATUS_VIR.STATUS_DATE,STATUS_VIR.STATUS_FULLVUNAME,STATUS_VIR.OP_DATE,STATUS_VIR.AMOUNT,STATUS_VIR.CURRENCY_AMOUNT,STATUS_VIR.ACCT_FROM,STATUS_VIR.CAUSE,STATUS_VIR.IDCAUSE,VIR.RTRN_IDTRSVIR,V.IDTRSVIR from STATUS_VIR,VIR LEFT OUTER JOIN VIR V ON V.RTRN_IDTRSVIR = VIR.IDTRSVIR where STATUS_VIR.IDTRSVIR = VIR.IDTRSVIR AND STATUS_VIR.IDTRSVIR=")
				sbRequest.Append(Long.Parse(p_strIdTrs))
				sbRequest.Append(" ORDER BY STATUS_VIR.STATUS_DATE DESC")

			Else

				'--- Statuses for wire transfers in an order pay command
				sbRequest.Append(" SELECT STATUS,STATUS_DATE,STATUS_FULLVUNAME,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,CAUSE,IDCAUSE from STATUS_VIR where IDTRSVIR=")
				sbRequest.Append(Long.Parse(p_strIdTrs))
				sbRequest.Append(" ORDER BY STATUS_DATE DESC")

			End If


			objCommand.CommandText = sbRequest.ToString()


			objRecordset = objCommand.Execute

			sbResume.Append("<strs>")

			While (objRecordset.EOF = False)

				' The numeric state decides below whether CAUSE is rewritten and translated.
				nState = objRecordset.Fields("STATUS").Value

				'--- Add this status
				sbResume.Append("<row>")

				sbResume.Append("<status>")
				sbResume.Append(objRecordset.Fields("STATUS").Value)
				sbResume.Append("</status>")

				' Locale 1033 gets month-first dates and every other locale gets day-first. The
				' "/" in a custom .NET format is replaced by the current culture's date separator.
				If (GetThreadLocale() = 1033) Then
					sStatusDate = CDate(objRecordset.Fields("STATUS_DATE").Value).ToString("MM/dd/yyyy HH:mm:ss")
				Else
					sStatusDate = CDate(objRecordset.Fields("STATUS_DATE").Value).ToString("dd/MM/yyyy HH:mm:ss")
				End If

				sbResume.Append("<status_date>")
				sbResume.Append(sStatusDate)
				sbResume.Append("</status_date>")


				sbResume.Append("<status_fullvuname><![CDATA[")
				sbResume.Append(objRecordset.Fields("STATUS_FULLVUNAME").Value)
				sbResume.Append("]]></status_fullvuname>")


				' A NULL OP_DATE still writes an empty op_date element, so each row keeps the same
				' set of elements.
				If (Not (objRecordset.Fields("OP_DATE").Value Is System.DBNull.Value)) Then

					If (GetThreadLocale() = 1033) Then
						sStatusDate = CDate(objRecordset.Fields("OP_DATE").Value).ToString("MM/dd/yyyy")
					Else
						sStatusDate = CDate(objRecordset.Fields("OP_DATE").Value).ToString("dd/MM/yyyy")
					End If

					sbResume.Append("<op_date>")
					sbResume.Append(sStatusDate)
					sbResume.Append("</op_date>")
				Else
					sbResume.Append("<op_date></op_date>")
				End If


				' An amount with a currency is formatted to 3 decimals for that currency, and one
				' without a currency is written raw. A NULL amount writes an empty amount element
				' and no currency_amount element at all.
				If (Not (objRecordset.Fields("AMOUNT").Value Is System.DBNull.Value)) Then

					If (Not (objRecordset.Fields("CURRENCY_AMOUNT").Value Is System.DBNull.Value)) Then
						sbResume.Append("<amount>")
						sbResume.Append(FormatISOAmount(objRecordset.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(objRecordset.Fields("AMOUNT").Value.ToString()), 3)))
						sbResume.Append("</amount>")

						sbResume.Append("<currency_amount>")
						sbResume.Append(objRecordset.Fields("CURRENCY_AMOUNT").Value)
						sbResume.Append("</currency_amount>")
					Else
						sbResume.Append("<amount>")
						sbResume.Append(objRecordset.Fields("AMOUNT").Value)
						sbResume.Append("</amount>")

						sbResume.Append("<currency_amount></currency_amount>")
					End If

				Else
					sbResume.Append("<amount></amount>")
				End If


				sbResume.Append("<acct_from>")
				sbResume.Append(objRecordset.Fields("ACCT_FROM").Value)
				sbResume.Append("</acct_from>")

				If (Not (objRecordset.Fields("CAUSE").Value Is System.DBNull.Value)) Then

					' Only states 3001–3009 and 20000–20007 have their cause rewritten and passed
					' through TranslateCause. Select Case True applies only the first prefix that
					' matches, and Replace swaps every occurrence, not just the prefix. For
					' example, "MT019 xyz" becomes "SWIFT xyz", and "CAMT054 abc" becomes "Xml
					' abc".
					If (nState >= 3001 AndAlso nState <= 3009) OrElse (nState >= 20000 AndAlso nState <= 20007) Then

						Dim sCauseValue As String = objRecordset.Fields("CAUSE").Value.ToString()
						Select Case True
							Case sCauseValue.StartsWith("ACK SWIFT")
								sCauseValue = sCauseValue.Replace("ACK SWIFT", "SWIFT")
							Case sCauseValue.StartsWith("MT010")
								sCauseValue = sCauseValue.Replace("MT010", "SWIFT")
							Case sCauseValue.StartsWith("MT011")
								sCauseValue = sCauseValue.Replace("MT011", "SWIFT")
							Case sCauseValue.StartsWith("MT019")
								sCauseValue = sCauseValue.Replace("MT019", "SWIFT")
							Case sCauseValue.StartsWith("CAMT054")
								sCauseValue = sCauseValue.Replace("CAMT054", "Xml")
							Case sCauseValue.StartsWith("PSR")
								sCauseValue = sCauseValue.Replace("PSR", "Xml")
						End Select

						sbResume.Append("<cause><![CDATA[")
						sbResume.Append(TranslateCause(sCauseValue))
						sbResume.Append("]]></cause>")
					Else
						sbResume.Append("<cause><![CDATA[")
						sbResume.Append(objRecordset.Fields("CAUSE").Value)
						sbResume.Append("]]></cause>")
					End If
				Else
					sbResume.Append("<cause><![CDATA[]]></cause>")
				End If

				sbResume.Append("<idcause>")
				sbResume.Append(objRecordset.Fields("IDCAUSE").Value)
				sbResume.Append("</idcause>")


				' Only the type "6" query selects these columns. IDTRSVIR here is V.IDTRSVIR, the
				' transfer returning this one, and RTRN_IDTRSVIR is the transfer this one returns.
				' A NULL in either appends as empty.
				If (String.Compare(p_strType, "6") = 0) Then

					sbResume.Append("<ftrsvir>")
					sbResume.Append(objRecordset.Fields("IDTRSVIR").Value)
					sbResume.Append("</ftrsvir>")

					sbResume.Append("<mtrsvir>")
					sbResume.Append(objRecordset.Fields("RTRN_IDTRSVIR").Value)
					sbResume.Append("</mtrsvir>")


				End If

				sbResume.Append("</row>")
				objRecordset.MoveNext()
			End While

			sbResume.Append("</strs>")

			sbRequest = Nothing
			objRecordset = Nothing
			objCommand = Nothing

			objConnection.RollbackTrans()
			objConnection.Close()
			objConnection = Nothing

			ImplHstTrsStatusList = sbResume.ToString()

		Catch ex As Exception
			sbRequest = Nothing
			sbResume = Nothing

			Call FreeDbContext(objRecordset, objCommand, objConnection, l_TransacId)

			If WriteStackTrace = False Then
				WriteStackTrace = True
				Me.RaiseComException("[17005]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				Me.RaiseComException("[17005]" & ex.Message)
			End If

		End Try

	End Function

	''' <summary>
	''' Returns True once every pain.xrt.001 entry under the list root has been processed. Each
	''' status is written through m_UpdateStatus as soon as it is read, so an exception partway
	''' leaves earlier updates applied and raises 17006.
	''' </summary>
	Public Function ImplProcessStatusFile(ByVal p_strFileName As String) As Boolean

		Dim nIterator As XPathNodeIterator = Nothing
		Dim nInnerIterator As XPathNodeIterator = Nothing

		ImplProcessStatusFile = False

		Dim xpNav As XPathNavigator
		Dim xpDoc As XPathDocument


		Dim xpRef As String 'id of the customer pain File
		Dim xCrDtTm As String 'Date of creation
		Dim xpRefInt As String 'interchange ID 

		Dim xpMsgTp As String 'Type of file 

		Try

			Dim xmlSettings As New XmlReaderSettings()
			' With DTDs prohibited, a document containing a DOCTYPE throws XmlException, and a
			' null resolver stops any external resource from being fetched.
			xmlSettings.DtdProcessing = DtdProcessing.Prohibit
			xmlSettings.XmlResolver = Nothing
			Using xmlFileReader As XmlReader = XmlReader.Create(p_strFileName, xmlSettings)
				xpDoc = New XPathDocument(xmlFileReader)
			End Using

			xpNav = xpDoc.CreateNavigator

			nIterator = xpNav.Select("/pain.xrt.001_list/pain.xrt.001")

			While (nIterator.MoveNext())


				'Get the Message Type (see pain.xrt.001 standard)
				xpMsgTp = nIterator.Current.SelectSingleNode("GrpHdr/Msgreturn/Tp").Value.Trim()

				'Get the id customer (pain file)
				xpRef = nIterator.Current.SelectSingleNode("GrpHdr/Msgreturn/Id").Value.Trim()

				'Get the date 
				xCrDtTm = nIterator.Current.SelectSingleNode("GrpHdr/Msgreturn/CreDtTm").Value.Trim()

				' The Tp, Id and CreDtTm nodes read just above are required: if one is missing,
				' SelectSingleNode returns Nothing and .Value throws, which stops the whole file.
				Dim xpSts As String
				Dim xpRjctRsn As String

				' File-level status, keyed IDFIC. Once an ID is present, Sts is required but Rsn
				' is optional.
				If nIterator.Current.SelectSingleNode("GrpHdr/OrnglFile/ID") Is Nothing Then
					xpRefInt = ""
					xpRjctRsn = ""
					xpSts = ""
				Else
					xpRefInt = nIterator.Current.SelectSingleNode("GrpHdr/OrnglFile/ID").Value.Trim()
					If xpRefInt <> "" Then

						xpSts = nIterator.Current.SelectSingleNode("GrpHdr/OrnglFile/Sts").Value.Trim()
						If nIterator.Current.SelectSingleNode("GrpHdr/OrnglFile/Rsn") Is Nothing Then
							xpRjctRsn = ""
						Else
							xpRjctRsn = nIterator.Current.SelectSingleNode("GrpHdr/OrnglFile/Rsn").Value.Trim()
						End If

						Me.m_UpdateStatus("IDFIC", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)

						' Clearing the id after each update keeps a later level from reusing a
						' stale reference.
						xpRefInt = ""
					End If
				End If

				' Interchange-level status, keyed IDINTERCHANGE. When the id is present, both
				' ItgSts and StsRsnInf/StsRsn/Cd must exist.
				If nIterator.Current.SelectSingleNode("GrpHdr/ItgInformation/ItgOrgnlId") Is Nothing Then
					xpRefInt = ""
					xpRjctRsn = ""
					xpSts = ""
				Else
					xpRefInt = nIterator.Current.SelectSingleNode("GrpHdr/ItgInformation/ItgOrgnlId").Value.Trim()
					If xpRefInt <> "" Then

						xpSts = nIterator.Current.SelectSingleNode("GrpHdr/ItgInformation/ItgSts").Value.Trim()
						xpRjctRsn = nIterator.Current.SelectSingleNode("GrpHdr/ItgInformation/StsRsnInf/StsRsn/Cd").Value.Trim()

						Me.m_UpdateStatus("IDINTERCHANGE", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)

						xpRefInt = ""
					End If
				End If

				Try
					' Each MsgInformation node gives one IDMESSAGE update. The Finally block only
					' clears the iterator, and exceptions still reach the outer Catch.
					nInnerIterator = nIterator.Current.Select("GrpHdr/MsgInformation")

					While (nInnerIterator.MoveNext())
						If nInnerIterator.Current.SelectSingleNode("MsgOrgnlId") Is Nothing Then
							xpRefInt = ""
							xpRjctRsn = ""
							xpSts = ""
						Else

							xpRefInt = nInnerIterator.Current.SelectSingleNode("MsgOrgnlId").Value.Trim()
							If xpRefInt <> "" Then

								xpSts = nInnerIterator.Current.SelectSingleNode("MsgSts").Value.Trim()
								xpRjctRsn = nInnerIterator.Current.SelectSingleNode("StsRsnInf/StsRsn/Cd").Value.Trim()

								Me.m_UpdateStatus("IDMESSAGE", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)

								xpRefInt = ""
							End If
						End If
					End While

				Finally
					nInnerIterator = Nothing
				End Try

				Try

					' Group-level statuses: a numeric OrgnlMsgId updates a remise (IDREMISE). Any
					' other id is suffixed with the entity, for example "ABC12" becomes "ABC12:"
					' followed by Entity_Name, and is keyed IDFICEXT.
					nInnerIterator = nIterator.Current.Select("OrgnlGrpInfAndSts")

					While (nInnerIterator.MoveNext())

						If nInnerIterator.Current.SelectSingleNode("OrgnlMsgId") Is Nothing Then
							xpRefInt = ""
							xpRjctRsn = ""
							xpSts = ""
						Else
							xpRefInt = nInnerIterator.Current.SelectSingleNode("OrgnlMsgId").Value.Trim()

							If xpRefInt <> "" Then

								xpSts = nInnerIterator.Current.SelectSingleNode("GrpSts").Value.Trim()

								xpRjctRsn = nInnerIterator.Current.SelectSingleNode("StsRsnInf/StsRsn/Cd").Value.Trim()

								' The code NARR stands for a free-text reason, so the Rsn text is
								' stored in place of the code and must then exist.
								If xpRjctRsn = "NARR" Then
									xpRjctRsn = nInnerIterator.Current.SelectSingleNode("StsRsnInf/StsRsn/Rsn").Value.Trim()
								End If

								If (Not Me.IsValidNumber(xpRefInt)) Then

									xpRefInt = xpRefInt & ":"
									xpRefInt = xpRefInt & Entity_Name

									Me.m_UpdateStatus("IDFICEXT", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)
								Else
									Me.m_UpdateStatus("IDREMISE", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)
								End If
								xpRefInt = ""
							End If
						End If
					End While
				Finally
					nInnerIterator = Nothing
				End Try

				Try

					nInnerIterator = nIterator.Current.Select("TxInfAndSts")

					While (nInnerIterator.MoveNext())
						' For CAMT054 messages the transfer is matched by OrgnlEndToEndId, and for
						' every other type by OrgnlInstrId. Both are keyed IDTRSVIR.
						If (String.Compare(xpMsgTp, "CAMT054") = 0) Then
							If nInnerIterator.Current.SelectSingleNode("OrgnlEndToEndId") Is Nothing Then
								xpRefInt = ""
								xpRjctRsn = ""
								xpSts = ""
							Else
								xpRefInt = nInnerIterator.Current.SelectSingleNode("OrgnlEndToEndId").Value.Trim()

								If xpRefInt <> "" Then
									xpSts = nInnerIterator.Current.SelectSingleNode("TxSts").Value.Trim()
									xpRjctRsn = nInnerIterator.Current.SelectSingleNode("StsRsnInf/StsRsn/Cd").Value.Trim()

									Me.m_UpdateStatus("IDTRSVIR", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)
									xpRefInt = ""
								End If
							End If
						Else
							If nInnerIterator.Current.SelectSingleNode("OrgnlInstrId") Is Nothing Then
								xpRefInt = ""
								xpRjctRsn = ""
								xpSts = ""
							Else
								xpRefInt = nInnerIterator.Current.SelectSingleNode("OrgnlInstrId").Value.Trim()

								If xpRefInt <> "" Then
									xpSts = nInnerIterator.Current.SelectSingleNode("TxSts").Value.Trim()
									xpRjctRsn = nInnerIterator.Current.SelectSingleNode("StsRsnInf/StsRsn/Cd").Value.Trim()

									Me.m_UpdateStatus("IDTRSVIR", xpMsgTp, xpRef, xCrDtTm, xpRefInt, xpSts, xpRjctRsn)
									xpRefInt = ""
								End If
							End If
						End If

					End While

				Finally
					nInnerIterator = Nothing
				End Try

			End While

			nIterator = Nothing

			' Reached only if no exception occurred, so a file with no entries also returns True.
			ImplProcessStatusFile = True

		Catch e As Exception
			nInnerIterator = Nothing
			nIterator = Nothing

			' Same first-failure stack trace rule as the query methods, reported as error 17006.
			If WriteStackTrace = False Then
				WriteStackTrace = True
				Me.RaiseComException("[17006]" & e.Message & "<!--" & e.StackTrace & "-->")
			Else
				Me.RaiseComException("[17006]" & e.Message)
			End If
		End Try
	End Function

End Class

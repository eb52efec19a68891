' Returns one page of security jobs from DTSAFJOB, with the total match count passed back by
' reference, and attaches each job's count of DTSAFDATA rows per ELMNTSTATUS. A single WHERE
' clause is built from the optional filter and shared by the count query and the paged query, so
' both see the same rows. Everything runs on one connection inside a transaction that is rolled
' back at the end. On error, the database objects go to FreeDbContext and the message is raised
' with the "[17012]" prefix.
Imports System.Text
Imports DTSCOMMONPAY


Public Class ImplHISTORY
	Inherits BASE

#Region "LISTE DES JOB SECURISATION"

	''' <summary>
	''' p_itotalRecords is written only when the count query returns a row, so otherwise the
	''' caller's value stays as it was.
	''' </summary>
	Public Function ImplPaySecJobList(ByVal p_oPaySecJobListParams As PaySecJobListParams, ByRef p_itotalRecords As Integer) As List(Of PaySecJob)
		' Holds only the WHERE part of the query, which both SELECTs below reuse.
		Dim l_sSql As New StringBuilder("", 1024)
		Dim l_oCnxDB As New ADODB.Connection
		Dim l_oCmdDB As New ADODB.Command
		Dim l_oRecordset As ADODB.Recordset = Nothing
		Dim l_iTransLevel As Integer = 0
		Dim oListPaySecJobOk As New List(Of PaySecJob)

		Try
			InitCommand(l_oCmdDB, True)

			l_oCnxDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_oCnxDB.Open(Dsn_Fi)
			InitConnection(l_oCnxDB)

			l_oCmdDB.ActiveConnection = l_oCnxDB

			' The isolation level is set before BeginTrans so that it applies to the transaction
			' opened below.
			If (Dsn_FiType = 1) Then
				l_oCnxDB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
			End If

			' The transaction level is kept so the Catch block can hand it to FreeDbContext.
			l_iTransLevel = l_oCnxDB.BeginTrans

			' With no filter, no WHERE is added at all, so rows of every CTRLTYPE are counted and
			' listed.
			If p_oPaySecJobListParams.filter IsNot Nothing Then
				l_sSql.Append(" WHERE DTSAFJOB.CTRLTYPE = 'TRANSACTION' ")

				' This is a substring match on IDJOB, with quotes doubled so the value stays
				' inside the SQL literal.
				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.idjob) Then
					l_sSql.Append(" AND DTSAFJOB.IDJOB Like '%")
					l_sSql.Append(p_oPaySecJobListParams.filter.idjob.Replace("'", "''"))
					l_sSql.Append("%' ")
				End If

				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.statusjob) Then
					' Only the exact texts "2" and "3" are appended as given. "1" matches statuses
					' 0 and 1, and any other value adds no condition.
					If p_oPaySecJobListParams.filter.statusjob = "2" OrElse p_oPaySecJobListParams.filter.statusjob = "3" Then
						l_sSql.Append(" AND DTSAFJOB.JOBSTATUS = ")
						l_sSql.Append(p_oPaySecJobListParams.filter.statusjob)
					End If

					If p_oPaySecJobListParams.filter.statusjob = "1" Then
						l_sSql.Append(" AND DTSAFJOB.JOBSTATUS in (0,1) ")
					End If
				End If

				' With provider "1", both this block and the provider block below add the same
				' TRUSTPAIR condition, and the repeated AND term selects the same rows.
				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.provider) AndAlso p_oPaySecJobListParams.filter.provider = "1" Then
						l_sSql.Append(" AND DTSAFJOB.PROVIDER = 'TRUSTPAIR' ")
				End If

				' These terms combine with the provider terms. For example, ctrlmodel "1" with
				' provider "1" asks for PROVIDER to be both INTERNAL and TRUSTPAIR, which matches
				' no row.
				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.ctrlmodel) Then
					If p_oPaySecJobListParams.filter.ctrlmodel = "1" Then
						l_sSql.Append(" AND DTSAFJOB.PROVIDER = 'INTERNAL' ")
					End If
					If p_oPaySecJobListParams.filter.ctrlmodel = "2" Then
						l_sSql.Append(" AND DTSAFJOB.PROVIDER <> 'INTERNAL' ")

					End If
				End If

				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.provider) Then
					If p_oPaySecJobListParams.filter.provider = "1" Then
						l_sSql.Append(" AND DTSAFJOB.PROVIDER = 'TRUSTPAIR' ")
					End If
					If p_oPaySecJobListParams.filter.provider = "2" Then
						l_sSql.Append(" AND DTSAFJOB.PROVIDER = 'SisId' ")

					End If
				End If
				' Each period becomes inclusive {ts} bounds from 00:00:00 to 23:59:59. Invariant
				' culture keeps the date digits in yyyy-MM-dd form whatever the thread culture is.
				If Not String.IsNullOrWhiteSpace(p_oPaySecJobListParams.filter.periodjob) Then
					'Check si le Seek par periode
					If p_oPaySecJobListParams.filter.periodjob = "1" Then 'Aujourd'hui
						Dim l_sDateNow As String = DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDateNow & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDateNow & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "2" Then
						'7 derniers jour glissant
						Dim l_sDtStrt As String = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						' The start is today minus seven days, so the range covers eight calendar
						' days including today.
						Dim l_sDtEnd As String = DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "3" Then
						'3O derniers jour glissant
						Dim l_sDtStrt As String = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						Dim l_sDtEnd As String = DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "4" Then
						'12 derniers mois glissant
						Dim l_sDtStrt As String = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						' The start is the same day twelve months back. AddMonths clamps it to the
						' month's last day when needed, for example from the 29th of a leap-year
						' February.
						Dim l_sDtEnd As String = DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "5" Then
						'semain en cours
						Dim l_sDtStrt As String = DateTime.Now.Date.AddDays(-1 * DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						' DayOfWeek counts Sunday as 0, so the week starts on Sunday. On a
						' Wednesday (3) the start is three days back, and on a Sunday it is today.
						Dim l_sDtEnd As String = DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "6" Then
						'mois en cours
						Dim l_sDtStrt As String = New Date(DateTime.Now.Year, DateTime.Now.Month, 1).ToString("yyyy-MM-01", System.Globalization.CultureInfo.InvariantCulture)
						' The end is the first of the month plus one month minus one day, which
						' gives 30 for April or 29 for a leap-year February.
						Dim l_sDtEnd As String = New Date(DateTime.Now.Year, DateTime.Now.Month, 1).AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					ElseIf p_oPaySecJobListParams.filter.periodjob = "7" Then
						'ANNEE en cours
						Dim l_sDtStrt As String = DateTime.Now.Date.ToString("yyyy-01-01", System.Globalization.CultureInfo.InvariantCulture)
						' The literal month and day in the formats take only the year from today,
						' so the range covers the whole calendar year, including days still to
						' come.
						Dim l_sDtEnd As String = DateTime.Now.Date.ToString("yyyy-12-31", System.Globalization.CultureInfo.InvariantCulture)
						l_sSql.Append(" AND DTSAFJOB.DATECREA >= {ts '" & l_sDtStrt & " 00:00:00'} ")
						l_sSql.Append(" AND DTSAFJOB.DATECREA <= {ts '" & l_sDtEnd & " 23:59:59'} ")
					End If
				End If
			End If

			l_oCmdDB.CommandText = "SELECT COUNT(*) PAYSECJOBCOUNT FROM DTSAFJOB " & l_sSql.ToString()
			l_oRecordset = l_oCmdDB.Execute()

			If Not (l_oRecordset.EOF) Then
				p_itotalRecords = CType(l_oRecordset.Fields("PAYSECJOBCOUNT").Value, Integer)
			End If
			l_oRecordset.Close()
			l_oRecordset = Nothing

			' Column and order are pasted into the SQL, so only the five listed columns can pass.
			' Any other column becomes IDJOB, and any order but DESC becomes ASC.
			Dim l_sSortColumn As String = p_oPaySecJobListParams.sortedcolumn.ToUpper()
			If Array.IndexOf(New String() {"IDJOB", "JOBSTATUS", "JOBERROR", "DATECREA", "PROVIDER"}, l_sSortColumn) < 0 Then
				l_sSortColumn = "IDJOB"
			End If
			Dim l_sSortOrder As String = If(p_oPaySecJobListParams.sortorder.ToUpper = "DESC", "DESC", "ASC")

			' Rows are numbered in sort order and cut to the page. For page 3 of size 20, the
			' bounds are (3-1)*20+1 = 41 through 3*20 = 60.
			l_oCmdDB.CommandText = "SELECT * FROM (" &
								   "SELECT ROW_NUMBER() OVER(ORDER BY T." & l_sSortColumn & " " & l_sSortOrder & ") SQLROWNUM, " &
								   "T.IDJOB, T.JOBSTATUS, T.JOBERROR, T.DATECREA, T.PROVIDER from " &
								   "(" &
								   "SELECT DTSAFJOB.IDJOB,DTSAFJOB.JOBSTATUS,DTSAFJOB.JOBERROR,DTSAFJOB.DATECREA,DTSAFJOB.PROVIDER FROM DTSAFJOB " & l_sSql.ToString() & ") T " &
								   ") TAB  WHERE TAB.SQLROWNUM BETWEEN " & ((p_oPaySecJobListParams.currentpage - 1) * p_oPaySecJobListParams.pagesize + 1).ToString() & " AND " & (p_oPaySecJobListParams.currentpage * p_oPaySecJobListParams.pagesize).ToString()
			l_oRecordset = l_oCmdDB.Execute()

			While (Not l_oRecordset.EOF)
				Dim oPaySecJob As New PaySecJob()
				' Trailing spaces are trimmed, and this trimmed id is the one used later to query
				' DTSAFDATA.
				oPaySecJob.idjob = l_oRecordset.Fields("IDJOB").Value.ToString().TrimEnd

				' A null JOBERROR or PROVIDER becomes an empty string. JOBSTATUS and DATECREA are
				' converted with no null check.
				oPaySecJob.joberror = If(l_oRecordset.Fields("JOBERROR").Value Is DBNull.Value, "", l_oRecordset.Fields("JOBERROR").Value.ToString())
				oPaySecJob.status = CInt(l_oRecordset.Fields("JOBSTATUS").Value)
				oPaySecJob.datecrea = CType(l_oRecordset.Fields("DATECREA").Value, Date).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
				oPaySecJob.provider = If(l_oRecordset.Fields("PROVIDER").Value Is DBNull.Value, "", l_oRecordset.Fields("PROVIDER").Value.ToString())

				oListPaySecJobOk.Add(oPaySecJob)
				l_oRecordset.MoveNext()
			End While

			l_oRecordset.Close()
			l_oRecordset = Nothing

			' One grouped query runs per job on the page. nbrtrn adds up the per-status counts on
			' top of the job's initial value, and trnstatus gets one entry per ELMNTSTATUS.
			For i As Integer = 0 To (oListPaySecJobOk.Count - 1)
				l_oCmdDB.CommandText = "SELECT count(*) AS CNT, ELMNTSTATUS FROM DTSAFDATA WHERE IDJOB = '" & oListPaySecJobOk(i).idjob.Replace("'", "''") & "' GROUP BY ELMNTSTATUS "
				l_oRecordset = l_oCmdDB.Execute()
				oListPaySecJobOk.Item(i).trnstatus = New List(Of PaySecTrnStatus)

				While (Not l_oRecordset.EOF)
					Dim ostatuscount As New PaySecTrnStatus
					oListPaySecJobOk(i).nbrtrn = oListPaySecJobOk(i).nbrtrn + CType(l_oRecordset.Fields("CNT").Value, Integer)
					ostatuscount.nbrtrn = CType(l_oRecordset.Fields("CNT").Value, Integer)
					ostatuscount.status = l_oRecordset.Fields("ELMNTSTATUS").Value.ToString().TrimEnd
					oListPaySecJobOk(i).trnstatus.Add(ostatuscount)
					l_oRecordset.MoveNext()
				End While
				l_oRecordset.Close()
				l_oRecordset = Nothing
			Next

			l_oCmdDB = Nothing

			' Only reads were made, so rolling back just ends the transaction opened earlier.
			l_oCnxDB.RollbackTrans()
			l_oCnxDB.Close()
			l_oCnxDB = Nothing

		Catch ex As Exception
			' Objects already set to Nothing above reach FreeDbContext as Nothing.
			FreeDbContext(l_oRecordset, l_oCmdDB, l_oCnxDB, l_iTransLevel)

			' The stack trace is appended inside an HTML comment only while WriteStackTrace is
			' false. Setting the flag means later errors carry just the message.
			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[17012]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				RaiseComException("[17012]" & ex.Message)
			End If

		Finally
			l_sSql = Nothing
		End Try
		Return oListPaySecJobOk
	End Function

#End Region


End Class

Imports System.Text
Imports ADODB
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Partial Public Class ImplRTRANSACTIONS
    Inherits BASE


    ''' <summary>
    ''' Annule une ligne d'increment
    ''' </summary>
	Public Sub ImplAnnulInc(ByRef p_oValues As REQUESTDATA)
		Dim l_oSQL As New StringBuilder("", 1024)
		Dim sNB_REF As String = ""
		Dim sNB_REF_RMV As String = ""
		Dim sNB_REF_ALL As String = ""
		Dim sNB_REF_RQ As String = ""
		Dim sQryUpd As New StringBuilder("", 2048)
		Dim asIDTRSVIR() As String = Nothing
		Dim oSDCN As New ADODB.Connection
		Dim oSDCM As New ADODB.Command
		Dim i, ipos As Integer
		Dim iTransCount As Integer = 0
		Dim sPage As String = Nothing

		Try
			InitCommand(oSDCM, True)

			oSDCN.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			oSDCN.Open(Dsn_Fi)
			InitConnection(oSDCN)

			oSDCM.ActiveConnection = oSDCN

			If Not p_oValues.Item("page") Is Nothing Then
				sPage = p_oValues.Item("page").ToString()
			End If
			If Not p_oValues.Item("NB_REF") Is Nothing Then
				sNB_REF = p_oValues.Item("NB_REF").ToString()
			End If

			If Not p_oValues.Item("NB_REF_RMV") Is Nothing Then
				sNB_REF_RMV = p_oValues.Item("NB_REF_RMV").ToString()
			End If

			If Not p_oValues.Item("NB_REF_ALL") Is Nothing Then
				sNB_REF_ALL = p_oValues.Item("NB_REF_ALL").ToString()
			End If

			If Not p_oValues.Item("NB_REF_RQ") Is Nothing Then
				sNB_REF_RQ = Base64ToTxt(p_oValues.Item("NB_REF_RQ").ToString())
			End If

			goAsyncMode(sNB_REF_ALL, sNB_REF_RQ, sNB_REF_RMV, sNB_REF, sQryUpd, asIDTRSVIR, oSDCM, "VIR", "VIR.IDTRSVIR", "", False)

			iTransCount = oSDCN.BeginTrans()

			If String.Compare(sNB_REF_ALL, "ALL") = 0 Then
				If Not String.IsNullOrEmpty(sNB_REF_RQ) Then
					l_oSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,13,{fn now()},'")
					l_oSQL.Append(Replace(User_Name, "'", "''"))
					l_oSQL.Append("',N'")
					l_oSQL.Append(FullUser_Name.Replace("'", "''"))
					l_oSQL.Append("',9 FROM VIR ")
					l_oSQL.Append(" WHERE VIR.IDTRSVIR in (")
					l_oSQL.Append(sNB_REF_RQ)
					l_oSQL.Append(") AND VIR.VPNAME = '")
					l_oSQL.Append(Replace(Entity_Name, "'", "''"))

					l_oSQL.Append("' ")

					If sQryUpd.Length Then
						l_oSQL.Append(" and VIR.IDTRSVIR not in (")

						If String.Compare(sPage, "retraitincfile") = 0 Then
							l_oSQL.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf String.Compare(sPage, "retraitincrm") = 0 Then
							l_oSQL.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf (String.Compare(sPage, "retraitinctrs") = 0 OrElse String.Compare(sPage, "listinc") = 0) Then
							l_oSQL.Append(sQryUpd.ToString())
						End If
						l_oSQL.Append(")")

					End If

					oSDCM.CommandText = l_oSQL.ToString()

					l_oSQL.Remove(0, l_oSQL.Length)

					oSDCM.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

					l_oSQL.Append("UPDATE VIR SET STATUS = 13, STATUS_VUNAME = '")
					l_oSQL.Append(Replace(User_Name, "'", "''"))
					l_oSQL.Append("',STATUS_FULLVUNAME = N'")
					l_oSQL.Append(FullUser_Name.Replace("'", "''"))
					l_oSQL.Append("'")
					l_oSQL.Append(" WHERE VIR.IDTRSVIR in (")
					l_oSQL.Append(sNB_REF_RQ)
					l_oSQL.Append(") AND VIR.VPNAME = '")
					l_oSQL.Append(Replace(Entity_Name, "'", "''"))

					l_oSQL.Append("' ")

					If sQryUpd.Length Then
						l_oSQL.Append(" and VIR.IDTRSVIR not in (")

						If String.Compare(sPage, "retraitincfile") = 0 Then
							l_oSQL.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf String.Compare(sPage, "retraitincrm") = 0 Then
							l_oSQL.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf (String.Compare(sPage, "retraitinctrs") = 0 OrElse String.Compare(sPage, "listinc") = 0) Then
							l_oSQL.Append(sQryUpd.ToString())
						End If
						l_oSQL.Append(")")

					End If

					oSDCM.CommandText = l_oSQL.ToString()

					l_oSQL.Remove(0, l_oSQL.Length)

					oSDCM.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
				End If
			Else

				For i = 1 To asIDTRSVIR.GetLength(0) - 1

					ipos = asIDTRSVIR(i).IndexOf("="c)
					If (sQryUpd.Length = 0) Then
						sQryUpd.Append(asIDTRSVIR(i).Substring(ipos + 1, asIDTRSVIR(i).Length - 1 - ipos))
					Else
						sQryUpd.Append(",")
						sQryUpd.Append(asIDTRSVIR(i).Substring(ipos + 1, asIDTRSVIR(i).Length - 1 - ipos))
					End If
					If (sQryUpd.Length > 2500 Or i = asIDTRSVIR.GetLength(0) - 1) Then

						l_oSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,13,{fn now()},'")
						l_oSQL.Append(Replace(User_Name, "'", "''"))
						l_oSQL.Append("',N'")
						l_oSQL.Append(FullUser_Name.Replace("'", "''"))
						l_oSQL.Append("',9 FROM VIR ")
						l_oSQL.Append(" WHERE VIR.IDTRSVIR in (")
						If String.Compare(sPage, "retraitincfile") = 0 Then
							l_oSQL.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf String.Compare(sPage, "retraitincrm") = 0 Then
							l_oSQL.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf (String.Compare(sPage, "retraitinctrs") = 0 OrElse String.Compare(sPage, "listinc") = 0) Then
							l_oSQL.Append(sQryUpd.ToString())
						End If
						l_oSQL.Append(") AND VIR.VPNAME = '")
						l_oSQL.Append(Replace(Entity_Name, "'", "''"))
						l_oSQL.Append("' ")
						oSDCM.CommandText = l_oSQL.ToString()

						l_oSQL.Remove(0, l_oSQL.Length)

						oSDCM.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

						l_oSQL.Append("UPDATE VIR SET STATUS = 13, STATUS_VUNAME = '")
						l_oSQL.Append(Replace(User_Name, "'", "''"))
						l_oSQL.Append("',STATUS_FULLVUNAME = N'")
						l_oSQL.Append(FullUser_Name.Replace("'", "''"))
						l_oSQL.Append("'")
						l_oSQL.Append(" WHERE VIR.IDTRSVIR in (")
						If String.Compare(sPage, "retraitincfile") = 0 Then
							l_oSQL.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE PAYCORRID.IDFIC in (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf String.Compare(sPage, "retraitincrm") = 0 Then
							l_oSQL.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND REMISE.IDREMISE IN (")
							l_oSQL.Append(sQryUpd.ToString())
							l_oSQL.Append(")")
						ElseIf (String.Compare(sPage, "retraitinctrs") = 0 OrElse String.Compare(sPage, "listinc") = 0) Then
							l_oSQL.Append(sQryUpd.ToString())
						End If
						l_oSQL.Append(") AND VIR.VPNAME = '")
						l_oSQL.Append(Replace(Entity_Name, "'", "''"))
						l_oSQL.Append("' ")
						oSDCM.CommandText = l_oSQL.ToString()

						l_oSQL.Remove(0, l_oSQL.Length)

						oSDCM.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

						sQryUpd.Remove(0, sQryUpd.Length)
					End If
				Next
			End If
			oSDCN.CommitTrans()
			oSDCM = Nothing
			oSDCN.Close()
			oSDCN = Nothing


		Catch ex As Exception
			Dim RSCLOSE As ADODB.Recordset = Nothing
			FreeDbContext(RSCLOSE, oSDCM, oSDCN, iTransCount)

			If Not WriteStackTrace Then
				WriteStackTrace = True
				RaiseComException("[30520]" + ex.Message + "<!--" + ex.StackTrace + "-->")
			Else
				RaiseComException("[30520]" + ex.Message)
			End If
		Finally
			l_oSQL = Nothing
			sQryUpd = Nothing
			sPage = Nothing
			sNB_REF = Nothing
			sNB_REF_RMV = Nothing
			sNB_REF_ALL = Nothing
			sNB_REF_RQ = Nothing
		End Try

	End Sub

End Class

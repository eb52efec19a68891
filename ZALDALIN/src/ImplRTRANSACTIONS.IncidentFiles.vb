Imports System.Text

Public Class ImplRTRANSACTIONS
	Inherits ZALDALIN.BASE

	''' ============================================================================================================
	''' <summary>
	''' il faut ramener la signalisation n°1 pour un correspondant
	''' i.e il faut verifier si le signalinc est à 0 alors uniquement ceux qui sont signalés(INC) par défaut.
	''' A qu ce moment tous dans signalétique
	''' Réception signalétique : 0
	''' Réception signalétique + signalés INC : 1
	''' </summary>
	Public Function ImplLstIncFile(ByVal p_strType As String, ByVal p_strWhereRight As String, ByVal p_strWhereFile As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
		Dim l_sbXmlOut As New StringBuilder("", 4096)
		Dim l_sbFromCount As New StringBuilder("", 1024)
		Dim l_sbFrom As New StringBuilder("", 1024)
		Dim l_strStInc As String = "2002"
		Dim l_sbWhere As New StringBuilder("", 1024)
		Dim l_oCn As New ADODB.Connection
		Dim l_oCmd As New ADODB.Command
		Dim l_oRs As ADODB.Recordset = Nothing
		Dim l_vGetRows As System.Array
		Dim l_intLP1 As Integer
		Dim l_sbNbRefRq As New StringBuilder("", 256)
		ImplLstIncFile = ""

		Try
			Call InitCommand(l_oCmd, True)
			l_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_oCn.Open(Dsn_Fi)
			Call InitConnection(l_oCn)
			l_oCmd.ActiveConnection = l_oCn


			If String.Compare(p_strType, "1006") = 0 Then

				l_sbFrom.Append("SELECT SIGNALINC FROM GESTION_REGLE WHERE VPNAME = '")
				l_sbFrom.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbFrom.Append("'")
				l_oCmd.CommandText = l_sbFrom.ToString
				l_sbFrom.Remove(0, l_sbFrom.Length)

				l_oRs = l_oCmd.Execute
				If Not l_oRs.EOF Then
					If CType(l_oRs.Fields("SIGNALINC").Value, Int32) = 0 Then
						l_strStInc = "8"
					End If
				End If
				l_oRs.Close()
				l_oRs = Nothing

				l_sbWhere.Append(" PAYCORRID.IDTRSVIR IN (select VIR.IDTRSVIR from CAT_TRANS_PAY,CPTE,VIR ")
				l_sbWhere.Append(p_strWhereRight)
				l_sbWhere.Append(" AND IDMANDAT IS NOT NULL AND VIR.STATUS = ")
				l_sbWhere.Append(l_strStInc)
				'14/04/2009 remplacement de VIR_TYPE=VIR_TYPE_PRL par VIR_TYPE=6
				l_sbWhere.Append(" AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
				l_sbWhere.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbWhere.Append("') ")

				l_sbFromCount.Append(" SELECT COUNT(*) AS NUMELMNT FROM (SELECT IDFIC FROM PAYCORRID WHERE ")
				l_sbFromCount.Append(l_sbWhere.ToString)
				l_sbFromCount.Append(p_strWhereFile)
				l_sbFromCount.Append(" GROUP BY IDFIC) TABFILE")

				l_sbFrom.Append(" select PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM FROM PAYCORRID,(SELECT COUNT(*) AS CNTTRS,IDFIC FROM PAYCORRID GROUP BY IDFIC) TRN, (SELECT COUNT(*) AS CNTRM,TAB.IDFIC FROM (SELECT IDREMISE,IDFIC FROM PAYCORRID GROUP BY IDREMISE,IDFIC) TAB GROUP BY TAB.IDFIC) RM WHERE ")
				l_sbFrom.Append(l_sbWhere.ToString)
				l_sbFrom.Append(p_strWhereFile)
				l_sbFrom.Append(" AND PAYCORRID.IDFIC = TRN.IDFIC AND PAYCORRID.IDFIC = RM.IDFIC GROUP BY PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM ")


			ElseIf (String.Compare(p_strType, "2006") = 0) Then
				l_sbWhere.Append(" PAYCORRID.IDTRSVIR IN (select VIR.IDTRSVIR from CAT_TRANS_PAY,CPTE,VIR ")
				l_sbWhere.Append(p_strWhereRight)
				l_sbWhere.Append(" AND IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
				l_sbWhere.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbWhere.Append("') ")


				l_sbFromCount.Append(" SELECT COUNT(*) AS NUMELMNT FROM (SELECT IDFIC FROM PAYCORRID WHERE ")
				l_sbFromCount.Append(l_sbWhere.ToString)
				l_sbFromCount.Append(p_strWhereFile)
				l_sbFromCount.Append(" GROUP BY IDFIC) TABFILE")

				l_sbFrom.Append(" select PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM, TRNINC.CNTTRSINC FROM PAYCORRID,(SELECT COUNT(*) AS CNTTRSINC,IDFIC FROM PAYCORRID WHERE ")
				l_sbFrom.Append(l_sbWhere.ToString)
				l_sbFrom.Append(p_strWhereFile)
				l_sbFrom.Append(" GROUP BY IDFIC) TRNINC,(SELECT COUNT(*) AS CNTTRS,IDFIC FROM PAYCORRID GROUP BY IDFIC) TRN, (SELECT COUNT(*) AS CNTRM,TAB.IDFIC FROM (SELECT IDREMISE,IDFIC FROM PAYCORRID GROUP BY IDREMISE,IDFIC) TAB GROUP BY TAB.IDFIC) RM WHERE ")
				l_sbFrom.Append(l_sbWhere.ToString)
				l_sbFrom.Append(p_strWhereFile)
				l_sbFrom.Append(" AND PAYCORRID.IDFIC = TRN.IDFIC AND PAYCORRID.IDFIC = RM.IDFIC AND PAYCORRID.IDFIC = TRNINC.IDFIC GROUP BY PAYCORRID.IDFIC, TRN.CNTTRS, RM.CNTRM, TRNINC.CNTTRSINC ")

			ElseIf (String.Compare(p_strType, "3006") = 0) Then

			End If

			l_sbXmlOut.Append("<values>")
			l_sbXmlOut.Append("<nb_ref><![CDATA[")
			l_sbXmlOut.Append(p_strNbRef)
			l_sbXmlOut.Append("]]></nb_ref>")
			l_sbXmlOut.Append("<nb_ref_rmv><![CDATA[")
			l_sbXmlOut.Append(p_strNbRefRmv)
			l_sbXmlOut.Append("]]></nb_ref_rmv>")
			l_sbXmlOut.Append("<nb_ref_all><![CDATA[")
			l_sbXmlOut.Append(p_NbRefAll.Trim)
			l_sbXmlOut.Append("]]></nb_ref_all>")
			l_sbXmlOut.Append("<nb_ref_rq><![CDATA[")
			l_sbNbRefRq.Append("SELECT PAYCORRID.IDTRSVIR FROM PAYCORRID WHERE ")
			l_sbNbRefRq.Append(l_sbWhere.ToString)
			l_sbNbRefRq.Append(p_strWhereFile)
			l_sbXmlOut.Append(MyBase.TxtToBase64(l_sbNbRefRq.ToString))
			l_sbXmlOut.Append("]]></nb_ref_rq>")

			l_sbXmlOut.Append("</values>")

			l_sbXmlOut.Append(MyBase.GetPagination(p_strCurrentPage, p_strPageSize, l_sbFromCount.ToString, l_oCmd, ""))
			l_oCmd.CommandText = MyBase.LimiteRow(l_sbFrom.ToString, p_strPageSize, p_strCurrentPage, "PAYCORRID.IDFIC DESC", Dsn_FiType)
			l_sbFrom.Remove(0, l_sbFrom.Length)

			l_oRs = l_oCmd.Execute
			If Not l_oRs.EOF Then
				l_vGetRows = l_oRs.GetRows
				l_oRs.Close()
				l_oRs = Nothing

				l_sbXmlOut.Append("<lstincfile>")

				For l_intLP1 = 0 To l_vGetRows.GetLength(1) - 1
					l_sbXmlOut.Append("<row>")
					l_sbXmlOut.Append("<idfic>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(0, l_intLP1).ToString)
					l_sbXmlOut.Append("</idfic>")

					l_sbXmlOut.Append("<nbtrs>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(1, l_intLP1).ToString)
					l_sbXmlOut.Append("</nbtrs>")

					l_sbXmlOut.Append("<nbrm>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(2, l_intLP1).ToString)
					l_sbXmlOut.Append("</nbrm>")

					If String.Compare(p_strType, "2006") = 0 Then
						l_sbXmlOut.Append("<nbtrsinc>")
						l_sbXmlOut.Append(l_vGetRows.GetValue(3, l_intLP1).ToString)
						l_sbXmlOut.Append("</nbtrsinc>")
					End If

					l_sbXmlOut.Append("</row>")
				Next

				l_sbXmlOut.Append("</lstincfile>")

			Else
				l_oRs = Nothing
			End If

			l_oCmd = Nothing
			l_oCn.Close()
			l_oCn = Nothing

			ImplLstIncFile = l_sbXmlOut.ToString
		Catch ex As System.Exception
			Call FreeDbContext(l_oRs, l_oCmd, l_oCn, 0)

			If WriteStackTrace = False Then
				WriteStackTrace = True
				Call RaiseComException("[30522]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				Call RaiseComException("[30522]" & ex.Message)
			End If
		Finally
			l_sbFromCount = Nothing
			l_sbFrom = Nothing
			l_sbXmlOut = Nothing
			l_sbNbRefRq = Nothing
			l_sbWhere = Nothing
			l_strStInc = Nothing
		End Try
	End Function

	''' ====================================================================================================================
	''' <summary>
	''' il faut ramener la signalisation n°1 pour un correspondant
	''' i.e il faut verifier si le signalinc est à 0 alors uniquement ceux qui sont signalés(INC) par défaut.
	''' A qu ce moment tous dans signalétique
	''' Réception signalétique : 0
	''' Réception signalétique + signalés INC : 1
	''' </summary>
	Public Function ImplLstIncRm(ByVal p_strType As String, ByVal p_strWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String
		Dim l_sbXmlOut As New StringBuilder("", 4096)
		Dim l_sbFromCount As New StringBuilder("", 1024)
		Dim l_sbFrom As New StringBuilder("", 1024)
		Dim l_sbWhere As New StringBuilder("", 1024)
		Dim l_strStInc As String = "2002"
		Dim l_oCn As New ADODB.Connection
		Dim l_oCmd As New ADODB.Command
		Dim l_oRs As ADODB.Recordset = Nothing
		Dim l_vGetRows As System.Array
		Dim l_intLP1 As Integer
		Dim l_strDate As String
		Dim l_sbNbRefRq As New StringBuilder("", 256)
		ImplLstIncRm = ""

		Try
			Call InitCommand(l_oCmd, True)
			l_oCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
			l_oCn.Open(Dsn_Fi)
			Call InitConnection(l_oCn)
			l_oCmd.ActiveConnection = l_oCn

			If String.Compare(p_strType, "1006") = 0 Then
				l_sbFrom.Append("SELECT SIGNALINC FROM GESTION_REGLE WHERE VPNAME = '")
				l_sbFrom.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbFrom.Append("'")
				l_oCmd.CommandText = l_sbFrom.ToString
				l_sbFrom.Remove(0, l_sbFrom.Length)

				l_oRs = l_oCmd.Execute
				If Not l_oRs.EOF Then
					If CType(l_oRs.Fields("SIGNALINC").Value, Int32) = 0 Then
						l_strStInc = "8"
					End If
				End If
				l_oRs.Close()
				l_oRs = Nothing

				l_sbWhere.Append(" REMISE.IDREMISE IN (select VIR.IDREMISE from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
				l_sbWhere.Append(p_strWhere)
				l_sbWhere.Append(" AND REMISE.IDREMISE = VIR.IDREMISE AND IDMANDAT IS NOT NULL AND VIR.STATUS = ")
				l_sbWhere.Append(l_strStInc)
				l_sbWhere.Append(" AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
				l_sbWhere.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbWhere.Append("' GROUP BY VIR.IDREMISE) ")
				l_sbFromCount.Append(" select count(*) AS NUMELMNT from REMISE WHERE ")
				l_sbFromCount.Append(l_sbWhere.ToString)

				l_sbFrom.Append(" select REMISE.IDREMISE,REMISE.LIB_REMISE,REMISE.REC_DATE,REMISE.STATUS,TRS.CNT")
				l_sbFrom.Append(" from REMISE, (SELECT COUNT(*) AS CNT,IDREMISE FROM VIR WHERE IDMANDAT IS NOT NULL AND VIR_TYPE = 6 AND VPNAME = '")
				l_sbFrom.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbFrom.Append("' GROUP BY VIR.IDREMISE) TRS WHERE ")
				l_sbFrom.Append(l_sbWhere.ToString)
				l_sbFrom.Append(" AND TRS.IDREMISE = REMISE.IDREMISE ")

			ElseIf (String.Compare(p_strType, "2006") = 0) Then
				l_sbWhere.Append(" REMISE.IDREMISE IN (select VIR.IDREMISE from CAT_TRANS_PAY,CPTE,REMISE,VIR ")
				l_sbWhere.Append(p_strWhere)
				l_sbWhere.Append(" AND REMISE.IDREMISE = VIR.IDREMISE AND IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND VIR.VIR_TYPE=6 AND VIR.VPNAME='")
				l_sbWhere.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbWhere.Append("' GROUP BY VIR.IDREMISE) ")
				l_sbFromCount.Append(" select count(*) AS NUMELMNT from REMISE WHERE ")
				l_sbFromCount.Append(l_sbWhere.ToString)

				l_sbFrom.Append(" select REMISE.IDREMISE,REMISE.LIB_REMISE,REMISE.REC_DATE,REMISE.STATUS,TRS.CNT,TRSINC.CNTINC")
				l_sbFrom.Append(" from REMISE, (SELECT COUNT(*) AS CNTINC,VIR.IDREMISE FROM VIR WHERE IDMANDAT IS NOT NULL AND VIR.STATUS >= 20001 AND VIR.STATUS <= 20007 AND VIR_TYPE = 6 AND VPNAME = '")
				l_sbFrom.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbFrom.Append("' GROUP BY VIR.IDREMISE) TRSINC, (SELECT COUNT(*) AS CNT,VIR.IDREMISE FROM VIR WHERE IDMANDAT IS NOT NULL AND VIR_TYPE = 6 AND VPNAME = '")
				l_sbFrom.Append(Replace(Me.Entity_Name, "'", "''"))
				l_sbFrom.Append("' GROUP BY VIR.IDREMISE) TRS WHERE ")
				l_sbFrom.Append(l_sbWhere.ToString)
				l_sbFrom.Append(" AND REMISE.IDREMISE = TRS.IDREMISE")
				l_sbFrom.Append(" AND REMISE.IDREMISE = TRSINC.IDREMISE")

			ElseIf (String.Compare(p_strType, "3006") = 0) Then

			End If

			l_sbXmlOut.Append("<values>")
			l_sbXmlOut.Append("<nb_ref><![CDATA[")
			l_sbXmlOut.Append(p_strNbRef)
			l_sbXmlOut.Append("]]></nb_ref>")
			l_sbXmlOut.Append("<nb_ref_rmv><![CDATA[")
			l_sbXmlOut.Append(p_strNbRefRmv)
			l_sbXmlOut.Append("]]></nb_ref_rmv>")
			l_sbXmlOut.Append("<nb_ref_all><![CDATA[")
			l_sbXmlOut.Append(p_NbRefAll.Trim)
			l_sbXmlOut.Append("]]></nb_ref_all>")
			l_sbXmlOut.Append("<nb_ref_rq><![CDATA[")
			l_sbNbRefRq.Append("SELECT VIR.IDTRSVIR FROM VIR,REMISE WHERE VIR.IDREMISE = REMISE.IDREMISE AND ")
			l_sbNbRefRq.Append(l_sbWhere.ToString)
			l_sbXmlOut.Append(MyBase.TxtToBase64(l_sbNbRefRq.ToString))
			l_sbXmlOut.Append("]]></nb_ref_rq>")
			l_sbXmlOut.Append("</values>")

			l_sbXmlOut.Append(MyBase.GetPagination(p_strCurrentPage, p_strPageSize, l_sbFromCount.ToString, l_oCmd, ""))
			l_oCmd.CommandText = MyBase.LimiteRow(l_sbFrom.ToString, p_strPageSize, p_strCurrentPage, "REMISE.IDREMISE DESC", Dsn_FiType)
			l_sbFrom.Remove(0, l_sbFrom.Length)

			l_oRs = l_oCmd.Execute
			If Not l_oRs.EOF Then
				l_vGetRows = l_oRs.GetRows
				l_oRs.Close()
				l_oRs = Nothing

				l_sbXmlOut.Append("<lstincrm>")

				For l_intLP1 = 0 To l_vGetRows.GetLength(1) - 1
					l_sbXmlOut.Append("<row>")
					l_sbXmlOut.Append("<idremise>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(0, l_intLP1).ToString)
					l_sbXmlOut.Append("</idremise>")

					l_sbXmlOut.Append("<label><![CDATA[")
					l_sbXmlOut.Append(l_vGetRows.GetValue(1, l_intLP1).ToString)
					l_sbXmlOut.Append("]]></label>")

					If GetThreadLocale() = 1033 Then
						l_strDate = CType(l_vGetRows.GetValue(2, l_intLP1), Date).ToString("MM/dd/yyyy")
					Else
						l_strDate = CType(l_vGetRows.GetValue(2, l_intLP1), Date).ToString("dd/MM/yyyy")
					End If
					l_sbXmlOut.Append("<daterec>")
					l_sbXmlOut.Append(l_strDate)
					l_sbXmlOut.Append("</daterec>")

					l_sbXmlOut.Append("<status>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(3, l_intLP1).ToString)
					l_sbXmlOut.Append("</status>")

					l_sbXmlOut.Append("<nbtrs>")
					l_sbXmlOut.Append(l_vGetRows.GetValue(4, l_intLP1).ToString)
					l_sbXmlOut.Append("</nbtrs>")

					If String.Compare(p_strType, "2006") = 0 Then
						l_sbXmlOut.Append("<nbtrsinc>")
						l_sbXmlOut.Append(l_vGetRows.GetValue(5, l_intLP1).ToString)
						l_sbXmlOut.Append("</nbtrsinc>")
					End If

					l_sbXmlOut.Append("</row>")
				Next

				l_sbXmlOut.Append("</lstincrm>")
			Else
				l_oRs = Nothing
			End If

			l_oCmd = Nothing
			l_oCn.Close()
			l_oCn = Nothing

			ImplLstIncRm = l_sbXmlOut.ToString
		Catch ex As System.Exception
			Call FreeDbContext(l_oRs, l_oCmd, l_oCn, 0)

			If WriteStackTrace = False Then
				WriteStackTrace = True
				Call RaiseComException("[30523]" & ex.Message & "<!--" & ex.StackTrace & "-->")
			Else
				Call RaiseComException("[30523]" & ex.Message)
			End If
		Finally
			l_sbFromCount = Nothing
			l_sbFrom = Nothing
			l_sbXmlOut = Nothing
			l_sbNbRefRq = Nothing
			l_sbWhere = Nothing
			l_strDate = Nothing
		End Try
	End Function

End Class

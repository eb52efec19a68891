Imports ADODB
Imports System.Xml.XPath
Imports DTSCOMMONPAY.MANAGEFILE
Imports System.Globalization

Partial Public Class ImplMANAGEFILE
    Inherits BASE

#Region "DB Requests"


    Public Sub ParentList(ByRef p_iCount As Integer, ByRef p_oListParentFile As List(Of ParentFile), p_oParentFileParams As ParentFileParams)


        Dim cn As New ADODB.Connection
        Dim cmd As New ADODB.Command
        Dim rs As New ADODB.Recordset
        Dim sWhere As String = "WHERE DTSAFBANKFILE.FILE_ID_CHILDOF IS NULL AND DTSAFBANKFILE.FILE_ID = DTSAFPROC_EXEC.FILE_ID AND DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSAFBANKFILE.STATUS >= 10 AND DTSAFBANKFILE.STATUS <= 24"
        Dim sOrderBy As String = ""
        Dim sSelect As String = ""
        Dim sSQL As String = ""
        Dim sFmtType As String = ""
        Try
            cn.CursorLocation = CursorLocationEnum.adUseClient

            cn.Open(Dsn_Fi)

            cmd.ActiveConnection = cn

            Dim sSortOrder As String = ""
            If p_oParentFileParams.sortOrder IsNot Nothing AndAlso (p_oParentFileParams.sortOrder.Trim.ToUpper = "ASC" OrElse p_oParentFileParams.sortOrder.Trim.ToUpper = "DESC") Then
                sSortOrder = p_oParentFileParams.sortOrder.Trim
            End If

            If p_oParentFileParams.sortedColumn = "ID" Then
                sOrderBy = "DTSAFBANKFILE.FILE_ID " & sSortOrder
            ElseIf p_oParentFileParams.sortedColumn = "LABEL" Then
                sOrderBy = "DTSPAYWORKFLOW.LABEL " & sSortOrder
            ElseIf p_oParentFileParams.sortedColumn = "NBRTRN" Then
                sOrderBy = "(SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) " & sSortOrder
            ElseIf p_oParentFileParams.sortedColumn = "AFANO" Then
                sOrderBy = "(SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID AND DTSAFBANKFILECP.AFANOID <> 0) " & sSortOrder
            ElseIf p_oParentFileParams.sortedColumn = "STATUS" Then
                sOrderBy = "DTSAFBANKFILE.STATUS " & sSortOrder
            ElseIf p_oParentFileParams.sortedColumn = "DATEEXEC" Then
                sOrderBy = "(SELECT MIN(DTSAFBANKFILECP.CTL_EXEC_DATE) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) " & sSortOrder
            Else
                sOrderBy = "DTSAFBANKFILE.DATECREA " & sSortOrder
            End If

            If p_oParentFileParams.filter IsNot Nothing Then
                'Si filtre chaine
                If p_oParentFileParams.filter.where IsNot Nothing Then
                    sWhere = sWhere & p_oParentFileParams.filter.where
                End If

                If p_oParentFileParams.filter.searchstatus IsNot Nothing Then
                    sWhere = sWhere & String.Format(" AND DTSAFBANKFILE.STATUS = {0}", SqlNumber(p_oParentFileParams.filter.searchstatus))
                End If


                If p_oParentFileParams.filter.searchfileano IsNot Nothing Then
                    If p_oParentFileParams.filter.searchfileano = "1" Then
                        sWhere = sWhere & " AND EXISTS (SELECT DTSAFBANKFILECP.AFANOID FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.AFANOID > 0 AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AND DTSAFPROC_EXEC.CTRLAF = 1"
                    ElseIf p_oParentFileParams.filter.searchfileano = "2" Then
                        sWhere = sWhere & " AND DTSAFPROC_EXEC.CTRLAF = 0"
                    Else
                        sWhere = sWhere & " AND NOT EXISTS (SELECT DTSAFBANKFILECP.AFANOID FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.AFANOID > 0 AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AND EXISTS (SELECT DTSAFBANKFILECP.AFANOID FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.AFANOID = 0 AND DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AND DTSAFPROC_EXEC.CTRLAF = 1"
                    End If

                End If

                If p_oParentFileParams.filter.searchdescription IsNot Nothing Then
                    sWhere = sWhere & String.Format(" AND DTSPAYWORKFLOW.LABEL like '%{0}%'", p_oParentFileParams.filter.searchdescription.Replace("'", "''"))
                End If


                If p_oParentFileParams.filter.searchamount1type IsNot Nothing Then
                    If p_oParentFileParams.filter.searchamount2type IsNot Nothing Then
                        sWhere = sWhere & " AND EXISTS (SELECT M1.SUMAMOUNT FROM (SELECT SUM(DTSAFBANKFILECP.CTL_MONTANT) AS SUMAMOUNT,DTSAFBANKFILECP.CTL_DEVISE FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_DEVISE) M1 WHERE M1.SUMAMOUNT " & SqlOperator(p_oParentFileParams.filter.searchamount1type) & " " & SqlNumber(p_oParentFileParams.filter.searchamount1) & " AND M1.SUMAMOUNT " & SqlOperator(p_oParentFileParams.filter.searchamount2type) & " " & SqlNumber(p_oParentFileParams.filter.searchamount2) & ")"
                    Else
                        sWhere = sWhere & " AND EXISTS (SELECT M1.SUMAMOUNT FROM (SELECT SUM(DTSAFBANKFILECP.CTL_MONTANT) AS SUMAMOUNT,DTSAFBANKFILECP.CTL_DEVISE FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_DEVISE) M1 WHERE M1.SUMAMOUNT " & SqlOperator(p_oParentFileParams.filter.searchamount1type) & " " & SqlNumber(p_oParentFileParams.filter.searchamount1) & ")"
                    End If
                End If

                If p_oParentFileParams.filter.whereCP IsNot Nothing Or p_oParentFileParams.filter.searchpayor IsNot Nothing Or p_oParentFileParams.filter.searchpaye IsNot Nothing Or p_oParentFileParams.filter.searchpayoraccount IsNot Nothing Or p_oParentFileParams.filter.searchpayeaccount IsNot Nothing Or p_oParentFileParams.filter.searchexecdatefrom IsNot Nothing Or p_oParentFileParams.filter.searchexecdateto IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchtrnamount1type IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchtrnamount2type IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchdebbic IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchtrnid IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchtrnamountcurr IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchurgent IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchmotif IsNot Nothing Or p_oParentFileParams.filter.filterTransaction.searchmotifeco IsNot Nothing Then
                    sWhere = sWhere & " AND EXISTS (SELECT DTSAFBANKFILECP.MOTIF_ECO FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID"

                    If p_oParentFileParams.filter.whereCP IsNot Nothing Then
                        sWhere = sWhere & p_oParentFileParams.filter.whereCP
                    End If

                    If p_oParentFileParams.filter.searchpayor IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.DEBTOR_NAME like '%{0}%'", p_oParentFileParams.filter.searchpayor.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.searchpaye IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CREDITOR_NAME like '%{0}%'", p_oParentFileParams.filter.searchpaye.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.searchpayoraccount IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CTL_CPTDEBIT like '%{0}%'", p_oParentFileParams.filter.searchpayoraccount.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.searchpayeaccount IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CTL_CPTCREDIT like '%{0}%'", p_oParentFileParams.filter.searchpayeaccount.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.searchexecdatefrom IsNot Nothing Then
                        sWhere = sWhere & " AND DTSAFBANKFILECP.CTL_EXEC_DATE >= {ts '" & p_oParentFileParams.filter.searchexecdatefrom.Replace("'", "''") & " 00:00:00'}"
                    End If

                    If p_oParentFileParams.filter.searchexecdateto IsNot Nothing Then
                        sWhere = sWhere & " AND DTSAFBANKFILECP.CTL_EXEC_DATE <= {ts '" & p_oParentFileParams.filter.searchexecdateto.Replace("'", "''") & " 00:00:00'}"
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchtrnamount1type IsNot Nothing Then
                        sWhere = sWhere & " AND DTSAFBANKFILECP.CTL_MONTANT " & SqlOperator(p_oParentFileParams.filter.filterTransaction.searchtrnamount1type) & " " & SqlNumber(p_oParentFileParams.filter.filterTransaction.searchtrnamount1)
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchtrnamount2type IsNot Nothing Then
                        sWhere = sWhere & " AND DTSAFBANKFILECP.CTL_MONTANT " & SqlOperator(p_oParentFileParams.filter.filterTransaction.searchtrnamount2type) & " " & SqlNumber(p_oParentFileParams.filter.filterTransaction.searchtrnamount2)
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchdebbic IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.DEBTOR_BANK_BIC like '%{0}%'", p_oParentFileParams.filter.filterTransaction.searchdebbic.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchtrnid IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CTL_REF_TRANS like '%{0}%'", p_oParentFileParams.filter.filterTransaction.searchtrnid.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchtrnamountcurr IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CTL_DEVISE = '{0}'", p_oParentFileParams.filter.filterTransaction.searchtrnamountcurr.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchurgent IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.CTL_URGENT = {0}", SqlNumber(p_oParentFileParams.filter.filterTransaction.searchurgent))
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchmotif IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND (DTSAFBANKFILECP.DEBTOR_MOTIF like '%{0}%' OR DTSAFBANKFILECP.CREDITOR_MOTIF like '%{0}%')", p_oParentFileParams.filter.filterTransaction.searchmotif.Replace("'", "''"))
                    End If

                    If p_oParentFileParams.filter.filterTransaction.searchmotifeco IsNot Nothing Then
                        sWhere = sWhere & String.Format(" AND DTSAFBANKFILECP.MOTIF_ECO like '%{0}%'", p_oParentFileParams.filter.filterTransaction.searchmotifeco.Replace("'", "''"))
                    End If

                    sWhere = sWhere & ")"

                End If

            End If

            If m_strAcctOwner <> "" Then
                sWhere = sWhere & " AND EXISTS (SELECT DTSAFBANKFILECP.LOCALACCOUNTID FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID AND DTSAFBANKFILECP.LOCALACCOUNTID IN (" & m_strAcctOwner & "))"
            End If

            sSQL = "SELECT COUNT(*) AS CNT FROM DTSAFBANKFILE, DTSPAYWORKFLOW, DTSAFPROC_EXEC " & sWhere
            cmd.CommandText = sSQL

            rs = cmd.Execute

            If Not rs.EOF Then
                p_iCount = rs.Fields("CNT").Value
            End If

            rs.Close()
            rs = Nothing

            Dim objNodeList As XPathNodeIterator = m_objNavPrepaMapping.Select("/FORMATS/FORMAT[@TYPE = 'PRELEVEMENT']")
            Dim sFmt = ""
            If objNodeList IsNot Nothing Then

                While objNodeList.MoveNext()
                    If sFmt = "" Then
                        sFmt = "'" & objNodeList.Current.GetAttribute("NAME", "") & "'"
                    Else
                        sFmt = sFmt & ",'" & objNodeList.Current.GetAttribute("NAME", "") & "'"
                    End If
                End While
            End If

            If Dsn_FiType = eDSN_Fi.SqlServer Then

                sSelect = "SELECT ROW_NUMBER() OVER(ORDER BY " & sOrderBy & ") SQLROWNUM,DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.DATECREA,DTSAFBANKFILE.STATUS,DTSAFBANKFILE.STATUS_CAUSE,DTSPAYWORKFLOW.LABEL,DTSAFPROC_EXEC.CTRLAF,DTSAFBANKFILE.FMTFORMAT,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID AND DTSAFBANKFILECP.AFANOID <> 0) AS NBRANO,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS NVARCHAR) FROM (SELECT DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.DEBTOR_NAME) T) ELSE (STUFF((SELECT N'$sep$' + DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.DEBTOR_NAME FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 5, '')) END AS PAYORLST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS NVARCHAR) FROM (SELECT DTSAFBANKFILECP.CTL_CPTDEBIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT) T) ELSE (STUFF((SELECT N'$sep$' + LTRIM(DTSAFBANKFILECP.CTL_CPTDEBIT) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT FOR XML PATH('')), 1, 5, '')) END AS CPTEPAYORLST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT NOT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS NVARCHAR) FROM (SELECT DTSAFBANKFILECP.CREDITOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CREDITOR_NAME) T) ELSE (STUFF((SELECT N'$sep$' + DTSAFBANKFILECP.CREDITOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CREDITOR_NAME FOR XML PATH(''), TYPE).value('.', 'NVARCHAR(MAX)'), 1, 5, '')) END AS PAYELST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT NOT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS NVARCHAR) FROM (SELECT DTSAFBANKFILECP.CTL_CPTCREDIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTCREDIT) T) ELSE (STUFF((SELECT N'$sep$' + LTRIM(DTSAFBANKFILECP.CTL_CPTCREDIT) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTCREDIT FOR XML PATH('')), 1, 5, '')) END AS CPTEPAYELST,
                       (STUFF((SELECT N'$sep$' + CONVERT(NVARCHAR(8),DTSAFBANKFILECP.CTL_EXEC_DATE,112) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_EXEC_DATE FOR XML PATH('')), 1, 5, '')) AS EXECDATELST,
                       (STUFF((SELECT N'$sep$' + CAST(SUM(DTSAFBANKFILECP.CTL_MONTANT)  AS nvarchar) + ' ' + DTSAFBANKFILECP.CTL_DEVISE FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_DEVISE FOR XML PATH('')), 1, 5, '')) AS AMOUNTLST,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AS NBRTRN,
                       DTSAFBANKFILE.ORIPOST,DTSAFBANKFILE.EXTREFPOST
                       FROM DTSAFBANKFILE, DTSPAYWORKFLOW, DTSAFPROC_EXEC " & sWhere
            Else

                sSelect = "SELECT ROW_NUMBER() OVER(ORDER BY " & sOrderBy & ") SQLROWNUM,DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.DATECREA,DTSAFBANKFILE.STATUS,DTSAFBANKFILE.STATUS_CAUSE,DTSPAYWORKFLOW.LABEL,DTSAFPROC_EXEC.CTRLAF,DTSAFBANKFILE.FMTFORMAT,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID And DTSAFBANKFILECP.AFANOID <> 0) AS NBRANO,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS VARCHAR2(20)) FROM (SELECT DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.DEBTOR_NAME) T) ELSE (SELECT LISTAGG(TAB1.DEBTOR_NAME,N'$sep$') FROM (SELECT DTSAFBANKFILECP.DEBTOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.DEBTOR_NAME) TAB1) END AS PAYORLST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS VARCHAR2(20)) FROM (SELECT DTSAFBANKFILECP.CTL_CPTDEBIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT) T) ELSE (SELECT LISTAGG(TAB2.CTL_CPTDEBIT,N'$sep$') FROM (SELECT LTRIM(DTSAFBANKFILECP.CTL_CPTDEBIT) AS CTL_CPTDEBIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTDEBIT) TAB2) END AS CPTEPAYORLST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT NOT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS VARCHAR2(20)) FROM (SELECT DTSAFBANKFILECP.CREDITOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CREDITOR_NAME) T) ELSE (SELECT LISTAGG(TAB3.CREDITOR_NAME,N'$sep$') FROM (SELECT DTSAFBANKFILECP.CREDITOR_NAME FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CREDITOR_NAME) TAB3) END AS PAYELST,
                       CASE WHEN DTSAFBANKFILE.FMTFORMAT NOT IN (" & sFmt & ") THEN (SELECT CAST(COUNT(*) AS VARCHAR2(20)) FROM (SELECT DTSAFBANKFILECP.CTL_CPTCREDIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTCREDIT) T) ELSE (SELECT LISTAGG(TAB4.CTL_CPTCREDIT,N'$sep$') FROM (SELECT LTRIM(DTSAFBANKFILECP.CTL_CPTCREDIT) AS CTL_CPTCREDIT FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_CPTCREDIT) TAB4) END AS CPTEPAYELST,
                       (SELECT LISTAGG(TAB3.CTL_EXEC_DATE,N'$sep$') FROM (SELECT to_char(DTSAFBANKFILECP.CTL_EXEC_DATE,'YYYYMMDD') AS CTL_EXEC_DATE FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_EXEC_DATE) TAB3) AS EXECDATELST,
                       (SELECT LISTAGG(TAB4.AMOUNTCUR,N'$sep$') FROM (SELECT CAST(SUM(DTSAFBANKFILECP.CTL_MONTANT) AS nvarchar2(25)) || ' ' || DTSAFBANKFILECP.CTL_DEVISE AS AMOUNTCUR FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID GROUP BY DTSAFBANKFILECP.CTL_DEVISE) TAB4) AS AMOUNTLST,
                       (SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AS NBRTRN,
                       DTSAFBANKFILE.ORIPOST,DTSAFBANKFILE.EXTREFPOST
                       From DTSAFBANKFILE, DTSPAYWORKFLOW, DTSAFPROC_EXEC " & sWhere

            End If

            cmd.CommandText = "SELECT * FROM (" & sSelect & ") TAB WHERE TAB.SQLROWNUM BETWEEN " & ((p_oParentFileParams.currentPage - 1) * p_oParentFileParams.pageSize + 1).ToString & " AND " & (p_oParentFileParams.currentPage * p_oParentFileParams.pageSize).ToString & " ORDER BY TAB.SQLROWNUM"

            rs = cmd.Execute

            Do While Not rs.EOF

                Dim oParentFile As New ParentFile
                oParentFile.fileid = rs.Fields("FILE_ID").Value.ToString.TrimEnd
                oParentFile.datecrea = CDate(rs.Fields("DATECREA").Value).ToString("yyyy/MM/dd HH:mm:ss", CultureInfo.InvariantCulture)
                oParentFile.status = rs.Fields("STATUS").Value
                oParentFile.status_cause = If(rs.Fields("STATUS_CAUSE").Value Is DBNull.Value, "", rs.Fields("STATUS_CAUSE").Value.ToString)
                oParentFile.label = rs.Fields("LABEL").Value.ToString
                oParentFile.ctrlaf = rs.Fields("CTRLAF").Value
                oParentFile.nbrano = rs.Fields("NBRANO").Value

                oParentFile.execdatelst = New List(Of String)

                If rs.Fields("EXECDATELST").Value IsNot DBNull.Value Then
                    Dim aExecDate As String() = rs.Fields("EXECDATELST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For i = 0 To aExecDate.Length - 1
                        oParentFile.execdatelst.Add(aExecDate(i))
                    Next
                End If

                oParentFile.amountlst = New List(Of String)
                If rs.Fields("AMOUNTLST").Value IsNot DBNull.Value Then
                    Dim aAmount As String() = rs.Fields("AMOUNTLST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                    For i = 0 To aAmount.Length - 1
                        oParentFile.amountlst.Add(aAmount(i))
                    Next
                End If

                oParentFile.nbrtrn = rs.Fields("NBRTRN").Value
                oParentFile.format = rs.Fields("FMTFORMAT").Value.ToString
                sFmtType = ""
                Dim objFormatNode As XPathNavigator = m_objNavPrepaMapping.SelectSingleNode("/FORMATS/FORMAT[@NAME = '" & oParentFile.format & "']/@TYPE")
                If objFormatNode IsNot Nothing Then
                    sFmtType = objFormatNode.Value.ToString
                End If

                If sFmtType <> "PRELEVEMENT" Then

                    oParentFile.payorlst = New List(Of String)
                    If rs.Fields("PAYORLST").Value IsNot DBNull.Value Then
                        Dim aPayor As String() = rs.Fields("PAYORLST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                        For i = 0 To aPayor.Length - 1
                            oParentFile.payorlst.Add(aPayor(i))
                        Next
                    End If

                    oParentFile.cptepayorlst = New List(Of String)
                    If rs.Fields("CPTEPAYORLST").Value IsNot DBNull.Value Then
                        Dim aCptePayor As String() = rs.Fields("CPTEPAYORLST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                        For i = 0 To aCptePayor.Length - 1
                            oParentFile.cptepayorlst.Add(aCptePayor(i))
                        Next
                    End If

                    oParentFile.payecount = rs.Fields("PAYELST").Value
                    oParentFile.cptepayecount = rs.Fields("CPTEPAYELST").Value

                Else

                    oParentFile.payelst = New List(Of String)
                    If rs.Fields("PAYELST").Value IsNot DBNull.Value Then
                        Dim aPaye As String() = rs.Fields("PAYELST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                        For i = 0 To aPaye.Length - 1
                            oParentFile.payelst.Add(aPaye(i))
                        Next
                    End If

                    oParentFile.cptepayelst = New List(Of String)
                    If rs.Fields("CPTEPAYELST").Value IsNot DBNull.Value Then
                        Dim aCptePaye As String() = rs.Fields("CPTEPAYELST").Value.ToString.Split(New String() {"$sep$"}, StringSplitOptions.None)
                        For i = 0 To aCptePaye.Length - 1
                            oParentFile.cptepayelst.Add(aCptePaye(i))
                        Next
                    End If

                    oParentFile.payorcount = rs.Fields("PAYORLST").Value
                    oParentFile.cptepayorcount = rs.Fields("CPTEPAYORLST").Value

                End If

                oParentFile.oriext = rs.Fields("ORIPOST").Value.ToString
                oParentFile.refext = If(rs.Fields("EXTREFPOST").Value Is DBNull.Value, "", rs.Fields("EXTREFPOST").Value.ToString)

                p_oListParentFile.Add(oParentFile)

                rs.MoveNext()

            Loop

            rs.Close()
            rs = Nothing
            cmd = Nothing

            cn.Close()
            cn = Nothing

        Catch ex As Exception
            FreeDbContext(rs, cmd, cn, 0)
            Throw ex
        End Try


    End Sub

    Private Shared Function SqlNumber(ByVal p_sValue As String) As String
        Dim dValue As Decimal
        If Decimal.TryParse(p_sValue, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite, CultureInfo.InvariantCulture, dValue) Then
            Return dValue.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Shared Function SqlOperator(ByVal p_sValue As String) As String
        Select Case If(p_sValue, "").Trim
            Case "=", "<", ">", "<=", ">=", "<>"
                Return p_sValue.Trim
        End Select
        Return "="
    End Function

#End Region

End Class

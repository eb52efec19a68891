Imports System.Text
Imports ADODB
Imports DTSCOMMONPAY
Imports System.Collections

''' <summary>
''' Connection settings (Dsn_Fi, Dsn_FiType, Dsn_App), user identity (User_Name, FullUser_Name,
''' Entity_Name) and helpers such as InitCommand, goAsyncMode, FreeDbContext and RaiseComException
''' are used unqualified and are not declared in this class. Most SQL text below branches on
''' Dsn_FiType: type 2 uses SYSDATE arithmetic and puts the VIR alias in the table name, type 3 uses
''' TIMESTAMPADD, and any other value uses DATEADD with an UPDATE ... FROM alias.
''' </summary>
Public Class ImplCHANGE
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Runs p_strSQL, which must return IDTRSVIR, REFERENCE, AMOUNT and CURRENCY_AMOUNT in that
    ''' column order. For each row it inserts a status-13 history row and appends an &lt;item&gt;
    ''' inside one &lt;annu&gt; element of p_strXml. The inserts go through the caller's command, so
    ''' they are part of the caller's open transaction and leave that command's CommandText set to
    ''' the last insert.
    ''' </summary>
    Private Sub m_AnnuInsertStatusVir(ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, _
                                      ByRef p_strXml As System.Text.StringBuilder, ByVal p_strVirType As String)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_arrValues As Array
        Dim i As Integer
        Dim l_strSQL As StringBuilder = New StringBuilder("", 1024)
        ' The history table depends on the transaction type: type "7" writes to ORDERPAYSTATUS and
        ' every other type writes to STATUS_VIR. Both tables take the same column list in the
        ' insert below.
        Dim l_strOrderPayStatus As String = "STATUS_VIR"
        Try
            If String.Compare(p_strVirType, "7") = 0 Then
                l_strOrderPayStatus = "ORDERPAYSTATUS"
            End If

            ' The caller's command is reused here rather than a new one, so the SELECT and the
            ' later inserts share the caller's connection and transaction.
            p_oCmd.CommandText = p_strSQL
            With p_oCmd
                l_oRs = .Execute()
            End With
            ' The <annu> wrapper is opened before the EOF test, so an empty result still adds an
            ' empty <annu></annu> pair to the caller's XML.
            p_strXml.Append("<annu>")
            If Not l_oRs.EOF Then
                ' GetRows copies the whole result into a two-dimensional array indexed (field,
                ' row). The recordset is then closed, which lets the same command run the inserts
                ' while the loop still reads the copied values.
                l_arrValues = l_oRs.GetRows()
                l_oRs.Close()
                l_oRs = Nothing

                ' GetLength(1) is the row dimension of the GetRows array. With three rows the loop
                ' runs i = 0, 1, 2 and column indexes 0 to 3 follow the SELECT order.
                For i = 0 To l_arrValues.GetLength(1) - 1
                    l_strSQL.Append(" INSERT INTO ")
                    l_strSQL.Append(l_strOrderPayStatus)
                    l_strSQL.Append(" (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                    l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                    ' The status is a fixed 13 and the timestamp uses the ODBC escape {fn now()},
                    ' so the database clock sets STATUS_DATE at insert time rather than the
                    ' application server.
                    l_strSQL.Append(",13,{fn now()},'")
                    l_strSQL.Append(User_Name)
                    l_strSQL.Append("',N'")
                    ' Single quotes in the full name are doubled so the value stays inside its
                    ' N'...' literal. User_Name is appended as it is.
                    l_strSQL.Append(FullUser_Name.Replace("'", "''"))
                    l_strSQL.Append("')")
                    p_oCmd.CommandText = l_strSQL.ToString
                    ' The builder is cleared right after its text is copied to the command, so
                    ' each row starts a fresh INSERT instead of adding to the previous one.
                    l_strSQL.Remove(0, l_strSQL.Length)
                    p_oCmd.Execute()

                    p_strXml.Append("<item>")
                    p_strXml.Append("<id>")
                    p_strXml.Append(l_arrValues.GetValue(0, i).ToString())
                    p_strXml.Append("</id>")

                    ' The reference is wrapped in CDATA, so characters such as < or & in it do not
                    ' break the XML. The id and currency are written as plain text.
                    p_strXml.Append("<ref><![CDATA[")
                    p_strXml.Append(l_arrValues.GetValue(1, i).ToString())
                    p_strXml.Append("]]></ref>")

                    p_strXml.Append("<dev>")
                    ' Column 3 is CURRENCY_AMOUNT. It fills <dev> and is also the currency code
                    ' passed to FormatISOAmount for the amount below.
                    p_strXml.Append(l_arrValues.GetValue(3, i).ToString())
                    p_strXml.Append("</dev>")

                    ' When column 2 (AMOUNT) is Nothing, an empty <amount> element is written.
                    ' Otherwise the amount goes through CDbl and is formatted for the row's
                    ' currency.
                    If l_arrValues.GetValue(2, i) Is Nothing Then
                        p_strXml.Append("<amount></amount>")
                    Else
                        p_strXml.Append("<amount>")
                        p_strXml.Append(FormatISOAmount(l_arrValues.GetValue(3, i).ToString, CDbl(l_arrValues.GetValue(2, i))))
                        p_strXml.Append("</amount>")
                    End If

                    p_strXml.Append("</item>")
                Next i
            End If
            p_strXml.Append("</annu>")

            l_strSQL = Nothing
            l_oRs = Nothing
        Catch Ex As Exception
            l_strSQL = Nothing

            If Not l_oRs Is Nothing Then
                l_oRs = Nothing
            End If

            ' WriteStackTrace is set before the first raise, so only the first error raised while
            ' it is False carries the stack trace inside an XML comment. Later raises that see the
            ' flag already set send only the code and the message. Code 15000 is also used by
            ' m_GenRptMdf.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15000]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15000]" & Ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Cancels payment rows for one batch or selection and returns XML with cancelled items, the
    ''' &lt;ntrn&gt; count and &lt;idbatch&gt;. The ANNUL key chooses the path: "OK" cancels the
    ''' whole batch and marks PAYBATCH, any other value cancels either every row of the NB_REF_RQ
    ''' selection (NB_REF_ALL = "ALL") or the rows checked one by one. p_lngNbTrnAnnu receives the
    ''' number of rows set to status 13. When goAsyncMode defers the work, nothing is written and
    ''' the result is an empty string.
    ''' </summary>
    Public Function ImplAnnulTrn(ByRef p_objValues As REQUESTDATA, _
                                 ByVal p_strTypeTrans As String, _
                                 ByRef p_blnGoAsyncMode As Boolean, _
                                 ByRef p_lngNbTrnAnnu As Long, _
                                 ByVal p_blnAsyncMode As Boolean) As String
        Dim l_strIDBATCH As String
        Dim l_strRefRequest, l_strRefRmv, l_strRefAll, l_strRefRq As String
        Dim l_arlstRefAExtr() As String = Nothing
        Dim l_lngCountArr, l_lngCountIn As Integer
        Dim l_strReq As New StringBuilder("", 3072)
        Dim l_strUpdateStatusRq As New StringBuilder("", 4096)
        Dim l_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim l_objCnt As Object = Nothing
        Dim l_strAnnul As String
        Dim l_strFilter As String
        Dim l_oCnx As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim i As Integer
        Dim l_strOrderPayData As String
        Dim l_lngCnt As Integer = 0
        ImplAnnulTrn = ""
        Try
            p_blnGoAsyncMode = False

            ' Each of these keys is read with ToString, so a missing key makes the call fail and
            ' end in the [15001] error. NB_REF_RQ is placed inside an IN (...) list later, so it
            ' must hold SQL that fits there.
            l_strRefRequest = p_objValues.Item("NB_REF").ToString()
            l_strRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            l_strRefAll = p_objValues.Item("NB_REF_ALL").ToString()
            l_strRefRq = p_objValues.Item("NB_REF_RQ").ToString()
            l_strIDBATCH = p_objValues.Item("IDBATCH").ToString
            ' ANNUL is trimmed before comparison; "OK" selects the whole-batch path and
            ' "PROCEXCEP" drops the status filter in the per-item path.
            l_strAnnul = p_objValues.Item("ANNUL").ToString.Trim
            ' The target table text differs by type and database: on type 2 the alias is part of
            ' the name ("ORDERPAYDATA VIR"), elsewhere type "7" names ORDERPAYDATA and relies on a
            ' later FROM ORDERPAYDATA VIR clause to supply the VIR alias, and all other types use
            ' the VIR table itself, whose name already matches the VIR. prefix in the WHERE
            ' clauses.
            If String.Compare(p_strTypeTrans, "7") = 0 Then
                If Dsn_FiType = 2 Then
                    l_strOrderPayData = "ORDERPAYDATA VIR"
                Else
                    l_strOrderPayData = "ORDERPAYDATA"
                End If
            Else
                l_strOrderPayData = "VIR"
            End If

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient

            ' Dsn_Fi is the connection string for the payment database. InitConnection is applied
            ' after Open, so it works on a live connection.
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            ' goAsyncMode receives the four reference strings with l_strReq and l_arlstRefAExtr,
            ' which are read later as the exclusion list and the per-item array. A True result
            ' only causes deferral when this call is not itself running in async mode
            ' (p_blnAsyncMode False); in that case p_blnGoAsyncMode becomes True and every update
            ' below is skipped.
            If goAsyncMode(l_strRefAll, l_strRefRq, l_strRefRmv, l_strRefRequest, l_strReq, _
                          l_arlstRefAExtr, l_oCmd, "VIR", "VIR.IDTRSVIR", "", False) Then
                If Not p_blnAsyncMode Then
                    p_blnGoAsyncMode = True
                End If
            End If

            If p_blnGoAsyncMode = False Then
                ' The count is reset only on the synchronous path, so a deferred call leaves the
                ' caller's value unchanged.
                p_lngNbTrnAnnu = 0

                ' The value returned by BeginTrans is kept so that FreeDbContext receives it in
                ' the error handler and can deal with the open transaction there.
                l_lngCnt = l_oCnx.BeginTrans()

                ' Whole-batch cancellation: the UPDATE runs first and its affected-row count
                ' decides whether PAYBATCH is marked, its history is written and the report is
                ' built.
                If String.Compare(l_strAnnul, "OK") = 0 Then
                    l_strUpdateStatusRq.Append("UPDATE ")
                    l_strUpdateStatusRq.Append(l_strOrderPayData)
                    l_strUpdateStatusRq.Append(" SET STATUS = 13 ")
                    ' Outside type 2, type "7" needs the FROM ORDERPAYDATA VIR clause because the
                    ' UPDATE target has no alias of its own, while the WHERE refers to VIR.
                    If Dsn_FiType <> 2 Then
                        If String.Compare(p_strTypeTrans, "7") = 0 Then
                            l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                        End If
                    End If
                    ' Only rows whose status is below 2 or equal to 3, 5, 7 or 19 may be
                    ' cancelled. The same list is used by the ALL and per-item paths, except when
                    ' ANNUL is "PROCEXCEP".
                    l_strUpdateStatusRq.Append(" WHERE (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) AND VIR.VIR_TYPE = ")
                    l_strUpdateStatusRq.Append(p_strTypeTrans)
                    l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                    l_strUpdateStatusRq.Append(Entity_Name)
                    l_strUpdateStatusRq.Append("' AND VIR.IDBATCH = ")
                    l_strUpdateStatusRq.Append(l_strIDBATCH)
                    l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                    l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                    ' The first Execute argument receives the number of affected rows, and
                    ' adExecuteNoRecords tells ADO not to build a recordset for the UPDATE.
                    l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                    p_lngNbTrnAnnu = CLng(l_objCnt)
                    ' When no row changed, PAYBATCH, its history and the report are left alone,
                    ' and <ntrn> shows 0.
                    If p_lngNbTrnAnnu <> 0 Then
                        ' The batch itself takes status 7, and a STATUS_PAYBATCH history row
                        ' records the same value with the current user and database time.
                        l_strUpdateStatusRq.Append("UPDATE PAYBATCH SET PAYBATCH.STATUS = 7 WHERE PAYBATCH.IDBATCH = ")
                        l_strUpdateStatusRq.Append(l_strIDBATCH)
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        l_strUpdateStatusRq.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
                        l_strUpdateStatusRq.Append(l_strIDBATCH)
                        l_strUpdateStatusRq.Append(",7,{fn now()},'")
                        l_strUpdateStatusRq.Append(User_Name)
                        l_strUpdateStatusRq.Append("',N'")
                        l_strUpdateStatusRq.Append(FullUser_Name.Replace("'", "''"))
                        l_strUpdateStatusRq.Append("')")
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                        ' The report SELECT has no status filter, so it lists every row of the
                        ' batch for this type and entity. m_AnnuInsertStatusVir then writes a
                        ' status-13 history row for each of them.
                        l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,CURRENCY_AMOUNT FROM ")
                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                        ' The SELECT adds its own " VIR " alias outside type 2, because
                        ' l_strOrderPayData only carries the alias on type 2.
                        If Dsn_FiType <> 2 Then
                            l_strUpdateStatusRq.Append(" VIR ")
                        End If
                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                        l_strUpdateStatusRq.Append(Entity_Name)
                        l_strUpdateStatusRq.Append("' AND VIR.IDBATCH = ")
                        l_strUpdateStatusRq.Append(l_strIDBATCH)
                        m_AnnuInsertStatusVir(l_strUpdateStatusRq.ToString, l_oCmd, l_strXml, p_strTypeTrans)
                    End If
                Else
                    ' An IDBATCH of "0" selects rows that have no batch (IDBATCH is null); any
                    ' other value is compared as a number.
                    If String.Compare(l_strIDBATCH, "0") = 0 Then
                        l_strFilter = " AND VIR.IDBATCH is null "
                    Else
                        l_strFilter = " AND VIR.IDBATCH = " & l_strIDBATCH
                    End If
                    '--- Annulation de tout 
                    If String.Compare(l_strRefAll, "ALL") = 0 Then
                        '-- Un header minimum doit être saisi pour annuler des lignes.
                        If l_strRefRq <> "" Then
                            '-- On met en mode annuler toutes les lignes non modifiées par l'utilisateur.
                            l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,CURRENCY_AMOUNT FROM ")
                            ' Selection-wide cancellation, run only when NB_REF_RQ is not empty.
                            ' The IDTRSVIR IN (...) list comes from NB_REF_RQ, the status list and
                            ' batch filter are added, and ids left in l_strReq are excluded.
                            l_strUpdateStatusRq.Append(l_strOrderPayData)
                            If Dsn_FiType <> 2 Then
                                l_strUpdateStatusRq.Append(" VIR ")
                            End If
                            l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                            l_strUpdateStatusRq.Append(p_strTypeTrans)
                            l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                            l_strUpdateStatusRq.Append(Entity_Name)
                            l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                            l_strUpdateStatusRq.Append(l_strRefRq)
                            l_strUpdateStatusRq.Append(") ")
                            l_strUpdateStatusRq.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) ")
                            l_strUpdateStatusRq.Append(l_strFilter)
                            ' l_strReq holds the ids left there after goAsyncMode. When it is
                            ' empty, no NOT IN clause is added, which avoids an empty "not in ()"
                            ' list.
                            If l_strReq.Length <> 0 Then
                                l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                                l_strUpdateStatusRq.Append(l_strReq.ToString)
                                l_strUpdateStatusRq.Append(")")
                            End If
                            ' The report and history run before the UPDATE on purpose. Their
                            ' SELECT filters on the cancellable statuses, and once the UPDATE has
                            ' set those rows to 13 the same filter would no longer find them.
                            m_AnnuInsertStatusVir(l_strUpdateStatusRq.ToString, l_oCmd, l_strXml, p_strTypeTrans)
                            ' The builder is cleared before the UPDATE is written, because the
                            ' helper's SQL is still in it at this point.
                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            l_strUpdateStatusRq.Append("UPDATE ")
                            l_strUpdateStatusRq.Append(l_strOrderPayData)
                            l_strUpdateStatusRq.Append(" SET STATUS = 13")
                            If Dsn_FiType <> 2 Then
                                If String.Compare(p_strTypeTrans, "7") = 0 Then
                                    l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                                End If
                            End If
                            l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                            l_strUpdateStatusRq.Append(p_strTypeTrans)
                            l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                            l_strUpdateStatusRq.Append(Entity_Name)
                            l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                            l_strUpdateStatusRq.Append(l_strRefRq)
                            l_strUpdateStatusRq.Append(") ")
                            l_strUpdateStatusRq.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) ")
                            l_strUpdateStatusRq.Append(l_strFilter)
                            If l_strReq.Length <> 0 Then
                                l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                                l_strUpdateStatusRq.Append(l_strReq.ToString)
                                l_strUpdateStatusRq.Append(")")
                            End If
                            l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            ' The affected-row count of this single UPDATE becomes p_lngNbTrnAnnu.
                            ' It can be lower than the number of reported rows only if rows change
                            ' between the SELECT and the UPDATE.
                            l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                            p_lngNbTrnAnnu = CLng(l_objCnt)
                        End If
                    Else
                        ' Per-item path: entries from index 1 onwards are processed, so an array
                        ' whose upper bound is 0 does nothing and leaves the count at 0.
                        If UBound(l_arlstRefAExtr) > 0 Then
                            For i = 1 To UBound(l_arlstRefAExtr)
                                ' Each entry is read as "key=id" and only the part after the first
                                ' '=' is kept. For "x=1234", IndexOf gives 1 and Substring(2, 6 -
                                ' 1 - 1) yields "1234".
                                l_lngCountIn = l_arlstRefAExtr(i).IndexOf("="c)
                                If l_strReq.Length = 0 Then
                                    l_strReq.Append(l_arlstRefAExtr(i).Substring(l_lngCountIn + 1, l_arlstRefAExtr(i).Length - 1 - l_lngCountIn))
                                Else
                                    l_strReq.Append(",")
                                    l_strReq.Append(l_arlstRefAExtr(i).Substring(l_lngCountIn + 1, l_arlstRefAExtr(i).Length - 1 - l_lngCountIn))
                                End If

                                ' Ids are flushed in chunks so the IN list stays short. With
                                ' 8-digit ids each one adds 9 characters, so the list passes 2500
                                ' characters at the 278th id (278 × 9 − 1 = 2501); the last entry
                                ' always flushes whatever is left.
                                If l_strReq.Length > 2500 Or i = UBound(l_arlstRefAExtr) Then
                                    l_strUpdateStatusRq.Append("UPDATE ")
                                    l_strUpdateStatusRq.Append(l_strOrderPayData)
                                    l_strUpdateStatusRq.Append(" SET STATUS = 13")
                                    If Dsn_FiType <> 2 Then
                                        If String.Compare(p_strTypeTrans, "7") = 0 Then
                                            l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                                        End If
                                    End If
                                    l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                                    l_strUpdateStatusRq.Append(p_strTypeTrans)
                                    l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                                    l_strUpdateStatusRq.Append(Entity_Name)
                                    l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                                    l_strUpdateStatusRq.Append(l_strReq.ToString)
                                    l_strUpdateStatusRq.Append(") ")
                                    ' With ANNUL = "PROCEXCEP" the status list is left out, so the
                                    ' checked rows are set to 13 whatever their current status is.
                                    If String.Compare(l_strAnnul, "PROCEXCEP") <> 0 Then
                                        l_strUpdateStatusRq.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) ")
                                    End If
                                    l_strUpdateStatusRq.Append(l_strFilter)
                                    l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                                    l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                                    l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                                    ' Counts from each chunk are added, so p_lngNbTrnAnnu ends as
                                    ' the total over all chunks.
                                    p_lngNbTrnAnnu = p_lngNbTrnAnnu + CLng(l_objCnt)

                                    ' The report only runs for chunks that changed rows, and after
                                    ' the UPDATE it looks for rows now at status 13 among the
                                    ' chunk's ids.
                                    If CLng(l_objCnt) <> 0 Then
                                        l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,CURRENCY_AMOUNT FROM ")
                                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                                        If Dsn_FiType <> 2 Then
                                            l_strUpdateStatusRq.Append(" VIR ")
                                        End If
                                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                                        l_strUpdateStatusRq.Append(Entity_Name)
                                        l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                                        l_strUpdateStatusRq.Append(l_strReq.ToString)
                                        l_strUpdateStatusRq.Append(") ")
                                        l_strUpdateStatusRq.Append(" and VIR.STATUS = 13 ")
                                        l_strUpdateStatusRq.Append(l_strFilter)
                                        m_AnnuInsertStatusVir(l_strUpdateStatusRq.ToString, l_oCmd, l_strXml, p_strTypeTrans)
                                    End If
                                    ' Both builders are cleared after each chunk, so the next
                                    ' chunk starts a fresh IN list and a fresh statement.
                                    l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                                    l_strReq.Remove(0, l_strReq.Length)
                                End If
                            Next
                        End If
                    End If
                End If
                ' The commit comes before the summary tags, so <ntrn> and <idbatch> are only added
                ' for work that was committed.
                l_oCnx.CommitTrans()

                l_strXml.Append("<ntrn>")
                l_strXml.Append(p_lngNbTrnAnnu.ToString)
                l_strXml.Append("</ntrn>")

                l_strXml.Append("<idbatch>")
                l_strXml.Append(l_strIDBATCH)
                l_strXml.Append("</idbatch>")
            End If
            ' Close runs only on the success path; on failure FreeDbContext receives the command
            ' and connection instead.
            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing
            ImplAnnulTrn = l_strXml.ToString
        Catch Ex As Exception
            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing
            l_strXml = Nothing
            ' FreeDbContext gets the command, the connection and the BeginTrans result. The
            ' recordset argument is Nothing because every recordset in this method is local to
            ' m_AnnuInsertStatusVir.
            FreeDbContext(Nothing, l_oCmd, l_oCnx, l_lngCnt)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15001]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15001]" & Ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gives the name of the work table used by ImplMdfMasse: "#VT_TEMP" when Dsn_FiType is 1, and
    ''' "VT_TEMP" otherwise. The type 1 branch creates the table under this name, type 3 creates
    ''' VT_TEMP directly, and on other types the table is not created here.
    ''' </summary>
    Private Function VT_TEMP() As String
        If Dsn_FiType = 1 Then
            VT_TEMP = "#VT_TEMP"
        Else
            VT_TEMP = "VT_TEMP"
        End If
    End Function

    ''' <summary>
    ''' Runs p_strSQL, which must return a remise id, its label and a count, and appends one
    ''' &lt;item&gt; per row with &lt;id&gt;, a CDATA &lt;ref&gt; and &lt;cn&gt; inside an
    ''' &lt;mdf&gt; element. It only reads data, through the caller's command.
    ''' </summary>
    Private Sub m_GenRptMdfRm(ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, ByRef p_strXml As System.Text.StringBuilder)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_strSQL As StringBuilder = New StringBuilder("", 1024)
        Dim l_arrValues As Array
        Dim i As Integer
        Try
            p_oCmd.CommandText = p_strSQL
            With p_oCmd
                l_oRs = .Execute()
            End With
            p_strXml.Append("<mdf>")
            If Not l_oRs.EOF Then
                l_arrValues = l_oRs.GetRows
                l_oRs.Close()
                l_oRs = Nothing
                ' UBound(l_arrValues, 2) is the last row index of the GetRows array, so two rows
                ' give i = 0 and 1.
                For i = 0 To UBound(l_arrValues, 2)
                    p_strXml.Append("<item>")
                    p_strXml.Append("<id>")
                    p_strXml.Append(l_arrValues.GetValue(0, i).ToString)
                    p_strXml.Append("</id>")
                    p_strXml.Append("<ref><![CDATA[")
                    ' The label is appended as an object; StringBuilder.Append(Object) uses
                    ' ToString, so a DBNull label comes out as an empty string.
                    p_strXml.Append(l_arrValues.GetValue(1, i))
                    p_strXml.Append("]]></ref>")
                    p_strXml.Append("<cn>")
                    p_strXml.Append(l_arrValues.GetValue(2, i).ToString)
                    p_strXml.Append("</cn>")
                    p_strXml.Append("</item>")
                Next i
            End If
            p_strXml.Append("</mdf>")
            l_oRs = Nothing
        Catch Ex As Exception
            ' The handler passes only its own recordset to FreeDbContext, with an empty command
            ' and connection, so the caller's command and connection are left for the caller's own
            ' handler.
            Dim l_oCmdF As ADODB.Command = Nothing
            Dim l_oCnxF As ADODB.Connection = Nothing
            FreeDbContext(l_oRs, l_oCmdF, l_oCnxF, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15007]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15007]" & Ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the modification report: for each row of p_strSQL it appends an &lt;item&gt; with id,
    ''' reference, operation date, account, status, currency and formatted amount. For types other
    ''' than "7", and when the issuing-bank option is not "YES", it first calls m_UpdateStatus for
    ''' the row. The SQL must return IDTRSVIR, REFERENCE, AMOUNT, OP_DATE, ACCT_FROM,
    ''' CURRENCY_AMOUNT, STATUS and, for non-7 types, PROFORMNAME and BANKEMET, in that order.
    ''' </summary>
    Private Sub m_GenRptMdf(ByVal p_strSQL As String, ByRef p_oCmd As ADODB.Command, _
                            ByRef p_strXml As System.Text.StringBuilder, _
                            ByVal p_strBankEmet As String, ByVal p_strTypeTrans As String)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_strSQL As StringBuilder = New StringBuilder("", 1024)
        Dim l_arrValues As Array
        Dim i As Integer

        Try
            p_oCmd.CommandText = p_strSQL
            With p_oCmd
                l_oRs = .Execute()
            End With
            p_strXml.Append("<mdf>")
            If Not l_oRs.EOF Then
                l_arrValues = l_oRs.GetRows
                l_oRs.Close()
                l_oRs = Nothing
                For i = 0 To UBound(l_arrValues, 2)
                    ' Columns 7 (PROFORMNAME) and 8 (BANKEMET) exist only in the non-7 query, so
                    ' the type check also keeps the type-7 report from reading past its seven
                    ' columns. The account passed is column 4.
                    If String.Compare(p_strBankEmet, "YES") <> 0 Then
                        If String.Compare(p_strTypeTrans, "7") <> 0 Then
                            m_UpdateStatus(p_oCmd, CLng(l_arrValues.GetValue(0, i).ToString), l_arrValues.GetValue(7, i).ToString(), p_strTypeTrans, l_arrValues.GetValue(8, i).ToString(), l_arrValues.GetValue(4, i).ToString())
                        End If
                    End If

                    p_strXml.Append("<item>")

                    p_strXml.Append("<id>")
                    p_strXml.Append(l_arrValues.GetValue(0, i).ToString)
                    p_strXml.Append("</id>")

                    p_strXml.Append("<ref><![CDATA[")
                    p_strXml.Append(l_arrValues.GetValue(1, i))
                    p_strXml.Append("]]></ref>")

                    p_strXml.Append("<opdate><![CDATA[")
                    ' Locale 1033 gets month-first dates and every other locale gets day-first.
                    ' The same rule is used by the date parsing in ImplMdfMasse and ImplMdfValTrn.
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CDate(l_arrValues.GetValue(3, i)).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CDate(l_arrValues.GetValue(3, i)).ToString("dd/MM/yyyy"))
                    End If
                    p_strXml.Append("]]></opdate>")

                    p_strXml.Append("<acct><![CDATA[")
                    p_strXml.Append(l_arrValues.GetValue(4, i).ToString)
                    p_strXml.Append("]]></acct>")

                    p_strXml.Append("<status>")
                    p_strXml.Append(l_arrValues.GetValue(6, i).ToString)
                    p_strXml.Append("</status>")

                    p_strXml.Append("<dev><![CDATA[")
                    ' <dev> carries column 5, CURRENCY_AMOUNT; column 2 is the amount.
                    p_strXml.Append(l_arrValues.GetValue(5, i).ToString())
                    p_strXml.Append("]]></dev>")

                    ' The test is on the currency column (5), and the formatted value is built
                    ' from the amount column (2) with that currency.
                    If l_arrValues.GetValue(5, i) Is Nothing Then
                        p_strXml.Append("<amount><![CDATA[]]></amount>")
                    Else
                        p_strXml.Append("<amount><![CDATA[")
                        p_strXml.Append(FormatISOAmount(l_arrValues.GetValue(5, i).ToString, CDbl(l_arrValues.GetValue(2, i))))
                        p_strXml.Append("]]></amount>")
                    End If

                    p_strXml.Append("</item>")
                Next i
            End If
            p_strXml.Append("</mdf>")
            l_oRs = Nothing
        Catch Ex As Exception
            Dim l_oCmdF As ADODB.Command = Nothing
            Dim l_oCnxF As ADODB.Connection = Nothing
            FreeDbContext(l_oRs, l_oCmdF, l_oCnxF, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15000]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15000]" & Ex.Message)
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Checks that a modified row's issuing bank still matches the bank of its debit account, and
    ''' resets the row to status 0 when it does not. The check only runs when the payment profile's
    ''' "all debit account" option for the row's type is "NO". It runs on the caller's command, so
    ''' the reset is part of the caller's transaction.
    ''' </summary>
    Private Sub m_UpdateStatus(ByRef p_oCmd As ADODB.Command, ByVal p_lngIDTRSVIR As Long, ByVal p_strPROFORMNAME As String, ByVal p_strTypeTrans As String, ByVal p_strBankEmet As String, ByVal p_strCompte As String)
        Dim l_strRefuseCheck As String = ""
        Dim l_strSQL As StringBuilder = New StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing
        Try
            ' Types "1" to "5" each read their own profile key through GetValueProfilEx with "NO"
            ' as the default, and type "6" is fixed to "NO". Any other type leaves the value
            ' empty, so no check is done.
            If String.Compare(p_strTypeTrans, "1") = 0 Then
                l_strRefuseCheck = GetValueProfilEx(Service_Name, Dsn_App, p_strPROFORMNAME, "Vtalldebitaccount", "NO")
            ElseIf String.Compare(p_strTypeTrans, "2") = 0 Then
                l_strRefuseCheck = GetValueProfilEx(Service_Name, Dsn_App, p_strPROFORMNAME, "Vdalldebitaccount", "NO")
            ElseIf String.Compare(p_strTypeTrans, "3") = 0 Then
                l_strRefuseCheck = GetValueProfilEx(Service_Name, Dsn_App, p_strPROFORMNAME, "Vialldebitaccount", "NO")
            ElseIf String.Compare(p_strTypeTrans, "4") = 0 Then
                l_strRefuseCheck = GetValueProfilEx(Service_Name, Dsn_App, p_strPROFORMNAME, "vcalldebitaccount", "NO")
            ElseIf String.Compare(p_strTypeTrans, "5") = 0 Then
                l_strRefuseCheck = GetValueProfilEx(Service_Name, Dsn_App, p_strPROFORMNAME, "chqalldebitaccount", "NO")
            ElseIf String.Compare(p_strTypeTrans, "6") = 0 Then
                l_strRefuseCheck = "NO"
            End If

            If String.Compare(l_strRefuseCheck, "NO") = 0 Then
                ' The account's bank label comes from joining CPTE to AGENCE on CODEAGENCE. The
                ' account number has its quotes doubled and goes into an N'...' literal.
                l_strSQL.Append("select LIBBANK from CPTE,AGENCE WHERE CPTE.CODEAGENCE = AGENCE.CODEAGENCE and COMPTE = N'")
                l_strSQL.Append(p_strCompte.Replace("'", "''"))
                l_strSQL.Append("'")
                p_oCmd.CommandText = l_strSQL.ToString
                l_strSQL.Remove(0, l_strSQL.Length)
                l_oRs = p_oCmd.Execute
                If Not l_oRs.EOF Then
                    ' Both sides are trimmed before comparison, so padding from fixed-width
                    ' columns does not count as a difference. When the account is not found (EOF),
                    ' the row is left unchanged.
                    If Not String.Compare(p_strBankEmet.Trim, l_oRs.Fields("LIBBANK").Value.ToString.Trim) = 0 Then
                        ' Only rows in status below 2, or 3, 5 or 7, are reset. Unlike the
                        ' cancellation filter, status 19 is not in this list.
                        l_strSQL.Append("UPDATE VIR SET STATUS = 0 WHERE IDTRSVIR = ")
                        l_strSQL.Append(p_lngIDTRSVIR.ToString)
                        l_strSQL.Append(" AND VPNAME = '")
                        l_strSQL.Append(Entity_Name)
                        l_strSQL.Append("'")
                        l_strSQL.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) ")
                        p_oCmd.CommandText = l_strSQL.ToString
                        p_oCmd.Execute()
                        ' A status-history entry with value "0" is then written for the row
                        ' through UpdateTableStatus with "DTSPAYSTATUS_VIR", using the current
                        ' user names.
                        UpdateTableStatus(p_oCmd, p_lngIDTRSVIR.ToString, "0", User_Name, FullUser_Name, "", "", "", "", "", "DTSPAYSTATUS_VIR", "")
                    End If
                End If
                ' The recordset is closed only inside the "NO" branch, because no recordset is
                ' opened when the check is skipped.
                l_oRs.Close()
                l_oRs = Nothing
            End If
        Catch Ex As Exception
            Dim l_oCmdF As ADODB.Command = Nothing
            Dim l_oCnxF As ADODB.Connection = Nothing
            FreeDbContext(l_oRs, l_oCmdF, l_oCnxF, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15002]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15002]" & Ex.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes the status of each remise (IDREMISE) linked to the payment rows that match
    ''' p_strWhere, which must be a valid condition on VIR. A remise whose rows include none in
    ''' status 19 for this entity gets its latest status other than 9 from STATUS_REMISE back on
    ''' REMISE, and a new history row records it. It runs on the caller's command and transaction;
    ''' ImplMdfMasse calls it after date changes.
    ''' </summary>
    Public Sub m_ReactiveRm(ByRef p_oCmd As ADODB.Command, ByVal p_strWhere As String)
        Dim l_strSQL As StringBuilder = New StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim i As Integer
        Dim l_lngStatus As Integer = Nothing
        Dim l_arrValues As Array = Nothing
        Dim l_intNbVir As Integer
        Try
            ' The inner SELECT finds the remises of the matching rows. The outer one returns each
            ' of those IDREMISE values once, because of DISTINCT.
            l_strSQL.Append("SELECT DISTINCT IDREMISE FROM VIR WHERE IDREMISE in (SELECT DISTINCT IDREMISE FROM VIR WHERE ")
            l_strSQL.Append(p_strWhere)
            l_strSQL.Append(")")
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            l_oRs = p_oCmd.Execute
            If Not l_oRs.EOF Then
                l_arrValues = l_oRs.GetRows
                l_oRs.Close()
                l_oRs = Nothing
                'boucle pour chaque remise liée à l'ens de règlements à modifier
                For i = 0 To UBound(l_arrValues, 2)
                    '(rq) si une remise a toues ses virements en attente de validation par exemple on n'est pas la seule à faire une modification/annulation/changement de pouvoir
                    '     dans ce cas on ne met à jour l'état de la remise que lorsque toues ces modifs/annu/chgt de pouvoir sont acccpetées ou rejetées
                    l_strSQL.Append("select count(*) AS CNT from VIR where STATUS=19 AND VPNAME='")
                    ' The count is limited to Entity_Name's rows of the remise. Any row still in
                    ' status 19 leaves the remise untouched in this pass.
                    l_strSQL.Append(Entity_Name)
                    l_strSQL.Append("' and IDREMISE = ")
                    l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                    p_oCmd.CommandText = l_strSQL.ToString
                    l_strSQL.Remove(0, l_strSQL.Length)
                    l_oRs = p_oCmd.Execute
                    ' count(*) always returns one row, so CNT is read without an EOF test.
                    l_intNbVir = CType(l_oRs.Fields("CNT").Value, Integer)
                    l_oRs.Close()
                    l_oRs = Nothing
                    If l_intNbVir = 0 Then
                        'récupérer l'état d'un réglement
                        l_strSQL.Append("SELECT STATUS FROM STATUS_REMISE WHERE  STATUS_DATE IN (SELECT MAX(STATUS_DATE) FROM STATUS_REMISE WHERE IDREMISE = ")
                        ' The latest non-9 status is the one whose STATUS_DATE equals the maximum
                        ' date among that remise's non-9 entries. If several entries share that
                        ' date, the first row returned is used.
                        l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                        l_strSQL.Append(" AND STATUS <> 9) AND IDREMISE = ")
                        l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                        l_strSQL.Append(" AND STATUS <> 9")
                        p_oCmd.CommandText = l_strSQL.ToString
                        l_strSQL.Remove(0, l_strSQL.Length)
                        l_oRs = p_oCmd.Execute
                        ' With no qualifying history row the status stays 0, and 0 is treated as
                        ' "nothing to restore", so the remise is not updated.
                        If Not l_oRs.EOF Then
                            l_lngStatus = CType(l_oRs.Fields("STATUS").Value, Integer)
                        Else
                            l_lngStatus = 0
                        End If
                        l_oRs.Close()
                        l_oRs = Nothing
                        If l_lngStatus <> 0 Then
                            'MAJ Etat de la remise
                            l_strSQL.Append("UPDATE REMISE SET STATUS = ")
                            ' The restored status is written to REMISE and then into a new
                            ' STATUS_REMISE row stamped by the database clock. That row becomes
                            ' the latest entry for the next lookup.
                            l_strSQL.Append(l_lngStatus)
                            l_strSQL.Append(" WHERE VPNAME = '")
                            l_strSQL.Append(Entity_Name)
                            l_strSQL.Append("' AND IDREMISE = ")
                            l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                            p_oCmd.CommandText = l_strSQL.ToString
                            l_strSQL.Remove(0, l_strSQL.Length)
                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                            'historique etats  remise
                            l_strSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                            l_strSQL.Append(l_arrValues.GetValue(0, i).ToString)
                            l_strSQL.Append(",")
                            l_strSQL.Append(l_lngStatus)
                            l_strSQL.Append(",{fn now()},'")
                            l_strSQL.Append(User_Name)
                            l_strSQL.Append("','")
                            ' The full name has its quotes doubled; here it goes into a plain
                            ' '...' literal rather than an N'...' one.
                            l_strSQL.Append(FullUser_Name.Replace("'", "''"))
                            l_strSQL.Append("')")
                            p_oCmd.CommandText = l_strSQL.ToString
                            l_strSQL.Remove(0, l_strSQL.Length)
                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        End If
                    End If
                Next i
            Else
                l_oRs = Nothing
            End If
        Catch Ex As Exception
            Dim l_oCmdF As ADODB.Command = Nothing
            Dim l_oCnxF As ADODB.Connection = Nothing
            FreeDbContext(l_oRs, l_oCmdF, l_oCnxF, 0)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15002]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15002]" & Ex.Message)
            End If
        Finally
            l_strSQL = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Mass modification of payment rows: it can move the operation date (to a fixed day or by a
    ''' number of days), change the debit account, or both, for the rows selected by NB_REF_RQ
    ''' (NB_REF_ALL = "ALL") or checked one by one. Rows are matched by an optional old-date
    ''' criterion, an optional old-account criterion, a modifiable-flag filter and an extra filter.
    ''' After date changes, execution dates are recomputed through CutOffTime and linked remises are
    ''' refreshed through m_ReactiveRm. The return value is the report XML when Gen_Rpt is set, and
    ''' p_lngNbTrnMdf receives the sum of date and account changes.
    ''' </summary>
    Public Function ImplMdfMasse(ByRef p_objValues As REQUESTDATA, _
                                 ByVal p_strTypeTrans As String, _
                                 ByRef p_blnGoAsyncMode As Boolean, _
                                 ByRef p_lngNbTrnMdf As Long, _
                                 ByVal p_blnAsyncMode As Boolean) As String
        Dim l_strRefRequest, l_strRefRmv, l_strRefAll, l_strRefRq As String
        Dim l_arlstRefAExtr() As String = Nothing
        Dim l_lngCountArr, l_lngCountIn As Integer
        Dim l_strFilterModif As New StringBuilder("", 1024)
        Dim l_strFilterModifSplit() As String
        Dim l_strFieldsSet As New StringBuilder("", 256)
        Dim l_strFieldsSetBase As New StringBuilder("", 256)
        ' l_strFieldsSetBaseBACup holds the WHERE fragment for the old account and
        ' l_strFieldsSetBaseBACupApres holds the SET fragment for the new account;
        ' l_strFieldsSetBase holds the SET fragment for the new date.
        Dim l_strFieldsSetBaseBACup As New StringBuilder("", 128)
        Dim l_strFieldsSetBaseBACupApres As New StringBuilder("", 128)
        Dim l_ListPayToBeSup As New StringBuilder("", 3072)
        Dim l_oRsCollect As ADODB.Recordset = Nothing
        Dim l_strSQL As New StringBuilder("", 512)
        ' l_strListPayToBeSup is filled by m_GenRptMdf and the summary tags, and its text is what
        ' the method returns. l_ListPayToBeSup is a different builder used for the id lists.
        Dim l_strListPayToBeSup As New StringBuilder("", 4096)
        Dim l_lngNbTrnMdfDate As Long
        Dim l_lngNbTrnMdfCpte As Long
        Dim l_strOrderPayData As String
        Dim l_lngCnt As Integer = 0
        Dim l_strFilter As String = ""
        Dim l_objCnt As Object = Nothing
        Dim l_strFilterRepart As String = ""
        Dim l_strFilterAdd As String = ""
        Dim l_blnModifDateOp As Boolean = False

        Dim l_oCnx As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_oCutOffTime As CutOffTime = New CutOffTime
        Dim l_strCutOffTimeWhere As New StringBuilder("", 512)

        ' The Random instance produces the tag written in the IDBATCH column of the work table, so
        ' the rows inserted by this call can be picked out later.
        Dim r As New System.Random
        Dim l_strRndNumber As String = ""
        Dim leDefaultDatabase As String
        Dim lesAlgoDeComparaison As String
        Dim l_strTempSQL As String
        ImplMdfMasse = ""

        Try
            ' Both outputs are reset first, so a deferred or failed call reports 0 rows and no
            ' deferral unless goAsyncMode asks for it.
            p_lngNbTrnMdf = 0
            p_blnGoAsyncMode = False

            Dim l_strModDateOpOld As String
            Dim l_strModDateOd1 As String = ""
            Dim l_strModDateOd2 As String = ""
            Dim l_strModDateOd3 As String = ""
            Dim l_strModDateOpNew As String
            Dim l_strModDateNd1 As String = ""
            Dim l_strModDateNd2 As String = ""

            Dim l_strModCompteOld As String
            Dim l_strModCompteOc1 As String = ""
            Dim l_strModCompteOc2 As String = ""
            Dim l_arrModCompteOc2() As String = Nothing
            Dim l_iIdx As Integer

            ' The table text follows the same rule as the other bulk actions: type 2 puts the
            ' alias in the name, and other databases add FROM ORDERPAYDATA VIR for type "7".
            If String.Compare(p_strTypeTrans, "7") = 0 Then
                If Dsn_FiType = 2 Then
                    l_strOrderPayData = "ORDERPAYDATA VIR"
                Else
                    l_strOrderPayData = "ORDERPAYDATA"
                End If
            Else
                l_strOrderPayData = "VIR"
            End If

            ' CutOffTime receives the entity, the user names and the connection string. Its date
            ' calculation is given the open connection and a WHERE fragment later.
            l_oCutOffTime.EntityName = Entity_Name
            l_oCutOffTime.UserName = User_Name
            l_oCutOffTime.FullUserName = FullUser_Name
            l_oCutOffTime.Dsn_Fi = Dsn_Fi

            l_strRefRequest = p_objValues.Item("NB_REF").ToString()
            l_strRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            ' NB_REF_ALL is trimmed here, so "ALL" with surrounding spaces still selects the whole
            ' selection; the other bulk actions compare it untrimmed.
            l_strRefAll = p_objValues.Item("NB_REF_ALL").ToString().Trim()
            l_strRefRq = p_objValues.Item("NB_REF_RQ").ToString()

            ' InitCommand is called with False here, whereas the other methods pass True.
            InitCommand(l_oCmd, False)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            ' On type 1 the connection's isolation level is set to read-uncommitted before Open,
            ' so the transaction started later uses it.
            If Dsn_FiType = 1 Then
                l_oCnx.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oCnx.Open(Dsn_Fi)

            InitConnection(l_oCnx)

            l_oCmd.ActiveConnection = l_oCnx

            ' modmassfilter is optional; when present it is appended as raw SQL to the row filters
            ' and so must begin with its own connector such as "and".
            If Not p_objValues.Item("modmassfilter") Is Nothing Then
                l_strFilterAdd = p_objValues.Item("modmassfilter").ToString()
            End If

            'Modification de la date d'operation
            '------------------------------------
            l_strModDateOpOld = p_objValues.Item("olddate").ToString

            ' olddate "1" reads one day from od1. "2" reads a window from od2 (days back) and od3
            ' (days ahead). Any other value means no old-date criterion.
            If String.Compare(l_strModDateOpOld, "1") = 0 Then
                l_strModDateOd1 = p_objValues.Item("od1").ToString().Trim
            Else
                If String.Compare(l_strModDateOpOld, "2") = 0 Then
                    l_strModDateOd2 = p_objValues.Item("od2").ToString().Trim
                    l_strModDateOd3 = p_objValues.Item("od3").ToString().Trim
                End If
            End If

            l_strModDateOpNew = p_objValues.Item("newdate").ToString
            ' newdate "1" reads a fixed new day from nd1, "2" reads a day offset from nd2, and any
            ' other value means the date is not changed.
            If String.Compare(l_strModDateOpNew, "1") = 0 Then
                l_strModDateNd1 = p_objValues.Item("nd1").ToString().Trim
            Else
                If String.Compare(l_strModDateOpNew, "2") = 0 Then
                    l_strModDateNd2 = p_objValues.Item("nd2").ToString().Trim
                End If
            End If

            'Modification de compte
            '-----------------------
            l_strModCompteOld = p_objValues.Item("oldcpte").ToString
            ' oldcpte "1" matches a single account in oc1, "2" matches a comma-separated list in
            ' oc2, and any other value means no old-account criterion.
            If String.Compare(l_strModCompteOld, "1") = 0 Then
                l_strModCompteOc1 = p_objValues.Item("oc1").ToString().Trim
            ElseIf String.Compare(l_strModCompteOld, "2") = 0 Then
                l_strModCompteOc2 = p_objValues.Item("oc2").ToString().Trim
            End If

            'Modification des modifiables :  modifiable flag =Y
            '-----------------------
            If String.Compare(p_strTypeTrans, "1") = 0 Then
                ' Metro
                l_strFilter = "and (MODIFIABLE_FLAGS IS NULL or {fn SUBSTRING(MODIFIABLE_FLAGS, 6, 1)} = 'Y')"
            ElseIf String.Compare(p_strTypeTrans, "2") = 0 _
                    Or String.Compare(p_strTypeTrans, "3") = 0 _
                    Or String.Compare(p_strTypeTrans, "4") = 0 _
                    Or String.Compare(p_strTypeTrans, "5") = 0 Then
                ' DD, VT, SWIFT et CHQ
                l_strFilter = "and (MODIFIABLE_FLAGS IS NULL or {fn SUBSTRING(MODIFIABLE_FLAGS, 3, 1)} = 'Y')"
            ElseIf String.Compare(p_strTypeTrans, "6") = 0 Then
                'TT
                l_strFilter = "and (MODIFIABLE_FLAGS IS NULL or {fn SUBSTRING(MODIFIABLE_FLAGS, 3, 1)} = 'Y')"
            End If

            ' The modifiable-flag filter set just above tests the 6th character of
            ' MODIFIABLE_FLAGS for type "1" and the 3rd for types "2" to "6", and lets rows with
            ' null flags through; type "7" gets no flag filter. The distribution filter that
            ' follows is added only for types other than "1" and "7" when the user lacks
            ' Administrating_Privilege.
            If String.Compare(p_strTypeTrans, "1") <> 0 Then
                If Administrating_Privilege = False Then
                    If String.Compare(p_strTypeTrans, "7") <> 0 Then
                        l_strFilterRepart = " and (select 1 from RP_OPT_CPTE where RP_OPT_CPTE.VIR_TYPE=VIR.VIR_TYPE and RP_OPT_CPTE.VPNAME=VIR.VPNAME and RP_OPT_CPTE.IDCAT=VIR.IDCAT and (VIR.REPARTI is NULL or VIR.REPARTI<>1) Or (RP_OPT_CPTE.FLAG is NULL or RP_OPT_CPTE.FLAG<>1)) = 1 "
                    End If
                End If
            End If

            Dim l_strOp3MdfCompte As String
            ' The new account comes from a different key per type: OBX_ACCOUNT_TO for "6",
            ' OBX_ACCOUNT_ORDERPAY for "7", and OBX_ACCOUNT otherwise. An empty value means the
            ' account is not changed.
            If String.Compare(p_strTypeTrans, "6") = 0 Then
                l_strOp3MdfCompte = p_objValues.Item("OBX_ACCOUNT_TO").ToString().Trim()
            Else
                If String.Compare(p_strTypeTrans, "7") = 0 Then
                    l_strOp3MdfCompte = p_objValues.Item("OBX_ACCOUNT_ORDERPAY").ToString().Trim()
                Else
                    l_strOp3MdfCompte = p_objValues.Item("OBX_ACCOUNT").ToString().Trim()
                End If
            End If
            Dim l_strbankemet As String

            l_strbankemet = p_objValues.Item("bankemet").ToString().Trim()

            ' The old day becomes a half-open range [day, next day) on VIR.OP_DATE, so rows at any
            ' time on that day match.
            If String.Compare(l_strModDateOpOld, "1") = 0 Then
                ' Each part of the day is parsed with CInt and written back, which drops leading
                ' zeros ("07" becomes "7"); a part that is not a number raises an error. The parts
                ' are then padded to two digits again below.
                l_strFilterModifSplit = Array.ConvertAll(Of String, String)(l_strModDateOd1.Split("/"c), Function(s As String) CInt(s).ToString())
                l_strFieldsSet.Append("{ts '")
                l_strFieldsSet.Append(l_strFilterModifSplit(2))
                l_strFieldsSet.Append("-")

                ' With locale 1033 the input is month/day/year, otherwise day/month/year. For an
                ' input "3/7/YYYY", locale 1033 yields {ts 'YYYY-03-07 00:00:00'} and other
                ' locales yield {ts 'YYYY-07-03 00:00:00'}.
                If GetThreadLocale() = 1033 Then
                    If l_strFilterModifSplit(0).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(0))
                    l_strFieldsSet.Append("-")
                    If l_strFilterModifSplit(1).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(1))
                Else
                    If l_strFilterModifSplit(1).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(1))
                    l_strFieldsSet.Append("-")
                    If l_strFilterModifSplit(0).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(0))
                End If
                l_strFieldsSet.Append(" 00:00:00'} ")

                l_strFilterModif.Append(" AND VIR.OP_DATE >= ")
                l_strFilterModif.Append(l_strFieldsSet)
                l_strFilterModif.Append(" AND VIR.OP_DATE < ")
                ' The next-day bound is written per dialect: "+ 1" on type 2, TIMESTAMPADD on type
                ' 3, DATEADD otherwise.
                If Dsn_FiType = 2 Then
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(" + 1 ")
                ElseIf Dsn_FiType = 3 Then
                    l_strFilterModif.Append("TIMESTAMPADD(day, 1, ")
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(")")
                Else
                    l_strFilterModif.Append("DATEADD(day, 1, ")
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(")")
                End If

                ' l_strFieldsSet is cleared here because it is reused for the new fixed date
                ' below.
                l_strFieldsSet.Remove(0, l_strFieldsSet.Length)
            ElseIf String.Compare(l_strModDateOpOld, "2") = 0 Then
                ' Both window ends must be given. With od2 = 3 and od3 = 5, rows match when
                ' OP_DATE is between three days before today and five days after it; values that
                ' are not numbers make CLng raise.
                If Not String.IsNullOrEmpty(l_strModDateOd2) And Not String.IsNullOrEmpty(l_strModDateOd3) Then
                    If Dsn_FiType = 2 Then
                        l_strFilterModif.Append("AND OP_DATE <= SYSDATE + ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        l_strFilterModif.Append(" AND OP_DATE >= SYSDATE - ")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                    ElseIf Dsn_FiType = 3 Then
                        l_strFilterModif.Append(" AND OP_DATE <= TIMESTAMPADD(day, ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        l_strFilterModif.Append(", CURRENT_DATE)")
                        l_strFilterModif.Append(" AND OP_DATE >= TIMESTAMPADD(day, -")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                        l_strFilterModif.Append(", CURRENT_DATE)")
                    Else
                        l_strFilterModif.Append(" AND OP_DATE <= DATEADD(day, ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        ' On the DATEADD dialect, today is taken as CURDATE() joined with '
                        ' 00:00:00' and converted with style 121, so the window counts from
                        ' midnight today.
                        l_strFilterModif.Append(", convert(datetime,{fn concat({fn CURDATE()},' 00:00:00')},121))")
                        l_strFilterModif.Append(" AND OP_DATE >= DATEADD(day, -")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                        l_strFilterModif.Append(", convert(datetime,{fn concat({fn CURDATE()},' 00:00:00')},121))")
                    End If

                End If
            End If

            ' The date change is built only when nd1 or nd2 has a value. The flag set at the end
            ' tells the CutOffTime calculation that the operation date was modified.
            If Not String.IsNullOrEmpty(l_strModDateNd1) Or Not String.IsNullOrEmpty(l_strModDateNd2) Then
                If String.Compare(l_strModDateOpNew, "1") = 0 Then
                    l_strFilterModifSplit = Array.ConvertAll(Of String, String)(l_strModDateNd1.Split("/"c), Function(s As String) CInt(s).ToString())
                    l_strFieldsSet.Append("{ts '")
                    l_strFieldsSet.Append(l_strFilterModifSplit(2))
                    l_strFieldsSet.Append("-")

                    If GetThreadLocale() = 1033 Then
                        If l_strFilterModifSplit(0).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(0))
                        l_strFieldsSet.Append("-")
                        If l_strFilterModifSplit(1).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(1))
                    Else
                        If l_strFilterModifSplit(1).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(1))
                        l_strFieldsSet.Append("-")
                        If l_strFilterModifSplit(0).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(0))
                    End If
                    l_strFieldsSet.Append(" 00:00:00'} ")

                    ' A fixed new day becomes OP_DATE = {ts '...'}, built the same way as the
                    ' old-day literal.
                    l_strFieldsSetBase.Append(" OP_DATE = ")
                    l_strFieldsSetBase.Append(l_strFieldsSet.ToString)
                ElseIf l_strModDateOpNew = "2" Then
                    ' An offset keeps each row's own date and adds nd2 days to it, so a value of 2
                    ' moves every matched row two days later and a negative value moves rows
                    ' earlier.
                    If Dsn_FiType = 2 Then
                        l_strFieldsSetBase.Append(" OP_DATE = OP_DATE + ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                    ElseIf Dsn_FiType = 3 Then
                        l_strFieldsSetBase.Append(" OP_DATE = TIMESTAMPADD(day, ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                        l_strFieldsSetBase.Append(", OP_DATE)")
                    Else
                        l_strFieldsSetBase.Append(" OP_DATE = DATEADD(day, ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                        l_strFieldsSetBase.Append(", OP_DATE)")
                    End If

                End If
                l_blnModifDateOp = True
            End If

            ' A single old account is matched with an N'...' literal whose quotes are doubled.
            If String.Compare(l_strModCompteOld, "1") = 0 Then
                l_strFieldsSetBaseBACup.Append(" AND ACCT_FROM = N'")
                l_strFieldsSetBaseBACup.Append(l_strModCompteOc1.Replace("'", "''"))
                l_strFieldsSetBaseBACup.Append("'")
            ElseIf String.Compare(l_strModCompteOld, "2") = 0 Then
                ' oc2 lists the accounts comma separated, each between the quotes the IN list needed: each goes as a parameter
                l_arrModCompteOc2 = Array.ConvertAll(Of String, String)(l_strModCompteOc2.Split(","c), Function(s As String) s.Trim().Trim("'"c).Replace("''", "'"))
                ' One "?" placeholder is written per listed account. For oc2 = 'A1', 'B''2' the
                ' list becomes A1 and B'2, the clause becomes ACCT_FROM in (?,?), and the values
                ' are bound as parameters just before the account UPDATE runs.
                l_strFieldsSetBaseBACup.Append(" AND ACCT_FROM in (")
                l_strFieldsSetBaseBACup.Append(String.Join(",", Enumerable.Repeat("?", l_arrModCompteOc2.Length)))
                l_strFieldsSetBaseBACup.Append(")")
            End If

            If Not String.IsNullOrEmpty(l_strOp3MdfCompte) Then
                ' With bankemet "YES" the new account's bank is looked up, and the SET clause also
                ' writes that bank into BANKEMET. If the account is not found, the SET clause
                ' stays empty and no account change is made.
                If String.Compare(l_strbankemet, "YES") = 0 Then
                    l_strSQL.Append("select AGENCE.LIBBANK from CPTE,AGENCE WHERE CPTE.CODEAGENCE = AGENCE.CODEAGENCE ")
                    l_strSQL.Append(" AND CPTE.COMPTE = N'")
                    l_strSQL.Append(l_strOp3MdfCompte.Replace("'", "''"))
                    l_strSQL.Append("'")
                    l_oCmd.CommandText = l_strSQL.ToString()
                    l_oRsCollect = l_oCmd.Execute
                    l_strSQL.Remove(0, l_strSQL.Length)

                    If Not l_oRsCollect.EOF Then
                        l_strFieldsSetBaseBACupApres.Append(" ACCT_FROM = N'")
                        l_strFieldsSetBaseBACupApres.Append(l_strOp3MdfCompte.Replace("'", "''"))
                        l_strFieldsSetBaseBACupApres.Append("', BANKEMET = N'")
                        l_strFieldsSetBaseBACupApres.Append(l_oRsCollect.Fields("LIBBANK").Value.ToString.Replace("'", "''"))
                        l_strFieldsSetBaseBACupApres.Append("'")
                    End If
                    ' The lookup recordset is only dereferenced here; l_oRsCollect is assigned
                    ' again in the per-item path.
                    l_oRsCollect = Nothing
                Else
                    l_strFieldsSetBaseBACupApres.Append(" ACCT_FROM = N'")
                    l_strFieldsSetBaseBACupApres.Append(l_strOp3MdfCompte.Replace("'", "''"))
                    l_strFieldsSetBaseBACupApres.Append("'")
                End If
            End If

            ' When goAsyncMode asks for deferral and this call is not already asynchronous,
            ' p_blnGoAsyncMode is set and the whole transactional block is skipped, so the method
            ' returns an empty string.
            If goAsyncMode(l_strRefAll, l_strRefRq, l_strRefRmv, l_strRefRequest, l_ListPayToBeSup, _
                          l_arlstRefAExtr, l_oCmd, "VIR", "VIR.IDTRSVIR", "", False) Then
                If Not p_blnAsyncMode Then
                    p_blnGoAsyncMode = True
                End If
            End If

            If p_blnGoAsyncMode = False Then
                ' The BeginTrans result is kept for FreeDbContext in the handler.
                l_lngCnt = l_oCnx.BeginTrans()

                l_lngNbTrnMdfDate = 0
                l_lngNbTrnMdfCpte = 0
                ' Selection-wide path: it needs a non-empty NB_REF_RQ, then applies the date
                ' change, then the account change, then the report, each to the whole selection at
                ' once.
                If String.Compare(l_strRefAll, "ALL") = 0 Then
                    If Not String.IsNullOrEmpty(l_strRefRq) Then
                        If l_strFieldsSetBase.Length <> 0 Then
                            ' This WHERE text is shared by the snapshot INSERT and the date
                            ' UPDATE, so both select exactly the same rows. It covers type,
                            ' entity, selection, old-date range, the statuses below 2 and 3, 5, 7,
                            ' 19, and the extra filter.
                            l_strCutOffTimeWhere.Append(" VIR.VIR_TYPE = ")
                            l_strCutOffTimeWhere.Append(p_strTypeTrans)
                            l_strCutOffTimeWhere.Append("  and VIR.VPNAME = '")
                            l_strCutOffTimeWhere.Append(Entity_Name)
                            l_strCutOffTimeWhere.Append("' and VIR.IDTRSVIR in (")
                            l_strCutOffTimeWhere.Append(l_strRefRq)
                            l_strCutOffTimeWhere.Append(") ")
                            l_strCutOffTimeWhere.Append(l_strFilterModif.ToString)
                            l_strCutOffTimeWhere.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) ")
                            l_strCutOffTimeWhere.Append(l_strFilterAdd)

                            If l_ListPayToBeSup.Length <> 0 Then
                                l_strCutOffTimeWhere.Append(" and VIR.IDTRSVIR not in (")
                                l_strCutOffTimeWhere.Append(l_ListPayToBeSup.ToString)
                                l_strCutOffTimeWhere.Append(")")
                            End If
                            ' ne pas recalculer le pdate estimé avec les changement des proformes auto pour les type paiment = 7
                            If String.Compare(p_strTypeTrans, "7") <> 0 Then

                                ' On type 1 the work table is created with its indexes inside a
                                ' Try that ignores any error, so a failure at this step does not
                                ' stop the INSERT that follows.
                                If Dsn_FiType = 1 Then
                                    Try

                                        leDefaultDatabase = ""
                                        lesAlgoDeComparaison = ""

                                        leDefaultDatabase = l_oCnx.DefaultDatabase
                                        ' The database collation is read from DATABASEPROPERTYEX
                                        ' so that the text columns of the work table are declared
                                        ' with the same collation as the database.
                                        l_oCmd.CommandText = "SELECT convert(varchar(100),DATABASEPROPERTYEX('" & leDefaultDatabase & "','collation' )) AS COLLATION"
                                        lesAlgoDeComparaison = l_oCmd.Execute().Fields(0).Value.ToString

                                        l_strTempSQL = "CREATE TABLE " & VT_TEMP() & " ( IDTRSVIR numeric(16) not null, IDBATCH numeric(16) null, VPNAME char(8) COLLATE " & lesAlgoDeComparaison & " null " & _
                                            " , STATUS smallint null, REPARTI smallint null, OP_DATE datetime null, VIR_TYPE smallint null, AMOUNT numeric(19,5) null, CURRENCY_AMOUNT char(3) COLLATE " & lesAlgoDeComparaison & " null, IDCAT NUMERIC(16) null, BANKEMET VARCHAR(8) COLLATE " & lesAlgoDeComparaison & " null, PAYEUR CHAR(8) COLLATE " & lesAlgoDeComparaison & " null, ACCT_FROM VARCHAR(50) COLLATE " & lesAlgoDeComparaison & " null, PAYE VARCHAR(35) COLLATE " & lesAlgoDeComparaison & " null, BENEF_NAME VARCHAR(35) COLLATE " & lesAlgoDeComparaison & " null )"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                        l_strTempSQL = "create index FT_VTT_PAYEUR_ACCT on " & VT_TEMP() & " (PAYEUR,ACCT_FROM)"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                        l_strTempSQL = "create index FT_VTT_PAYE_ACCT on " & VT_TEMP() & " (PAYE,ACCT_FROM)"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                        l_strTempSQL = "create index FT_VTT_CURRENCY on " & VT_TEMP() & " (VPNAME,CURRENCY_AMOUNT)"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                        l_strTempSQL = "create index FT_VTT_IDTRSVIR_STATUS on " & VT_TEMP() & " (IDTRSVIR,STATUS)"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                                        l_strTempSQL = "create index FT_VTT_IDBATCH_IDTRSVIR on " & VT_TEMP() & " (IDBATCH,IDTRSVIR)"
                                        l_oCmd.CommandText = l_strTempSQL
                                        l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                                    Catch exx As Exception
                                    End Try
                                ElseIf Dsn_FiType = 3 Then
                                    ' On type 3 the table is created as TEMPORARY only when
                                    ' missing. On other types outside 1 and 3 nothing is created
                                    ' here, and the INSERT expects VT_TEMP to exist already.
                                    l_strTempSQL = "CREATE TEMPORARY TABLE IF NOT EXISTS VT_TEMP " & _
                                        "(IDTRSVIR BIGINT UNSIGNED not null," & _
                                        "VPNAME char(8) not null," & _
                                        "STATUS Smallint not null," & _
                                        "REPARTI Smallint not null," & _
                                        "OP_DATE TIMESTAMP null," & _
                                        "VIR_TYPE Smallint null," & _
                                        "AMOUNT Decimal(19,5) null," & _
                                        "CURRENCY_AMOUNT char(3) null," & _
                                        "IDCAT BIGINT UNSIGNED null," & _
                                        "BANKEMET VARCHAR(8) null," & _
                                        "PAYEUR CHAR(8) null," & _
                                        "ACCT_FROM VARCHAR(50) null," & _
                                        "PAYE VARCHAR(35) null," & _
                                        "BENEF_NAME VARCHAR(35) null)"
                                    l_oCmd.CommandText = l_strTempSQL
                                    l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                                End If
                                ' The tag is a random number below the Random instance's hash code
                                ' masked to a non-negative value. It is stored in IDBATCH of every
                                ' copied row and later used to select them.
                                l_strRndNumber = r.Next(r.GetHashCode() And Integer.MaxValue).ToString
                                l_strSQL.Append("insert into ")
                                l_strSQL.Append(VT_TEMP())
                                ' Only IDTRSVIR and the tag are filled; the other columns of the
                                ' work table stay null.
                                l_strSQL.Append(" (IDTRSVIR, IDBATCH) SELECT VIR.IDTRSVIR," & l_strRndNumber & " FROM VIR WHERE ")
                                l_strSQL.Append(l_strCutOffTimeWhere)
                                l_oCmd.CommandText = l_strSQL.ToString
                                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                                l_strSQL.Remove(0, l_strSQL.Length)
                            End If

                            l_strSQL.Append("UPDATE ")
                            l_strSQL.Append(l_strOrderPayData)
                            l_strSQL.Append(" SET ")
                            l_strSQL.Append(l_strFieldsSetBase.ToString)
                            ' Besides the new date, any matched row in status 19 moves to status
                            ' 6, and other statuses are kept.
                            l_strSQL.Append(" , STATUS = CASE WHEN STATUS = 19 THEN 6 ELSE STATUS END ")
                            If Dsn_FiType <> 2 Then
                                If String.Compare(p_strTypeTrans, "7") = 0 Then
                                    l_strSQL.Append(" FROM ORDERPAYDATA VIR ")
                                End If
                            End If
                            l_strSQL.Append(" WHERE ")
                            l_strSQL.Append(l_strCutOffTimeWhere)
                            l_oCmd.CommandText = l_strSQL.ToString
                            l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                            l_strSQL.Remove(0, l_strSQL.Length)

                            ' l_lngNbTrnMdfDate holds the rows changed by this one UPDATE. When it
                            ' is 0, the recalculation and remise refresh are skipped.
                            l_lngNbTrnMdfDate = CLng(l_objCnt)
                            If l_lngNbTrnMdfDate <> 0 Then
                                ' ne pas recalculer le pdate estimé avec les changement des proformes auto pour les type paiment = 7
                                If String.Compare(p_strTypeTrans, "7") <> 0 Then

                                    ' The execution and value dates are recomputed for the tagged
                                    ' rows of the work table, with l_blnModifDateOp telling
                                    ' CutOffTime that the operation date changed.
                                    l_oCutOffTime._CalculDateExecutionEtValeurVirByWhere(l_oCnx, " VIR.IDTRSVIR in (SELECT IDTRSVIR FROM " & VT_TEMP() & " where IDBATCH=" & l_strRndNumber & ") ", l_blnModifDateOp)

                                    ' Remises of the same tagged rows are then refreshed; rows
                                    ' just moved from 19 to 6 can let a remise take back its last
                                    ' status.
                                    m_ReactiveRm(l_oCmd, " VIR.IDTRSVIR in (SELECT IDTRSVIR FROM " & VT_TEMP() & " where IDBATCH=" & l_strRndNumber & ") ")
                                End If
                            End If
                            ' The shared WHERE builder is cleared so the per-item path or a later
                            ' use starts empty.
                            l_strCutOffTimeWhere.Remove(0, l_strCutOffTimeWhere.Length)
                        End If

                        ' The account UPDATE uses the modifiable-flag and distribution filters,
                        ' which the date UPDATE does not, and its status list leaves out 19.
                        If l_strFieldsSetBaseBACupApres.Length <> 0 Then
                            '-- maj du compte.

                            l_strSQL.Append("UPDATE ")
                            l_strSQL.Append(l_strOrderPayData)
                            l_strSQL.Append(" SET ")
                            l_strSQL.Append(l_strFieldsSetBaseBACupApres.ToString)
                            If Dsn_FiType <> 2 Then
                                If String.Compare(p_strTypeTrans, "7") = 0 Then
                                    l_strSQL.Append(" FROM ORDERPAYDATA VIR ")
                                End If
                            End If
                            l_strSQL.Append(" WHERE VIR.VIR_TYPE = ")
                            l_strSQL.Append(p_strTypeTrans)
                            l_strSQL.Append("  and VIR.VPNAME = '")
                            l_strSQL.Append(Entity_Name)
                            l_strSQL.Append("' and VIR.IDTRSVIR in (")
                            l_strSQL.Append(l_strRefRq)
                            l_strSQL.Append(") ")
                            l_strSQL.Append(l_strFieldsSetBaseBACup.ToString)
                            l_strSQL.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) ")
                            l_strSQL.Append(l_strFilter)
                            l_strSQL.Append(l_strFilterRepart)
                            l_strSQL.Append(l_strFilterAdd)
                            '-- au besoin on exclut les lignes déjà traitées dans la liste.
                            If l_ListPayToBeSup.Length <> 0 Then
                                l_strSQL.Append(" and VIR.IDTRSVIR not in (")
                                l_strSQL.Append(l_ListPayToBeSup.ToString)
                                l_strSQL.Append(")")
                            End If

                            ' Parameters are appended only when the old-account list was used, in
                            ' the same order as the "?" placeholders, each as an input string of
                            ' up to 50 characters.
                            If l_arrModCompteOc2 IsNot Nothing Then
                                For l_iIdx = 0 To UBound(l_arrModCompteOc2)
                                    l_oCmd.Parameters.Append(l_oCmd.CreateParameter("ACCT_FROM" & l_iIdx, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, l_arrModCompteOc2(l_iIdx)))
                                Next
                            End If
                            l_oCmd.CommandText = l_strSQL.ToString
                            l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                            ' All parameters are then deleted from the last index down, so later
                            ' statements run on this command carry no leftover parameters.
                            For l_iIdx = l_oCmd.Parameters.Count - 1 To 0 Step -1
                                l_oCmd.Parameters.Delete(l_iIdx)
                            Next
                            l_strSQL.Remove(0, l_strSQL.Length)
                            l_lngNbTrnMdfCpte = CLng(l_objCnt)
                        End If

                        ' The report runs only when something changed and Gen_Rpt is set; its
                        ' output goes into l_strListPayToBeSup, which becomes the return value.
                        If (l_lngNbTrnMdfCpte <> 0 Or l_lngNbTrnMdfDate <> 0) AndAlso Gen_Rpt Then
                            If String.Compare(p_strTypeTrans, "7") = 0 Then
                                l_strSQL.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,OP_DATE,ACCT_FROM,CURRENCY_AMOUNT,STATUS FROM ")
                                l_strSQL.Append(l_strOrderPayData)
                                If Dsn_FiType <> 2 Then
                                    l_strSQL.Append(" VIR ")
                                End If
                                l_strSQL.Append(" WHERE VIR_TYPE = ")
                                l_strSQL.Append(p_strTypeTrans)
                                l_strSQL.Append("  and VIR.VPNAME = '")
                                l_strSQL.Append(Entity_Name)
                                l_strSQL.Append("' and VIR.IDTRSVIR in (")
                                l_strSQL.Append(l_strRefRq)
                                l_strSQL.Append(") ")
                                ' The flag and distribution filters are added to the report only
                                ' when accounts changed, to match the filter of the account
                                ' UPDATE.
                                If l_lngNbTrnMdfCpte <> 0 Then
                                    l_strSQL.Append(l_strFilter)
                                    l_strSQL.Append(l_strFilterRepart)
                                End If
                                l_strSQL.Append(l_strFilterAdd)
                                If l_ListPayToBeSup.Length <> 0 Then
                                    l_strSQL.Append(" and VIR.IDTRSVIR not in (")
                                    l_strSQL.Append(l_ListPayToBeSup.ToString)
                                    l_strSQL.Append(")")
                                End If
                            Else
                                ' For non-7 types the report joins PROFIL_PAY on IDPROFIL to
                                ' supply PROFORMNAME and BANKEMET, which m_GenRptMdf passes on to
                                ' m_UpdateStatus.
                                l_strSQL.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,OP_DATE,ACCT_FROM,CURRENCY_AMOUNT,STATUS,PROFORMNAME,BANKEMET FROM VIR,PROFIL_PAY ")
                                l_strSQL.Append(" WHERE VIR.IDPROFIL = PROFIL_PAY.IDPROFIL AND VIR_TYPE = ")
                                l_strSQL.Append(p_strTypeTrans)
                                l_strSQL.Append("  and VIR.VPNAME = '")
                                l_strSQL.Append(Entity_Name)
                                l_strSQL.Append("' and VIR.IDTRSVIR in (")
                                l_strSQL.Append(l_strRefRq)
                                l_strSQL.Append(") ")
                                If l_lngNbTrnMdfCpte <> 0 Then
                                    l_strSQL.Append(l_strFilter)
                                    l_strSQL.Append(l_strFilterRepart)
                                End If
                                l_strSQL.Append(l_strFilterAdd)
                                If l_ListPayToBeSup.Length <> 0 Then
                                    l_strSQL.Append(" and VIR.IDTRSVIR not in (")
                                    l_strSQL.Append(l_ListPayToBeSup.ToString)
                                    l_strSQL.Append(")")
                                End If
                            End If
                            m_GenRptMdf(l_strSQL.ToString, l_oCmd, l_strListPayToBeSup, l_strbankemet, p_strTypeTrans)
                        End If
                    End If
                Else
                    ' On met en mode modifier toutes les lignes cochées par l'utilisateur.
                    For l_lngCountArr = 1 To UBound(l_arlstRefAExtr)
                        ' Per-item path: ids are taken from l_arlstRefAExtr starting at index 1,
                        ' each entry's text after its first '=', and the same 2500-character
                        ' chunking as the other bulk actions is used.
                        l_lngCountIn = l_arlstRefAExtr(l_lngCountArr).IndexOf("="c)
                        If l_ListPayToBeSup.Length = 0 Then
                            l_ListPayToBeSup.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        Else
                            l_ListPayToBeSup.Append(",")
                            l_ListPayToBeSup.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        End If

                        ' Each chunk runs the date UPDATE, the account UPDATE and the report for
                        ' the ids gathered so far, then the id list is cleared.
                        If l_ListPayToBeSup.Length > 2500 Or l_lngCountArr = UBound(l_arlstRefAExtr) Then
                            If l_strFieldsSetBase.Length <> 0 Then
                                l_strSQL.Append("UPDATE ")
                                l_strSQL.Append(l_strOrderPayData)
                                l_strSQL.Append(" SET ")
                                l_strSQL.Append(l_strFieldsSetBase.ToString)
                                l_strSQL.Append(" , STATUS = CASE WHEN STATUS = 19 THEN 6 ELSE STATUS END ")

                                ' This WHERE text is built per chunk from the chunk's ids, and it
                                ' is used both for the pre-read of ids and for the date UPDATE.
                                l_strCutOffTimeWhere.Append(" VIR.VIR_TYPE = ")
                                l_strCutOffTimeWhere.Append(p_strTypeTrans)
                                l_strCutOffTimeWhere.Append("  and VIR.VPNAME = '")
                                l_strCutOffTimeWhere.Append(Entity_Name)
                                l_strCutOffTimeWhere.Append("' and VIR.IDTRSVIR in (")
                                l_strCutOffTimeWhere.Append(l_ListPayToBeSup.ToString)
                                l_strCutOffTimeWhere.Append(") ")
                                l_strCutOffTimeWhere.Append(l_strFilterModif.ToString)
                                l_strCutOffTimeWhere.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7 or VIR.STATUS = 19) ")
                                l_strCutOffTimeWhere.Append(l_strFilterAdd)
                                If Dsn_FiType <> 2 Then
                                    If String.Compare(p_strTypeTrans, "7") = 0 Then
                                        l_strSQL.Append(" FROM ORDERPAYDATA VIR ")
                                    End If
                                End If
                                l_strSQL.Append(" WHERE ")
                                l_strSQL.Append(l_strCutOffTimeWhere)
                                ' For non-7 types the matching ids are read into l_oRsCollect
                                ' before the UPDATE, so the loop below has the rows even after
                                ' their date and status change.
                                If String.Compare(p_strTypeTrans, "7") <> 0 Then
                                    ' les virements modifiés sont lus avant que la mise à jour ne change la date et l'état qui les choisissent
                                    l_oCmd.CommandText = "SELECT VIR.IDTRSVIR FROM VIR WHERE " & l_strCutOffTimeWhere.ToString
                                    l_oRsCollect = l_oCmd.Execute
                                End If
                                l_oCmd.CommandText = l_strSQL.ToString
                                l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                                l_strSQL.Remove(0, l_strSQL.Length)

                                ' The date count is a running total over chunks, and the test
                                ' below uses that total, so a later chunk goes through the
                                ' recalculation step whenever an earlier chunk changed rows.
                                l_lngNbTrnMdfDate = l_lngNbTrnMdfDate + CLng(l_objCnt)
                                If l_lngNbTrnMdfDate <> 0 Then
                                    ' ne pas recalculer le pdate estimé avec les changement des proformes auto pour les type paiment = 7
                                    If String.Compare(p_strTypeTrans, "7") <> 0 Then

                                        ' The execution dates are recomputed one row at a time,
                                        ' with a WHERE on that row's IDTRSVIR.
                                        Do While Not l_oRsCollect.EOF
                                            l_oCutOffTime._CalculDateExecutionEtValeurVirByWhere(l_oCnx, " VIR.IDTRSVIR = " & l_oRsCollect.Fields("IDTRSVIR").Value.ToString, l_blnModifDateOp)
                                            l_oRsCollect.MoveNext()
                                        Loop

                                        ' The remise refresh uses the chunk's whole id list rather
                                        ' than the pre-read rows.
                                        m_ReactiveRm(l_oCmd, " VIR.IDTRSVIR in (" & l_ListPayToBeSup.ToString & ")")
                                    End If
                                End If
                                l_strCutOffTimeWhere.Remove(0, l_strCutOffTimeWhere.Length)
                            End If

                            ' The chunk's account UPDATE mirrors the selection-wide one, with
                            ' IDTRSVIR limited to the chunk's ids and the same parameter binding
                            ' and cleanup.
                            If l_strFieldsSetBaseBACupApres.Length <> 0 Then
                                '-- maj du compte.

                                l_strSQL.Append("UPDATE ")
                                l_strSQL.Append(l_strOrderPayData)
                                l_strSQL.Append(" SET ")
                                l_strSQL.Append(l_strFieldsSetBaseBACupApres.ToString)
                                If Dsn_FiType <> 2 Then
                                    If String.Compare(p_strTypeTrans, "7") = 0 Then
                                        l_strSQL.Append(" FROM ORDERPAYDATA VIR ")
                                    End If
                                End If
                                l_strSQL.Append(" WHERE VIR.VIR_TYPE = ")
                                l_strSQL.Append(p_strTypeTrans)
                                l_strSQL.Append("  and VIR.VPNAME = '")
                                l_strSQL.Append(Entity_Name)
                                l_strSQL.Append("' and VIR.IDTRSVIR in (")
                                l_strSQL.Append(l_ListPayToBeSup.ToString)
                                l_strSQL.Append(") ")
                                l_strSQL.Append(l_strFieldsSetBaseBACup.ToString)
                                l_strSQL.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) ")
                                l_strSQL.Append(l_strFilter)
                                l_strSQL.Append(l_strFilterRepart)
                                l_strSQL.Append(l_strFilterAdd)
                                If l_arrModCompteOc2 IsNot Nothing Then
                                    For l_iIdx = 0 To UBound(l_arrModCompteOc2)
                                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("ACCT_FROM" & l_iIdx, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, l_arrModCompteOc2(l_iIdx)))
                                    Next
                                End If
                                l_oCmd.CommandText = l_strSQL.ToString
                                l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                                For l_iIdx = l_oCmd.Parameters.Count - 1 To 0 Step -1
                                    l_oCmd.Parameters.Delete(l_iIdx)
                                Next
                                l_strSQL.Remove(0, l_strSQL.Length)
                                l_lngNbTrnMdfCpte = l_lngNbTrnMdfCpte + CLng(l_objCnt)
                            End If

                            ' The report for a chunk is added to the same output builder, so the
                            ' returned XML holds one <mdf> element per chunk that changed rows.
                            If (l_lngNbTrnMdfCpte <> 0 Or l_lngNbTrnMdfDate <> 0) AndAlso Gen_Rpt Then
                                If String.Compare(p_strTypeTrans, "7") = 0 Then
                                    l_strSQL.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,OP_DATE,ACCT_FROM,CURRENCY_AMOUNT,STATUS FROM ")
                                    l_strSQL.Append(l_strOrderPayData)
                                    If Dsn_FiType <> 2 Then
                                        l_strSQL.Append(" VIR ")
                                    End If
                                    l_strSQL.Append(" WHERE VIR.VIR_TYPE = ")
                                    l_strSQL.Append(p_strTypeTrans)
                                    l_strSQL.Append("  and VIR.VPNAME = '")
                                    l_strSQL.Append(Entity_Name)
                                    l_strSQL.Append("' and VIR.IDTRSVIR in (")
                                    l_strSQL.Append(l_ListPayToBeSup.ToString)
                                    l_strSQL.Append(") ")
                                    If l_lngNbTrnMdfCpte <> 0 Then
                                        l_strSQL.Append(l_strFilter)
                                        l_strSQL.Append(l_strFilterRepart)
                                    End If
                                    l_strSQL.Append(l_strFilterAdd)
                                Else
                                    l_strSQL.Append(" SELECT IDTRSVIR,REFERENCE,AMOUNT,OP_DATE,ACCT_FROM,CURRENCY_AMOUNT,STATUS,PROFORMNAME,BANKEMET FROM VIR,PROFIL_PAY ")
                                    l_strSQL.Append(" WHERE VIR.IDPROFIL = PROFIL_PAY.IDPROFIL AND VIR.VIR_TYPE = ")
                                    l_strSQL.Append(p_strTypeTrans)
                                    l_strSQL.Append("  and VIR.VPNAME = '")
                                    l_strSQL.Append(Entity_Name)
                                    l_strSQL.Append("' and VIR.IDTRSVIR in (")
                                    l_strSQL.Append(l_ListPayToBeSup.ToString)
                                    l_strSQL.Append(") ")
                                    If l_lngNbTrnMdfCpte <> 0 Then
                                        l_strSQL.Append(l_strFilter)
                                        l_strSQL.Append(l_strFilterRepart)
                                    End If
                                    l_strSQL.Append(l_strFilterAdd)
                                End If
                                m_GenRptMdf(l_strSQL.ToString, l_oCmd, l_strListPayToBeSup, l_strbankemet, p_strTypeTrans)
                                l_strSQL.Remove(0, l_strSQL.Length)
                            End If
                            ' The id list is cleared after each flush, whether or not any UPDATE
                            ' ran for that chunk.
                            l_ListPayToBeSup.Remove(0, l_ListPayToBeSup.Length)
                        End If
                    Next
                End If

                ' The summary tags follow the report elements, and <idbatch> is read from the
                ' IDBATCH key.
                If Gen_Rpt Then
                    l_strListPayToBeSup.Append("<ndate>")
                    l_strListPayToBeSup.Append(l_lngNbTrnMdfDate.ToString)
                    l_strListPayToBeSup.Append("</ndate>")

                    l_strListPayToBeSup.Append("<nacct>")
                    l_strListPayToBeSup.Append(l_lngNbTrnMdfCpte.ToString)
                    l_strListPayToBeSup.Append("</nacct>")

                    l_strListPayToBeSup.Append("<idbatch>")
                    l_strListPayToBeSup.Append(p_objValues.Item("IDBATCH").ToString)
                    l_strListPayToBeSup.Append("</idbatch>")
                End If

                ' The commit comes before the outputs are set, so p_lngNbTrnMdf is the sum of
                ' account and date changes, and a row that got both is counted twice.
                l_oCnx.CommitTrans()
                p_lngNbTrnMdf = l_lngNbTrnMdfCpte + l_lngNbTrnMdfDate
            End If

            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strFieldsSet = Nothing
            l_strFieldsSetBase = Nothing
            l_strFieldsSetBaseBACup = Nothing
            l_strFieldsSetBaseBACupApres = Nothing
            l_ListPayToBeSup = Nothing
            l_strSQL = Nothing

            ' l_strListPayToBeSup was not cleared above, so it is still available to be returned
            ' here.
            ImplMdfMasse = l_strListPayToBeSup.ToString

        Catch Ex As Exception
            l_strFieldsSet = Nothing
            l_strFieldsSetBase = Nothing
            l_strFieldsSetBaseBACup = Nothing
            l_strFieldsSetBaseBACupApres = Nothing
            l_ListPayToBeSup = Nothing
            l_strSQL = Nothing
            ' l_oRsCollect is handed to FreeDbContext because it may still be open from the
            ' account lookup or the per-item pre-read.
            FreeDbContext(l_oRsCollect, l_oCmd, l_oCnx, l_lngCnt)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15003]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15003]" & Ex.Message)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Applies the operation-date and motif changes to the rows of one batch (p_lngIdBatch) that
    ''' are in status 6 for this entity. The criteria and new values come from the "...rm" keys of
    ''' p_objValues, and all work runs in one transaction. The report of affected remises is built
    ''' before any change, then the date UPDATE runs with a per-row cutoff recalculation, then the
    ''' motif UPDATE. The return value is the report XML when Gen_Rpt is set, and p_lngNbTrnMdf gets
    ''' the sum of both counts.
    ''' </summary>
    Public Function ImplMdfMasseRm(ByRef p_objValues As REQUESTDATA, _
                                     ByVal p_lngIdBatch As Long, _
                                     ByRef p_lngNbTrnMdf As Long) As String
        Dim l_strFilterModif As New StringBuilder("", 1024)
        Dim l_strFilterModifSplit() As String
        Dim l_strFieldsSet As New StringBuilder("", 256)
        Dim l_strFieldsSetBase As New StringBuilder("", 256)
        Dim l_strFieldsSetBaseBACup As New StringBuilder("", 128)
        Dim l_strFieldsSetBaseBACupApres As New StringBuilder("", 128)
        Dim l_oRsCollect As ADODB.Recordset = Nothing
        Dim l_intNBError As Integer = 0
        Dim l_strSQL As New StringBuilder("", 512)
        Dim l_strListPayToBeMdf As New StringBuilder("", 4096)
        Dim l_lngNbTrnMdfDate As Long
        Dim l_lngNbTrnMdfMotif As Long
        Dim l_objCnt As Object = Nothing
        Dim l_strFilterAdd As String = ""
        Dim l_oCnx As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_blnModifDateOp As Boolean = False
        Dim l_oCutOffTime As CutOffTime = New CutOffTime
        Dim l_strCutOffTimeWhere As New StringBuilder("", 512)

        ImplMdfMasseRm = ""

        Try
            l_oCutOffTime.EntityName = Entity_Name
            l_oCutOffTime.UserName = User_Name
            l_oCutOffTime.FullUserName = FullUser_Name
            l_oCutOffTime.Dsn_Fi = Dsn_Fi

            ' The count is reset before any database work, so a failure leaves it at 0.
            p_lngNbTrnMdf = 0

            Dim l_strModDateOpOld As String
            Dim l_strModDateOd1 As String = ""
            Dim l_strModDateOd2 As String = ""
            Dim l_strModDateOd3 As String = ""
            Dim l_strModDateOpNew As String
            Dim l_strModDateNd1 As String = ""
            Dim l_strModDateNd2 As String = ""
            Dim l_MotifActive As String
            Dim l_strMotifOld As String = ""
            Dim l_strMotifNew As String = ""

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            ' As in ImplMdfMasse, type 1 reads uncommitted data within this transaction.
            If Dsn_FiType = 1 Then
                l_oCnx.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oCnx.Open(Dsn_Fi)

            InitConnection(l_oCnx)

            l_oCmd.ActiveConnection = l_oCnx
            ' modmassfilterrm is optional raw SQL appended to every filter below, so it must begin
            ' with its own connector.
            If Not p_objValues.Item("modmassfilterrm") Is Nothing Then
                l_strFilterAdd = p_objValues.Item("modmassfilterrm").ToString()
            End If

            'Modification de la date d'operation
            '------------------------------------
            l_strModDateOpOld = p_objValues.Item("olddaterm").ToString

            If String.Compare(l_strModDateOpOld, "1") = 0 Then
                l_strModDateOd1 = p_objValues.Item("od1rm").ToString().Trim
            ElseIf String.Compare(l_strModDateOpOld, "2") = 0 Then
                l_strModDateOd2 = p_objValues.Item("od2rm").ToString().Trim
                l_strModDateOd3 = p_objValues.Item("od3rm").ToString().Trim
            End If

            l_strModDateOpNew = p_objValues.Item("newdaterm").ToString
            If String.Compare(l_strModDateOpNew, "1") = 0 Then
                l_strModDateNd1 = p_objValues.Item("nd1rm").ToString().Trim
            ElseIf String.Compare(l_strModDateOpNew, "2") = 0 Then
                l_strModDateNd2 = p_objValues.Item("nd2rm").ToString().Trim
            End If

            'Modification de motif

            l_MotifActive = p_objValues.Item("activemotifrm").ToString

            ' The old-motif criterion applies only when activemotifrm is "1". newmotifrm is always
            ' read, and an empty value means the motif is not changed.
            If String.Compare(l_MotifActive, "1") = 0 Then
                l_strMotifOld = p_objValues.Item("oldmotifrm").ToString().Trim
            End If
            l_strMotifNew = p_objValues.Item("newmotifrm").ToString().Trim

            ' The old-day range and the relative window are built exactly as in ImplMdfMasse, with
            ' the same locale rule for day/month order.
            If String.Compare(l_strModDateOpOld, "1") = 0 Then
                l_strFilterModifSplit = Array.ConvertAll(Of String, String)(l_strModDateOd1.Split("/"c), Function(s As String) CInt(s).ToString())
                l_strFieldsSet.Append("{ts '")
                l_strFieldsSet.Append(l_strFilterModifSplit(2))
                l_strFieldsSet.Append("-")

                If GetThreadLocale() = 1033 Then
                    If l_strFilterModifSplit(0).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(0))
                    l_strFieldsSet.Append("-")
                    If l_strFilterModifSplit(1).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(1))
                Else
                    If l_strFilterModifSplit(1).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(1))
                    l_strFieldsSet.Append("-")
                    If l_strFilterModifSplit(0).Length = 1 Then
                        l_strFieldsSet.Append("0")
                    End If
                    l_strFieldsSet.Append(l_strFilterModifSplit(0))
                End If
                l_strFieldsSet.Append(" 00:00:00'} ")

                l_strFilterModif.Append(" AND VIR.OP_DATE >= ")
                l_strFilterModif.Append(l_strFieldsSet)
                l_strFilterModif.Append(" AND VIR.OP_DATE < ")
                If Dsn_FiType = 2 Then
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(" + 1 ")
                ElseIf Dsn_FiType = 3 Then
                    l_strFilterModif.Append("TIMESTAMPADD(day, 1, ")
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(")")
                Else
                    l_strFilterModif.Append("DATEADD(day, 1, ")
                    l_strFilterModif.Append(l_strFieldsSet.ToString)
                    l_strFilterModif.Append(")")
                End If

                l_strFieldsSet.Remove(0, l_strFieldsSet.Length)
            ElseIf String.Compare(l_strModDateOpOld, "2") = 0 Then
                If Not String.IsNullOrEmpty(l_strModDateOd2) And Not String.IsNullOrEmpty(l_strModDateOd3) Then
                    If Dsn_FiType = 2 Then
                        l_strFilterModif.Append("AND OP_DATE <= SYSDATE + ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        l_strFilterModif.Append(" AND OP_DATE >= SYSDATE - ")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                    ElseIf Dsn_FiType = 3 Then
                        l_strFilterModif.Append(" AND OP_DATE <= TIMESTAMPADD(day, ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        l_strFilterModif.Append(", CURRENT_DATE)")
                        l_strFilterModif.Append(" AND OP_DATE >= TIMESTAMPADD(day, -")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                        l_strFilterModif.Append(", CURRENT_DATE)")
                    Else
                        l_strFilterModif.Append(" AND OP_DATE <= DATEADD(day, ")
                        l_strFilterModif.Append(CLng(l_strModDateOd3))
                        l_strFilterModif.Append(", convert(datetime,{fn concat({fn CURDATE()},' 00:00:00')},121))")
                        l_strFilterModif.Append(" AND OP_DATE >= DATEADD(day, -")
                        l_strFilterModif.Append(CLng(l_strModDateOd2))
                        l_strFilterModif.Append(", convert(datetime,{fn concat({fn CURDATE()},' 00:00:00')},121))")
                    End If

                End If
            End If

            If Not String.IsNullOrEmpty(l_strModDateNd1) Or Not String.IsNullOrEmpty(l_strModDateNd2) Then
                If String.Compare(l_strModDateOpNew, "1") = 0 Then
                    l_strFilterModifSplit = Array.ConvertAll(Of String, String)(l_strModDateNd1.Split("/"c), Function(s As String) CInt(s).ToString())
                    l_strFieldsSet.Append("{ts '")
                    l_strFieldsSet.Append(l_strFilterModifSplit(2))
                    l_strFieldsSet.Append("-")

                    If GetThreadLocale() = 1033 Then
                        If l_strFilterModifSplit(0).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(0))
                        l_strFieldsSet.Append("-")
                        If l_strFilterModifSplit(1).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(1))
                    Else
                        If l_strFilterModifSplit(1).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(1))
                        l_strFieldsSet.Append("-")
                        If l_strFilterModifSplit(0).Length = 1 Then
                            l_strFieldsSet.Append("0")
                        End If
                        l_strFieldsSet.Append(l_strFilterModifSplit(0))
                    End If
                    l_strFieldsSet.Append(" 00:00:00'} ")

                    l_strFieldsSetBase.Append(" OP_DATE = ")
                    l_strFieldsSetBase.Append(l_strFieldsSet.ToString)

                ElseIf l_strModDateOpNew = "2" Then
                    If Dsn_FiType = 2 Then
                        l_strFieldsSetBase.Append(" OP_DATE = OP_DATE + ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                    ElseIf Dsn_FiType = 3 Then
                        l_strFieldsSetBase.Append(" OP_DATE = TIMESTAMPADD(day, ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                        l_strFieldsSetBase.Append(", OP_DATE)")
                    Else
                        l_strFieldsSetBase.Append(" OP_DATE = DATEADD(day, ")
                        l_strFieldsSetBase.Append(CLng(l_strModDateNd2))
                        l_strFieldsSetBase.Append(", OP_DATE)")
                    End If

                End If
                l_blnModifDateOp = True
            End If

            ' The old motif is matched with an N'...' literal whose quotes are doubled, and the
            ' same holds for the new motif in the SET clause.
            If String.Compare(l_MotifActive, "1") = 0 Then
                l_strFieldsSetBaseBACup.Append(" AND MOTIF = N'")
                l_strFieldsSetBaseBACup.Append(l_strMotifOld.Replace("'", "''"))
                l_strFieldsSetBaseBACup.Append("'")
            End If
            If Not String.IsNullOrEmpty(l_strMotifNew) Then
                l_strFieldsSetBaseBACupApres.Append(" MOTIF = N'")
                l_strFieldsSetBaseBACupApres.Append(l_strMotifNew.Replace("'", "''"))
                l_strFieldsSetBaseBACupApres.Append("'")
            End If

            ' The BeginTrans result is kept in l_intNBError and passed to FreeDbContext if an
            ' error occurs.
            l_intNBError = l_oCnx.BeginTrans()

            l_lngNbTrnMdfDate = 0
            l_lngNbTrnMdfMotif = 0

            ' The report runs before both UPDATEs, so it lists the remises that match the old date
            ' or the old motif. UNION merges the two grouped queries and removes duplicate lines.
            If Gen_Rpt Then
                l_strSQL.Append(" SELECT VIR.IDREMISE,REMISE.LIB_REMISE,COUNT(*) AS CN FROM VIR,REMISE ")
                l_strSQL.Append(" WHERE VIR.IDREMISE = REMISE.IDREMISE AND VIR.VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("' ")
                l_strSQL.Append(l_strFilterModif.ToString)
                l_strSQL.Append(" and VIR.STATUS = 6 ")
                l_strSQL.Append(l_strFilterAdd)
                l_strSQL.Append(" and VIR.IDBATCH = ")
                l_strSQL.Append(p_lngIdBatch.ToString)
                l_strSQL.Append(" GROUP BY VIR.IDREMISE,REMISE.LIB_REMISE UNION ")
                l_strSQL.Append(" SELECT VIR.IDREMISE,REMISE.LIB_REMISE,COUNT(*) AS CN FROM VIR,REMISE ")
                l_strSQL.Append(" WHERE VIR.IDREMISE = REMISE.IDREMISE AND VIR.VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("' ")
                l_strSQL.Append(l_strFieldsSetBaseBACup.ToString)
                l_strSQL.Append(" and VIR.STATUS = 6 ")
                l_strSQL.Append(l_strFilterAdd)
                l_strSQL.Append(" and VIR.IDBATCH = ")
                l_strSQL.Append(p_lngIdBatch.ToString)
                l_strSQL.Append(" GROUP BY VIR.IDREMISE,REMISE.LIB_REMISE")

                m_GenRptMdfRm(l_strSQL.ToString, l_oCmd, l_strListPayToBeMdf)
                l_strSQL.Remove(0, l_strSQL.Length)
            End If
            ' Only batch rows in status 6 for this entity are moved; no status is changed here.
            If l_strFieldsSetBase.Length <> 0 Then
                l_strSQL.Append("UPDATE VIR SET ")
                l_strSQL.Append(l_strFieldsSetBase.ToString)

                l_strCutOffTimeWhere.Append(" VIR.VPNAME = '")
                l_strCutOffTimeWhere.Append(Entity_Name)
                l_strCutOffTimeWhere.Append("' ")
                l_strCutOffTimeWhere.Append(l_strFilterModif.ToString)
                l_strCutOffTimeWhere.Append(" and VIR.STATUS = 6 ")
                l_strCutOffTimeWhere.Append(l_strFilterAdd)
                l_strCutOffTimeWhere.Append(" and VIR.IDBATCH = ")
                l_strCutOffTimeWhere.Append(p_lngIdBatch.ToString)

                l_strSQL.Append(" WHERE ")
                l_strSQL.Append(l_strCutOffTimeWhere)
                ' les virements modifiés sont lus avant que la mise à jour ne change la date qui les choisit
                l_oCmd.CommandText = "SELECT VIR.IDTRSVIR FROM VIR WHERE " & l_strCutOffTimeWhere.ToString
                ' The ids are read before the UPDATE, because the old-date filter no longer
                ' matches once OP_DATE has changed.
                l_oRsCollect = l_oCmd.Execute
                l_oCmd.CommandText = l_strSQL.ToString
                l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                l_strSQL.Remove(0, l_strSQL.Length)

                l_lngNbTrnMdfDate = CLng(l_objCnt)

                ' The cutoff dates are recomputed one row at a time, and only when the UPDATE
                ' changed at least one row.
                If l_lngNbTrnMdfDate <> 0 Then
                    Do While Not l_oRsCollect.EOF
                        l_oCutOffTime._CalculDateExecutionEtValeurVirByWhere(l_oCnx, " VIR.IDTRSVIR = " & l_oRsCollect.Fields("IDTRSVIR").Value.ToString, l_blnModifDateOp)
                        l_oRsCollect.MoveNext()
                    Loop
                End If
                l_strCutOffTimeWhere.Remove(0, l_strCutOffTimeWhere.Length)
            End If

            ' The motif UPDATE ignores the old-date criterion and uses only the old motif, status
            ' 6, the extra filter and the batch.
            If l_strFieldsSetBaseBACupApres.Length <> 0 Then
                l_strSQL.Append("UPDATE VIR SET ")
                l_strSQL.Append(l_strFieldsSetBaseBACupApres.ToString)
                l_strSQL.Append(" WHERE VIR.VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("' ")
                l_strSQL.Append(l_strFieldsSetBaseBACup.ToString)
                l_strSQL.Append(" and VIR.STATUS = 6 ")
                l_strSQL.Append(l_strFilterAdd)
                l_strSQL.Append(" and VIR.IDBATCH = ")
                l_strSQL.Append(p_lngIdBatch.ToString)
                l_oCmd.CommandText = l_strSQL.ToString
                l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                l_strSQL.Remove(0, l_strSQL.Length)
                l_lngNbTrnMdfMotif = CLng(l_objCnt)
            End If

            If Gen_Rpt Then

                l_strListPayToBeMdf.Append("<ndate>")
                l_strListPayToBeMdf.Append(l_lngNbTrnMdfDate.ToString)
                l_strListPayToBeMdf.Append("</ndate>")

                l_strListPayToBeMdf.Append("<nmotif>")
                l_strListPayToBeMdf.Append(l_lngNbTrnMdfMotif.ToString)
                l_strListPayToBeMdf.Append("</nmotif>")

                l_strListPayToBeMdf.Append("<idbatch>")
                l_strListPayToBeMdf.Append(p_lngIdBatch.ToString)
                l_strListPayToBeMdf.Append("</idbatch>")
            End If

            ' p_lngNbTrnMdf adds both counts, so a row whose date and motif both changed counts
            ' twice.
            l_oCnx.CommitTrans()
            p_lngNbTrnMdf = l_lngNbTrnMdfMotif + l_lngNbTrnMdfDate

            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strFieldsSet = Nothing
            l_strFieldsSetBase = Nothing
            l_strFieldsSetBaseBACup = Nothing
            l_strFieldsSetBaseBACupApres = Nothing
            l_strSQL = Nothing

            ImplMdfMasseRm = l_strListPayToBeMdf.ToString

        Catch Ex As Exception
            l_strFieldsSet = Nothing
            l_strFieldsSetBase = Nothing
            l_strFieldsSetBaseBACup = Nothing
            l_strFieldsSetBaseBACupApres = Nothing
            l_strSQL = Nothing
            FreeDbContext(l_oRsCollect, l_oCmd, l_oCnx, l_intNBError)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15005]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15005]" & Ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Applies single-row edits to one VIR row, identified by p_lngIdVir and Entity_Name, from keys
    ''' of the form "COLUMN (s)" for text or "COLUMN (d)" for a date, then writes a STATUS_VIR
    ''' history row with IDCAUSE 2 when the row was updated. With p_iTypeMod = 0, a MOTIF edit
    ''' requires a status other than 8 and an OP_DATE edit requires a status below 6. It returns
    ''' True after the commit; errors are raised with code 15008.
    ''' </summary>
    Public Function ImplMdfValTrn(ByRef p_objValues As REQUESTDATA, _
                                  ByVal p_lngIdVir As Long, _
          Optional ByVal p_iTypeMod As Short = 0) As Boolean

        Dim l_oCnx As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_strSQL As New StringBuilder("", 512)
        Dim l_strWhere As New StringBuilder("", 256)
        Dim l_oEnum As IEnumerator
        Dim keySplit() As String
        Dim valueSplit() As String
        Dim l_lngCnt As Integer = 0
        Dim l_oRsTmp As ADODB.Recordset = Nothing
        Dim l_objNbVir As Object = Nothing

        ImplMdfValTrn = False
        Try
            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)

            InitConnection(l_oCnx)

            l_oCmd.ActiveConnection = l_oCnx

            l_lngCnt = l_oCnx.BeginTrans()

            l_strSQL.Append("UPDATE VIR SET ")
            l_oEnum = p_objValues.Keys.GetEnumerator
            Do While l_oEnum.MoveNext
                ' Keys are split on spaces, so every key needs a type marker after its column
                ' name; a key without a space has no second part and makes the call fail.
                keySplit = l_oEnum.Current.ToString.Split(New Char() {" "c})

                If String.Compare(keySplit(1), "(s)") = 0 Then
                    ' "UPDATE VIR SET " is exactly 15 characters, so a comma is written only after
                    ' the first assignment. The first column gives "UPDATE VIR SET A=N'x'" and the
                    ' second adds ",B=...".
                    If l_strSQL.Length > 15 Then
                        l_strSQL.Append(",")
                    End If
                    l_strSQL.Append(keySplit(0))
                    l_strSQL.Append("=N'")
                    ' A Nothing value becomes an empty N'' literal. Other values have their quotes
                    ' doubled.
                    If Not p_objValues.Item(l_oEnum.Current) Is Nothing Then
                        l_strSQL.Append(p_objValues.Item(l_oEnum.Current).ToString.Replace("'", "''"))
                    End If
                    l_strSQL.Append("'")
                    ' These status guards go into l_strWhere, so an edit to a row in a blocked
                    ' status updates nothing and no history row is written.
                    If p_iTypeMod = 0 Then
                        If String.Compare(keySplit(0), "MOTIF") = 0 Then
                            l_strWhere.Append(" AND STATUS <> 8 ")
                        End If
                    End If

                ElseIf String.Compare(keySplit(1), "(d)") = 0 Then
                    If l_strSQL.Length > 15 Then
                        l_strSQL.Append(",")
                    End If
                    l_strSQL.Append(keySplit(0))
                    l_strSQL.Append("=")

                    ' A date value is read as three '/' parts without a numeric check, ordered by
                    ' locale as elsewhere, with one-digit parts padded to two. At least one (s) or
                    ' (d) key must be present, otherwise the SET list is empty.
                    valueSplit = p_objValues.Item(l_oEnum.Current).ToString.Split(New Char() {"/"c})
                    l_strSQL.Append("{ts '")
                    l_strSQL.Append(valueSplit(2))
                    l_strSQL.Append("-")

                    If GetThreadLocale() = 1033 Then
                        If valueSplit(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(valueSplit(0))
                        l_strSQL.Append("-")
                        If valueSplit(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(valueSplit(1))
                    Else
                        If valueSplit(1).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(valueSplit(1))
                        l_strSQL.Append("-")
                        If valueSplit(0).Length = 1 Then
                            l_strSQL.Append("0")
                        End If
                        l_strSQL.Append(valueSplit(0))
                    End If
                    l_strSQL.Append(" 00:00:00'} ")

                    If p_iTypeMod = 0 Then
                        If String.Compare(keySplit(0), "OP_DATE") = 0 Then
                            l_strWhere.Append(" AND STATUS < 6 ")
                        End If
                    End If
                End If
            Loop
            l_strSQL.Append(" WHERE VPNAME = '")
            l_strSQL.Append(Entity_Name)
            l_strSQL.Append("' AND ")
            l_strSQL.Append(" IDTRSVIR = ")
            l_strSQL.Append(p_lngIdVir.ToString)
            l_strSQL.Append(l_strWhere.ToString)
            l_oCmd.CommandText = l_strSQL.ToString
            l_oCmd.Execute(l_objNbVir, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQL.Remove(0, l_strSQL.Length)

            ' The history row is written only when the UPDATE changed a row; its STATUS,
            ' ACCT_FROM, AMOUNT, CURRENCY_AMOUNT and OP_DATE are read back from the row after the
            ' update.
            If CLng(l_objNbVir) > 0 Then
                l_strSQL.Append("select OP_DATE,STATUS,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT FROM VIR ")
                l_strSQL.Append(" WHERE VPNAME = '")
                l_strSQL.Append(Entity_Name)
                l_strSQL.Append("' AND ")
                l_strSQL.Append(" IDTRSVIR = ")
                l_strSQL.Append(p_lngIdVir.ToString)
                l_oCmd.CommandText = l_strSQL.ToString
                l_oRsTmp = l_oCmd.Execute
                l_strSQL.Remove(0, l_strSQL.Length)
                If Not l_oRsTmp.EOF Then
                    l_strSQL.Append("INSERT INTO STATUS_VIR (IDCAUSE,IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE) values (2,")
                    l_strSQL.Append(p_lngIdVir.ToString)
                    l_strSQL.Append(",")
                    l_strSQL.Append(l_oRsTmp.Fields("STATUS").Value.ToString)
                    l_strSQL.Append(",")
                    l_strSQL.Append("{fn now()}")
                    l_strSQL.Append(",'")
                    l_strSQL.Append(User_Name)
                    l_strSQL.Append("',N'")
                    ' If() turns a Nothing full name into an empty string before the quotes are
                    ' doubled.
                    l_strSQL.Append(If(FullUser_Name, "").Replace("'", "''"))
                    l_strSQL.Append("',N'")
                    l_strSQL.Append(l_oRsTmp.Fields("ACCT_FROM").Value.ToString.Replace("'", "''"))
                    l_strSQL.Append("',")
                    ' The amount is converted by AmountToSql, while the account and currency go
                    ' into N'...' literals.
                    l_strSQL.Append(AmountToSql(l_oRsTmp.Fields("AMOUNT").Value.ToString))
                    l_strSQL.Append(",N'")
                    l_strSQL.Append(l_oRsTmp.Fields("CURRENCY_AMOUNT").Value.ToString)
                    l_strSQL.Append("',")
                    ' The escaped format makes the literal {ts 'yyyy-MM-dd HH:mm:ss'} with
                    ' invariant digits, so the OP_DATE read back is written with its time kept,
                    ' independent of the thread culture.
                    l_strSQL.Append(CDate(l_oRsTmp.Fields("OP_DATE").Value).ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo))
                    l_strSQL.Append(")")
                End If
                l_oRsTmp = Nothing
                l_oCmd.CommandText = l_strSQL.ToString
                l_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            End If

            l_oCnx.CommitTrans()

            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strSQL = Nothing
            l_strWhere = Nothing

            ' True is set only after the commit and close, so a False result is never returned
            ' after a failure; a failure raises instead.
            ImplMdfValTrn = True
        Catch Ex As Exception
            l_strSQL = Nothing
            l_strWhere = Nothing
            FreeDbContext(l_oRsTmp, l_oCmd, l_oCnx, l_lngCnt)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15008]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15008]" & Ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Builds the paged list of type-"7" payment rows that the current user may modify, returning a
    ''' &lt;values&gt; header, the pagination block and one &lt;lstmdf&gt; element with a
    ''' &lt;row&gt; per payment. For any other type it does nothing and returns an empty string. The
    ''' header repeats the request keys and carries, base64-encoded, the SELECT of all matching ids,
    ''' which can be used as the selection for the bulk actions.
    ''' </summary>
    Public Function ImplListPayToBeMdf(ByVal p_strVirType As String, ByRef p_objValues As REQUESTDATA) As String

        Dim l_strHead As New StringBuilder("", 2048)
        Dim l_strTotal As New StringBuilder("", 1024)
        Dim l_strCollection As New StringBuilder("", 1024)
        Dim l_strRow As New StringBuilder("", 1024)
        Dim l_strRowReq As New StringBuilder("", 1024)
        Dim l_oCn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_arrValues As Array
        Dim i As Integer
        Dim l_ValidVuname As Integer
        Dim l_strValidName As String = ""

        ImplListPayToBeMdf = ""
        Try
            'création de la requete
            If String.Compare(p_strVirType, "7") = 0 Then
                InitCommand(l_oCmd, True)

                l_oCn.CursorLocation = CursorLocationEnum.adUseClient
                l_oCn.Open(Dsn_Fi)
                InitConnection(l_oCn)
                l_oCmd.ActiveConnection = l_oCn

                ' MODSUP in GESTION_REGLE controls ownership: 0 limits the list to rows whose
                ' VUNAME is the current user, and any other value, or no rule row at all (taken as
                ' 1), applies no restriction.
                l_strCollection.Append("select MODSUP from GESTION_REGLE where VPNAME='")
                l_strCollection.Append(Entity_Name)
                l_strCollection.Append("'")
                l_oCmd.CommandText = l_strCollection.ToString
                l_oRs = l_oCmd.Execute
                If Not l_oRs.EOF Then
                    l_ValidVuname = CType(l_oRs.Fields("MODSUP").Value, Integer)
                Else
                    l_ValidVuname = 1
                End If
                If l_ValidVuname = 0 Then
                    l_strValidName = " AND VIR.VUNAME = '" & User_Name & "'"
                End If

                l_oRs.Close()
                l_oRs = Nothing


                ' The WHERE key must hold the whole WHERE clause joining CAT_TRANS_PAY, CPTE and
                ' ORDERPAYDATA VIR. The IDBATCH key is inserted between " and " and "
                ' VIR.VIR_TYPE", so it must be empty or a condition that ends with its own
                ' connector.
                l_strTotal.Append("select count(*) as NUMELMNT from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR ")
                l_strTotal.Append(p_objValues.Item("WHERE").ToString)
                l_strTotal.Append(" and ")
                l_strTotal.Append(p_objValues.Item("IDBATCH").ToString)
                l_strTotal.Append(" VIR.VIR_TYPE= ")
                l_strTotal.Append(p_strVirType)
                ' Only rows in status below 2, or 3, 5 or 7, are listed as modifiable.
                l_strTotal.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) and VIR.VPNAME='")
                l_strTotal.Append(Entity_Name)
                l_strTotal.Append("'")
                l_strTotal.Append(l_strValidName)

                ' Columns 0 to 11 are read by position in the row loop below; the beneficiary
                ' columns from GetFieldBenefInfo come after index 11 and are read by
                ' GetXmlBenefInfo.
                l_strRow.Append("select VIR.IDTRSVIR,VIR.REFERENCE,VIR.STATUS,VIR.SOURCE,VIR.FULLVUNAME,VIR.ACCT_FROM,VIR.PAYE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,VIR.CAUSE,VIR.REC_DATE,")
                l_strRow.Append(GetFieldBenefInfo("PAYE"))
                l_strRow.Append(" from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR")
                l_strRow.Append(GetLeftOuterJoinBenefInfo("PAYE", CP_Type))
                l_strRow.Append(p_objValues.Item("WHERE").ToString)
                l_strRow.Append(" and ")
                l_strRow.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRow.Append(" VIR.VIR_TYPE = ")
                l_strRow.Append(p_strVirType)
                l_strRow.Append(" and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) and VIR.VPNAME='")
                l_strRow.Append(Entity_Name)
                l_strRow.Append("'")
                l_strRow.Append(l_strValidName)
                ' The sort on date, account, currency, amount and beneficiary fixes the order
                ' across pages.
                l_strRow.Append(" order by VIR.OP_DATE ASC,VIR.ACCT_FROM ASC,VIR.CURRENCY_AMOUNT ASC,VIR.AMOUNT ASC,VIR.PAYE ASC")

                l_strHead.Append("<values>")
                l_strHead.Append("<nb_ref><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF"))
                l_strHead.Append("]]></nb_ref>")
                l_strHead.Append("<nb_ref_rmv><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_RMV"))
                l_strHead.Append("]]></nb_ref_rmv>")
                l_strHead.Append("<nb_ref_all><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_ALL"))
                l_strHead.Append("]]></nb_ref_all>")
                l_strHead.Append("<idbatch>")
                l_strHead.Append(p_objValues.Item("idbatch"))
                l_strHead.Append("</idbatch>")
                l_strHead.Append("<filter><![CDATA[")
                l_strHead.Append(p_objValues.Item("filter"))
                l_strHead.Append("]]></filter>")
                l_strHead.Append("<nb_ref_rq><![CDATA[")
                ' The id query repeats the same filters, so the encoded selection matches the rows
                ' shown in the list.
                l_strRowReq.Append("select VIR.IDTRSVIR ")
                l_strRowReq.Append(" from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR")
                l_strRowReq.Append(p_objValues.Item("WHERE").ToString)
                l_strRowReq.Append(" and ")
                l_strRowReq.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRowReq.Append(" VIR.VIR_TYPE = ")
                l_strRowReq.Append(p_strVirType)
                l_strRowReq.Append("and (VIR.STATUS <2 or VIR.STATUS = 3 or VIR.STATUS = 5 or VIR.STATUS = 7) and VIR.VPNAME='")
                l_strRowReq.Append(Entity_Name)
                l_strRowReq.Append("'")
                l_strRowReq.Append(l_strValidName)
                l_strHead.Append(TxtToBase64(l_strRowReq.ToString))
                l_strHead.Append("]]></nb_ref_rq>")
                l_strHead.Append("</values>")

                ' GetPagination receives the current page, page size and the count query. Its
                ' output follows the </values> tag.
                l_strHead.Append(GetPagination(p_objValues.Item("CURRENTPAGE").ToString(), _
                                               p_objValues.Item("PAGESIZE").ToString(), _
                                               l_strTotal.ToString, l_oCmd, ""))
                l_oCmd.CommandText = l_strRow.ToString
                l_strRow.Remove(0, l_strRow.Length)
                l_oRs = l_oCmd.Execute
                l_strHead.Append("<lstmdf i=""")
                l_strHead.Append(p_strVirType)
                l_strHead.Append(""">")

                ' Pages are cut from the full client-side recordset: page 3 with size 20 moves
                ' past 40 rows and reads rows 41 to 60. A page beyond the end gives an empty
                ' 0-by-0 array, whose row bound is −1, so no <row> is written.
                If Not l_oRs.EOF Then
                    If Not String.IsNullOrEmpty(p_objValues.Item("CURRENTPAGE").ToString()) Then
                        l_oRs.Move((CInt(p_objValues.Item("CURRENTPAGE").ToString()) - 1) * CInt(p_objValues.Item("PAGESIZE").ToString()))
                        If Not l_oRs.EOF Then
                            l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                        Else
                            l_arrValues = Array.CreateInstance(GetType(System.String), 0, 0)
                        End If
                    Else
                        ' Without a current page, the first PAGESIZE rows are returned. PAGESIZE
                        ' must be an integer in both cases.
                        l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                    End If

                    l_oRs.Close()
                    l_oRs = Nothing

                    For i = 0 To UBound(l_arrValues, 2)
                        l_strHead.Append("<row>")
                        l_strHead.Append("<idtrsvir>")
                        l_strHead.Append(l_arrValues.GetValue(0, i).ToString)
                        l_strHead.Append("</idtrsvir>")
                        l_strHead.Append("<reference><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(1, i).ToString)
                        l_strHead.Append("]]></reference>")
                        l_strHead.Append("<status>")
                        l_strHead.Append(l_arrValues.GetValue(2, i).ToString)
                        l_strHead.Append("</status>")
                        l_strHead.Append("<source>")
                        l_strHead.Append(l_arrValues.GetValue(3, i).ToString)
                        l_strHead.Append("</source>")
                        l_strHead.Append("<fullvuname><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(4, i).ToString)
                        l_strHead.Append("]]></fullvuname>")
                        l_strHead.Append("<acct_from>")
                        l_strHead.Append(l_arrValues.GetValue(5, i).ToString)
                        l_strHead.Append("</acct_from>")
                        l_strHead.Append("<paye><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(6, i).ToString)
                        l_strHead.Append("]]></paye>")
                        l_strHead.Append("<amount>")
                        ' The amount goes through AmountToDbl, is rounded to three decimals, and
                        ' is then formatted for the row's currency (column 8).
                        l_strHead.Append(FormatISOAmount(l_arrValues.GetValue(8, i).ToString, Math.Round(AmountToDbl(l_arrValues.GetValue(7, i).ToString), 3)))
                        l_strHead.Append("</amount>")
                        l_strHead.Append("<currency_amount>")
                        l_strHead.Append(l_arrValues.GetValue(8, i).ToString)
                        l_strHead.Append("</currency_amount>")
                        l_strHead.Append("<op_date>")
                        ' Operation dates follow the locale rule (month-first for 1033, day-first
                        ' otherwise); REC_DATE is written with its default ToString.
                        If GetThreadLocale() = 1033 Then
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("MM/dd/yyyy"))
                        Else
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("dd/MM/yyyy"))
                        End If
                        l_strHead.Append("</op_date>")
                        l_strHead.Append("<cause><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(10, i).ToString)
                        l_strHead.Append("]]></cause>")
                        l_strHead.Append("<recdate>")
                        l_strHead.Append(l_arrValues.GetValue(11, i).ToString)
                        l_strHead.Append("</recdate>")

                        l_strHead.Append(GetXmlBenefInfo(l_arrValues, i))

                        l_strHead.Append("</row>")

                    Next
                Else
                    l_oRs.Close()
                    l_oRs = Nothing
                End If

                l_strHead.Append("</lstmdf>")

                l_oCmd = Nothing
                l_oCn.Close()
                l_oCn = Nothing
                l_strTotal = Nothing
                l_strRow = Nothing
                ImplListPayToBeMdf = l_strHead.ToString
            End If
        Catch Ex As Exception
            l_strTotal = Nothing
            l_strRow = Nothing
            ' Only references are dropped in this handler; the connection is not passed to
            ' FreeDbContext here.
            If Not l_oRs Is Nothing Then
                l_oRs = Nothing
            End If
            If Not l_oCmd Is Nothing Then
                l_oCmd = Nothing
            End If
            If Not l_oCn Is Nothing Then
                l_oCn = Nothing
            End If
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15009]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15009]" & Ex.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Builds the paged list of type-"7" rows in status 1, restricted to the ids given in the WHERE
    ''' key, for the validation screen. It returns a &lt;values&gt; header with the encoded id
    ''' query, the pagination block and an &lt;lstval&gt; element with one &lt;row&gt; per payment.
    ''' Other types return an empty string.
    ''' </summary>
    Public Function ImplListPayToBeVal(ByVal p_strVirType As String, ByRef p_objValues As REQUESTDATA) As String

        Dim l_strHead As New StringBuilder("", 2048)
        Dim l_strTotal As New StringBuilder("", 1024)
        Dim l_strCollection As New StringBuilder("", 1024)
        Dim l_strRow As New StringBuilder("", 1024)
        Dim l_strRowReq As New StringBuilder("", 1024)
        Dim l_oCn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_arrValues As Array
        Dim i As Integer
        Dim l_ValidVuname As Integer
        Dim l_strValidName As String = ""

        ImplListPayToBeVal = ""

        Try
            If String.Compare(p_strVirType, "7") = 0 Then
                InitCommand(l_oCmd, True)

                l_oCn.CursorLocation = CursorLocationEnum.adUseClient
                l_oCn.Open(Dsn_Fi)
                InitConnection(l_oCn)
                l_oCmd.ActiveConnection = l_oCn

                ' VALID in GESTION_REGLE set to 0 hides rows entered by the current user, so a
                ' user cannot validate their own entries. Any other value, or no rule row (taken
                ' as 1), shows all rows.
                l_strCollection.Append("select VALID from GESTION_REGLE where VPNAME='")
                l_strCollection.Append(Entity_Name)
                l_strCollection.Append("'")
                l_oCmd.CommandText = l_strCollection.ToString
                l_oRs = l_oCmd.Execute
                If Not l_oRs.EOF Then
                    l_ValidVuname = CType(l_oRs.Fields("VALID").Value, Integer)
                Else
                    l_ValidVuname = 1
                End If
                If l_ValidVuname = 0 Then
                    l_strValidName = " AND VIR.VUNAME <> '" & User_Name & "'"
                End If
                l_oRs.Close()
                l_oRs = Nothing

                ' Here the WHERE key is not a WHERE clause: it is placed inside VIR.IDTRSVIR IN (
                ' ... ), so it must be an id list or a subquery returning ids.
                l_strTotal.Append("select count(*) as NUMELMNT from ORDERPAYDATA VIR ")
                l_strTotal.Append(" WHERE VIR.STATUS=1 and VIR.IDTRSVIR IN ( ")
                l_strTotal.Append(p_objValues.Item("WHERE").ToString)
                l_strTotal.Append(")")
                l_strTotal.Append(" and ")
                l_strTotal.Append(p_objValues.Item("IDBATCH").ToString)
                l_strTotal.Append(" VIR.VIR_TYPE= ")
                l_strTotal.Append(p_strVirType)
                l_strTotal.Append(" and VIR.VPNAME='")
                l_strTotal.Append(Entity_Name)
                l_strTotal.Append("'")
                l_strTotal.Append(l_strValidName)

                l_strRow.Append("select VIR.IDTRSVIR,VIR.REFERENCE,VIR.STATUS,VIR.SOURCE,VIR.FULLVUNAME,VIR.ACCT_FROM,VIR.PAYE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,VIR.CAUSE,VIR.REC_DATE,")
                l_strRow.Append(GetFieldBenefInfo("PAYE"))
                l_strRow.Append(" from ORDERPAYDATA VIR")
                l_strRow.Append(GetLeftOuterJoinBenefInfo("PAYE", CP_Type))
                l_strRow.Append(" WHERE VIR.STATUS=1 and VIR.IDTRSVIR IN ( ")
                l_strRow.Append(p_objValues.Item("WHERE").ToString)
                l_strRow.Append(")")
                l_strRow.Append(" and ")
                l_strRow.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRow.Append(" VIR.VIR_TYPE = ")
                l_strRow.Append(p_strVirType)
                l_strRow.Append(" and VIR.VPNAME='")
                l_strRow.Append(Entity_Name)
                l_strRow.Append("'")
                l_strRow.Append(l_strValidName)
                l_strRow.Append(" order by VIR.OP_DATE ASC,VIR.ACCT_FROM ASC,VIR.CURRENCY_AMOUNT ASC,VIR.AMOUNT ASC,VIR.PAYE ASC")

                l_strHead.Append("<values>")
                l_strHead.Append("<nb_ref><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF"))
                l_strHead.Append("]]></nb_ref>")
                l_strHead.Append("<nb_ref_rmv><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_RMV"))
                l_strHead.Append("]]></nb_ref_rmv>")
                l_strHead.Append("<nb_ref_all><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_ALL"))
                l_strHead.Append("]]></nb_ref_all>")
                l_strHead.Append("<idbatch>")
                l_strHead.Append(p_objValues.Item("idbatch"))
                l_strHead.Append("</idbatch>")
                l_strHead.Append("<filter><![CDATA[")
                l_strHead.Append(p_objValues.Item("filter"))
                l_strHead.Append("]]></filter>")
                l_strHead.Append("<nb_ref_rq><![CDATA[")
                ' The encoded id query uses the same status, id and ownership filters as the list,
                ' so validating "ALL" acts on the rows this screen showed.
                l_strRowReq.Append("select VIR.IDTRSVIR from ORDERPAYDATA VIR WHERE VIR.STATUS=1 and VIR.IDTRSVIR IN ( ")
                l_strRowReq.Append(p_objValues.Item("WHERE").ToString)
                l_strRowReq.Append(")")
                l_strRowReq.Append(" and ")
                l_strRowReq.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRowReq.Append(" VIR.VIR_TYPE = ")
                l_strRowReq.Append(p_strVirType)
                l_strRowReq.Append(" and VIR.VPNAME='")
                l_strRowReq.Append(Entity_Name)
                l_strRowReq.Append("'")
                l_strRowReq.Append(l_strValidName)
                l_strHead.Append(TxtToBase64(l_strRowReq.ToString))
                l_strHead.Append("]]></nb_ref_rq>")
                l_strHead.Append("</values>")

                l_strHead.Append(GetPagination(p_objValues.Item("CURRENTPAGE").ToString(), _
                                                p_objValues.Item("PAGESIZE").ToString(), _
                                                l_strTotal.ToString, l_oCmd, ""))

                l_oCmd.CommandText = l_strRow.ToString
                l_strRow.Remove(0, l_strRow.Length)
                l_oRs = l_oCmd.Execute

                l_strHead.Append("<lstval i=""")
                l_strHead.Append(p_strVirType)
                l_strHead.Append(""">")

                If Not l_oRs.EOF Then
                    If Not String.IsNullOrEmpty(p_objValues.Item("CURRENTPAGE").ToString()) Then
                        l_oRs.Move((CInt(p_objValues.Item("CURRENTPAGE").ToString()) - 1) * CInt(p_objValues.Item("PAGESIZE").ToString()))
                        If Not l_oRs.EOF Then
                            l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                        Else
                            l_arrValues = Array.CreateInstance(GetType(System.String), 0, 0)
                        End If
                    Else
                        l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                    End If

                    l_oRs.Close()
                    l_oRs = Nothing

                    For i = 0 To UBound(l_arrValues, 2)
                        l_strHead.Append("<row>")
                        l_strHead.Append("<idtrsvir>")
                        l_strHead.Append(l_arrValues.GetValue(0, i).ToString)
                        l_strHead.Append("</idtrsvir>")
                        l_strHead.Append("<reference><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(1, i).ToString)
                        l_strHead.Append("]]></reference>")
                        l_strHead.Append("<status>")
                        l_strHead.Append(l_arrValues.GetValue(2, i).ToString)
                        l_strHead.Append("</status>")
                        l_strHead.Append("<source>")
                        l_strHead.Append(l_arrValues.GetValue(3, i).ToString)
                        l_strHead.Append("</source>")
                        l_strHead.Append("<fullvuname><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(4, i).ToString)
                        l_strHead.Append("]]></fullvuname>")
                        l_strHead.Append("<acct_from>")
                        l_strHead.Append(l_arrValues.GetValue(5, i).ToString)
                        l_strHead.Append("</acct_from>")
                        l_strHead.Append("<paye><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(6, i).ToString)
                        l_strHead.Append("]]></paye>")
                        l_strHead.Append("<amount>")
                        l_strHead.Append(FormatISOAmount(l_arrValues.GetValue(8, i).ToString, Math.Round(AmountToDbl(l_arrValues.GetValue(7, i).ToString), 3)))
                        l_strHead.Append("</amount>")
                        l_strHead.Append("<currency_amount>")
                        l_strHead.Append(l_arrValues.GetValue(8, i).ToString)
                        l_strHead.Append("</currency_amount>")
                        l_strHead.Append("<op_date>")
                        If GetThreadLocale() = 1033 Then
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("MM/dd/yyyy"))
                        Else
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("dd/MM/yyyy"))
                        End If
                        l_strHead.Append("</op_date>")
                        l_strHead.Append("<cause><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(10, i).ToString)
                        l_strHead.Append("]]></cause>")
                        l_strHead.Append("<recdate>")
                        l_strHead.Append(l_arrValues.GetValue(11, i).ToString)
                        l_strHead.Append("</recdate>")

                        l_strHead.Append(GetXmlBenefInfo(l_arrValues, i))

                        l_strHead.Append("</row>")

                    Next
                Else
                    l_oRs.Close()
                    l_oRs = Nothing
                End If
                l_strHead.Append("</lstval>")
                'Fermeture des objets
                l_oCmd = Nothing
                l_oCn.Close()
                l_oCn = Nothing
                l_strTotal = Nothing
                l_strRow = Nothing
                l_strRowReq = Nothing

                ImplListPayToBeVal = l_strHead.ToString
            End If
        Catch Ex As Exception
            l_strTotal = Nothing
            l_strRow = Nothing
            l_strRowReq = Nothing

            If Not l_oRs Is Nothing Then
                l_oRs = Nothing
            End If
            If Not l_oCmd Is Nothing Then
                l_oCmd = Nothing
            End If
            If Not l_oCn Is Nothing Then
                l_oCn = Nothing
            End If
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15010]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15010]" & Ex.Message)
            End If

        End Try

    End Function


    ''' <summary>
    ''' Validates or refuses type-"7" style rows in status 1, either for the whole selection
    ''' (NB_REF_ALL = "ALL") or for the checked rows in chunks. It writes a history entry for each
    ''' through UpdateTableStatus into ORDERPAYSTATUS and returns XML with one &lt;row&gt; per
    ''' processed payment, then &lt;ntrn&gt;, &lt;idbatch&gt; and the time. ACTION "VALID" sets
    ''' status 2, "VALREFUS" sets 3 with the CAUSE text, and p_lngNbTrn receives the number of rows
    ''' updated.
    ''' </summary>
    Public Function ImplValTrn(ByRef p_objValues As REQUESTDATA, _
                                                         ByVal p_strTypeTrans As String, _
                                                         ByRef p_blnGoAsyncMode As Boolean, _
                                                         ByRef p_lngNbTrn As Long, _
                                                         ByVal p_blnAsyncMode As Boolean) As String
        Dim l_strIDBATCH As String
        Dim l_strRefRequest, l_strRefRmv, l_strRefAll, l_strRefRq As String
        Dim l_arlstRefAExtr() As String = Nothing
        Dim l_lngCountArr, l_lngCountIn As Integer
        Dim l_strReq As New StringBuilder("", 3072)
        Dim l_strUpdateStatusRq As New StringBuilder("", 4096)
        Dim l_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim l_objCnt As Object = Nothing
        Dim l_strNewStatus As String
        Dim l_strCause As String
        Dim l_oValRs As Recordset = Nothing
        Dim l_strOrderPayData As String
        Dim l_oCnx As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_lngCnt As Integer = 0

        ImplValTrn = ""
        Try
            l_strNewStatus = ""
            l_strCause = ""
            ' With any other ACTION the new status stays empty, which leaves "SET STATUS = "
            ' without a value in the UPDATE.
            If String.Compare(p_objValues.Item("ACTION").ToString(), "VALREFUS") = 0 Then
                'refus val
                l_strNewStatus = "3"
                l_strCause = p_objValues.Item("CAUSE").ToString()
            ElseIf String.Compare(p_objValues.Item("ACTION").ToString(), "VALID") = 0 Then
                'Validation
                l_strNewStatus = "2"
            End If

            If String.Compare(p_strTypeTrans, "7") = 0 Then
                If Dsn_FiType = 2 Then
                    l_strOrderPayData = "ORDERPAYDATA VIR"
                Else
                    l_strOrderPayData = "ORDERPAYDATA"
                End If
            Else
                l_strOrderPayData = "VIR"
            End If

            p_blnGoAsyncMode = False

            l_strRefRequest = p_objValues.Item("NB_REF").ToString()
            l_strRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            l_strRefAll = p_objValues.Item("NB_REF_ALL").ToString()
            l_strRefRq = p_objValues.Item("NB_REF_RQ").ToString()
            l_strIDBATCH = p_objValues.Item("IDBATCH").ToString

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)

            InitConnection(l_oCnx)

            l_oCmd.ActiveConnection = l_oCnx

            ' When deferral is requested and this call is not already asynchronous, no row is
            ' touched and the method returns an empty string.
            If goAsyncMode(l_strRefAll, l_strRefRq, l_strRefRmv, l_strRefRequest, l_strReq, _
                                      l_arlstRefAExtr, l_oCmd, "VIR", "VIR.IDTRSVIR", "", False) Then
                If Not p_blnAsyncMode Then
                    p_blnGoAsyncMode = True
                End If
            End If

            If p_blnGoAsyncMode = False Then
                p_lngNbTrn = 0
                l_lngCnt = l_oCnx.BeginTrans()
                Dim l_strFilterIdBatch As String
                ' IDBATCH "0" selects rows without a batch (IDBATCH is null), and any other value
                ' is compared to VIR.IDBATCH.
                If String.Compare(l_strIDBATCH, "0") = 0 Then
                    l_strFilterIdBatch = " AND VIR.IDBATCH is null "
                Else
                    l_strFilterIdBatch = " AND VIR.IDBATCH = " & l_strIDBATCH
                End If

                ' The <val> wrapper is opened before either path, so an empty selection still
                ' returns <val></val> followed by the summary tags.
                l_strXml.Append("<val>")

                '--- Validation de tout 
                If String.Compare(l_strRefAll, "ALL") = 0 Then
                    ' The "ALL" path runs only with a non-empty NB_REF_RQ; otherwise the count
                    ' stays 0.
                    If l_strRefRq <> "" Then

                        l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,PAYE FROM ")
                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                        If Dsn_FiType <> 2 Then
                            l_strUpdateStatusRq.Append(" VIR ")
                        End If
                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                        l_strUpdateStatusRq.Append(Entity_Name)
                        l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                        l_strUpdateStatusRq.Append(l_strRefRq)
                        l_strUpdateStatusRq.Append(") ")
                        '-- on met en mode valider toutes les lignes en attente de validation (uniquement celles en attente de validation)
                        l_strUpdateStatusRq.Append(" and VIR.STATUS = 1 ")
                        l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                        '-- au besoin on exclut les lignes déjà traitées dans la liste.
                        If l_strReq.Length <> 0 Then
                            l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(")")
                        End If
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        ' In the "ALL" path the rows are read before the UPDATE, because the
                        ' UPDATE moves them out of status 1 and the same filter would no longer
                        ' find them.
                        l_oValRs = l_oCmd.Execute

                        ' BEGIN TREATMENT PVSI
                        While (Not l_oValRs.EOF)
                            ' Each row's history entry is written while the recordset is still
                            ' open, using the same command. The recordset was produced before this
                            ' call, so reusing the command's text does not change the rows being
                            ' read.
                            UpdateTableStatus(l_oCmd, l_oValRs.Fields("IDTRSVIR").Value.ToString, l_strNewStatus, User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")
                            l_strXml.Append("<row>")
                            l_strXml.Append("<id>")
                            l_strXml.Append(l_oValRs.Fields("IDTRSVIR").Value.ToString)
                            l_strXml.Append("</id>")
                            l_strXml.Append("<ref><![CDATA[")
                            l_strXml.Append(l_oValRs.Fields("REFERENCE").Value.ToString)
                            l_strXml.Append("]]></ref>")
                            l_strXml.Append("<d>")
                            If GetThreadLocale() = 1033 Then
                                l_strXml.Append(CDate(l_oValRs.Fields("OP_DATE").Value).ToString("MM/dd/yyyy"))
                            Else
                                l_strXml.Append(CDate(l_oValRs.Fields("OP_DATE").Value).ToString("dd/MM/yyyy"))
                            End If
                            l_strXml.Append("</d>")
                            l_strXml.Append("<m>")
                            ' The <m> amount is converted with AmountToDbl, rounded to three
                            ' decimals and formatted for the row's currency.
                            l_strXml.Append(FormatISOAmount(l_oValRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oValRs.Fields("AMOUNT").Value.ToString), 3)))
                            l_strXml.Append("</m>")
                            l_strXml.Append("<cur>")
                            l_strXml.Append(l_oValRs.Fields("CURRENCY_AMOUNT").Value.ToString)
                            l_strXml.Append("</cur>")
                            l_strXml.Append("<cpte>")
                            l_strXml.Append(l_oValRs.Fields("ACCT_FROM").Value.ToString)
                            l_strXml.Append("</cpte>")
                            l_strXml.Append("<paye><![CDATA[")
                            l_strXml.Append(l_oValRs.Fields("PAYE").Value.ToString)
                            l_strXml.Append("]]></paye>")
                            l_strXml.Append("</row>")
                            l_oValRs.MoveNext()
                        End While
                        l_oValRs = Nothing

                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_strUpdateStatusRq.Append("UPDATE ")
                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                        l_strUpdateStatusRq.Append(" SET STATUS = ")
                        l_strUpdateStatusRq.Append(l_strNewStatus)
                        If Not String.IsNullOrEmpty(l_strCause) Then
                            l_strUpdateStatusRq.Append(", CAUSE = N'")
                            l_strUpdateStatusRq.Append(l_strCause.Replace("'", "''"))
                            l_strUpdateStatusRq.Append("'")
                        End If
                        ' Here the FROM ORDERPAYDATA VIR clause is added for every database other
                        ' than type 2 whatever the transaction type, whereas ImplAnnulTrn adds it
                        ' only for type "7".
                        If Dsn_FiType <> 2 Then
                            l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                        End If
                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                        l_strUpdateStatusRq.Append(Entity_Name)
                        l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                        l_strUpdateStatusRq.Append(l_strRefRq)
                        l_strUpdateStatusRq.Append(") ")
                        l_strUpdateStatusRq.Append(" and VIR.STATUS = 1 ")
                        l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                        '-- au besoin on exclut les lignes déjà traitées dans la liste.
                        If l_strReq.Length <> 0 Then
                            l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(")")
                        End If
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                        ' The count is the UPDATE's affected rows; rows read above but changed in
                        ' between are listed in the XML yet not counted.
                        p_lngNbTrn = CLng(l_objCnt)
                        ' END TREATMENT PVSI

                    End If
                Else
                    ' Per-item path: ids come from the entries of l_arlstRefAExtr starting at
                    ' index 1, each entry's text after its first '=', flushed when the list passes
                    ' 2500 characters or at the last entry.
                    For l_lngCountArr = 1 To UBound(l_arlstRefAExtr)
                        l_lngCountIn = l_arlstRefAExtr(l_lngCountArr).IndexOf("="c)
                        If l_strReq.Length = 0 Then
                            l_strReq.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        Else
                            l_strReq.Append(",")
                            l_strReq.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        End If

                        If l_strReq.Length > 2500 Or l_lngCountArr = UBound(l_arlstRefAExtr) Then

                            l_strUpdateStatusRq.Append("UPDATE ")
                            l_strUpdateStatusRq.Append(l_strOrderPayData)
                            l_strUpdateStatusRq.Append(" SET STATUS = ")
                            l_strUpdateStatusRq.Append(l_strNewStatus)
                            If Not String.IsNullOrEmpty(l_strCause) Then
                                l_strUpdateStatusRq.Append(", CAUSE = N'")
                                l_strUpdateStatusRq.Append(l_strCause.Replace("'", "''"))
                                l_strUpdateStatusRq.Append("'")
                            End If
                            If Dsn_FiType <> 2 Then
                                l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                            End If
                            l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                            l_strUpdateStatusRq.Append(p_strTypeTrans)
                            l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                            l_strUpdateStatusRq.Append(Entity_Name)
                            l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(") ")
                            '-- on met en état voulu toutes les lignes cochées par l'utilisateur.
                            l_strUpdateStatusRq.Append(" and VIR.STATUS = 1 ")
                            l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                            l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                            ' Each chunk's UPDATE count is added to the total.
                            p_lngNbTrn = p_lngNbTrn + CLng(l_objCnt)

                            ' BEGIN TREATMENT PVSI
                            If CLng(l_objCnt) <> 0 Then
                                ' After a chunk's UPDATE, the rows are read back by their new
                                ' status so that their history entries and XML rows can be
                                ' written. The read runs only when the chunk changed rows.
                                l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,PAYE FROM ")
                                l_strUpdateStatusRq.Append(l_strOrderPayData)
                                If Dsn_FiType <> 2 Then
                                    l_strUpdateStatusRq.Append(" VIR ")
                                End If
                                l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                                l_strUpdateStatusRq.Append(p_strTypeTrans)
                                l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                                l_strUpdateStatusRq.Append(Entity_Name)
                                l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                                l_strUpdateStatusRq.Append(l_strReq.ToString)
                                l_strUpdateStatusRq.Append(") ")
                                l_strUpdateStatusRq.Append(" and VIR.STATUS = ")
                                l_strUpdateStatusRq.Append(l_strNewStatus)
                                l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                                l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                                l_oValRs = l_oCmd.Execute
                                While (Not l_oValRs.EOF)
                                    UpdateTableStatus(l_oCmd, l_oValRs.Fields("IDTRSVIR").Value.ToString, l_strNewStatus, User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")
                                    l_strXml.Append("<row>")
                                    l_strXml.Append("<id>")
                                    l_strXml.Append(l_oValRs.Fields("IDTRSVIR").Value.ToString)
                                    l_strXml.Append("</id>")
                                    l_strXml.Append("<ref><![CDATA[")
                                    l_strXml.Append(l_oValRs.Fields("REFERENCE").Value.ToString)
                                    l_strXml.Append("]]></ref>")
                                    l_strXml.Append("<d>")
                                    If GetThreadLocale() = 1033 Then
                                        l_strXml.Append(CDate(l_oValRs.Fields("OP_DATE").Value).ToString("MM/dd/yyyy"))
                                    Else
                                        l_strXml.Append(CDate(l_oValRs.Fields("OP_DATE").Value).ToString("dd/MM/yyyy"))
                                    End If
                                    l_strXml.Append("</d>")
                                    l_strXml.Append("<m>")
                                    l_strXml.Append(FormatISOAmount(l_oValRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oValRs.Fields("AMOUNT").Value.ToString), 3)))
                                    l_strXml.Append("</m>")
                                    l_strXml.Append("<cur>")
                                    l_strXml.Append(l_oValRs.Fields("CURRENCY_AMOUNT").Value.ToString)
                                    l_strXml.Append("</cur>")
                                    l_strXml.Append("<cpte>")
                                    l_strXml.Append(l_oValRs.Fields("ACCT_FROM").Value.ToString)
                                    l_strXml.Append("</cpte>")
                                    l_strXml.Append("<paye><![CDATA[")
                                    l_strXml.Append(l_oValRs.Fields("PAYE").Value.ToString)
                                    l_strXml.Append("]]></paye>")
                                    l_strXml.Append("</row>")
                                    l_oValRs.MoveNext()
                                End While
                                l_oValRs = Nothing
                            End If
                            ' END TREATMENT PVSI

                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            ' Both builders are cleared so the next chunk starts with an empty id
                            ' list and an empty statement.
                            l_strReq.Remove(0, l_strReq.Length)
                        End If
                    Next
                End If

                l_strXml.Append("</val>")

                ' The commit comes before <ntrn>, <idbatch> and <date>, so these tags describe
                ' committed work.
                l_oCnx.CommitTrans()

                l_strXml.Append("<ntrn>")
                l_strXml.Append(p_lngNbTrn.ToString)
                l_strXml.Append("</ntrn>")

                l_strXml.Append("<idbatch>")
                l_strXml.Append(l_strIDBATCH)
                l_strXml.Append("</idbatch>")

                ' The <date> is the application server's current time, formatted month-first for
                ' locale 1033 and day-first otherwise.
                l_strXml.Append("<date>")
                If GetThreadLocale() = 1033 Then
                    l_strXml.Append(Date.Now.ToString("MM/dd/yyyy HH:mm:ss"))
                Else
                    l_strXml.Append(Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                End If
                l_strXml.Append("</date>")

            End If

            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing

            ImplValTrn = l_strXml.ToString

        Catch Ex As Exception

            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing
            ' l_oValRs is handed to FreeDbContext because the error may occur while a validation
            ' recordset is open.
            FreeDbContext(l_oValRs, l_oCmd, l_oCnx, l_lngCnt)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15012]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15012]" & Ex.Message)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Builds the paged list of type-"7" rows in status 2, limited to the ids given in the WHERE
    ''' key, for the authorization screen. It returns a &lt;values&gt; header with the encoded id
    ''' query, the pagination block and an &lt;lstaut&gt; element with one &lt;row&gt; per payment.
    ''' Other types return an empty string.
    ''' </summary>
    Public Function ImplListPayToBeAut(ByVal p_strVirType As String, ByRef p_objValues As REQUESTDATA) As String

        Dim l_strHead As New StringBuilder("", 2048)
        Dim l_strTotal As New StringBuilder("", 1024)
        Dim l_strCollection As New StringBuilder("", 1024)
        Dim l_strRow As New StringBuilder("", 1024)
        Dim l_strRowReq As New StringBuilder("", 1024)
        Dim l_oCn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_arrValues As Array
        Dim i As Integer
        Dim l_intReq As Integer
        Dim l_strValidName As String = ""

        ImplListPayToBeAut = ""

        Try
            If String.Compare(p_strVirType, "7") = 0 Then
                InitCommand(l_oCmd, True)

                l_oCn.CursorLocation = CursorLocationEnum.adUseClient
                l_oCn.Open(Dsn_Fi)
                InitConnection(l_oCn)
                l_oCmd.ActiveConnection = l_oCn

                ' The REQ rule defaults to 1 when no GESTION_REGLE row exists. With 1, rows the
                ' user entered and rows for which IsVuNameValVir returns 1 for this user are
                ' hidden.
                l_strCollection.Append("select REQ from GESTION_REGLE where VPNAME='")
                l_strCollection.Append(Entity_Name)
                l_strCollection.Append("'")
                l_oCmd.CommandText = l_strCollection.ToString
                l_oRs = l_oCmd.Execute
                If Not l_oRs.EOF Then
                    l_intReq = CType(l_oRs.Fields("REQ").Value, Integer)
                Else
                    l_intReq = 1
                End If
                If l_intReq = 1 Then
                    If Dsn_FiType = 1 Then
                        ' On type 1 the function is called with the dbo. schema prefix, while
                        ' other databases call it without a prefix. Its arguments are type 7, the
                        ' row id and the user name.
                        l_strValidName = " AND dbo.IsVuNameValVir(7, VIR.IDTRSVIR, '" & User_Name & "') <> 1 AND VIR.VUNAME <> '" & User_Name & "'"
                    Else
                        l_strValidName = " AND IsVuNameValVir(7, VIR.IDTRSVIR, '" & User_Name & "') <> 1 AND VIR.VUNAME <> '" & User_Name & "'"
                    End If
                End If
                l_oRs.Close()
                l_oRs = Nothing

                ' The count, row and id queries share the status-2 condition, the IN ( ... ) from
                ' the WHERE key, the IDBATCH fragment and the ownership filter, so the page count
                ' matches the listed rows.
                l_strTotal.Append("select count(*) as NUMELMNT from ORDERPAYDATA VIR ")
                l_strTotal.Append(" WHERE VIR.STATUS=2 and VIR.IDTRSVIR IN ( ")
                l_strTotal.Append(p_objValues.Item("WHERE").ToString)
                l_strTotal.Append(")")
                l_strTotal.Append(" and ")
                l_strTotal.Append(p_objValues.Item("IDBATCH").ToString)
                l_strTotal.Append(" VIR.VIR_TYPE= ")
                l_strTotal.Append(p_strVirType)
                l_strTotal.Append(" and VIR.VPNAME='")
                l_strTotal.Append(Entity_Name)
                l_strTotal.Append("'")
                l_strTotal.Append(l_strValidName)

                l_strRow.Append("select VIR.IDTRSVIR,VIR.REFERENCE,VIR.STATUS,VIR.SOURCE,VIR.FULLVUNAME,VIR.ACCT_FROM,VIR.PAYE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.OP_DATE,VIR.CAUSE,VIR.REC_DATE,")
                l_strRow.Append(GetFieldBenefInfo("PAYE"))
                l_strRow.Append(" from ORDERPAYDATA VIR")
                l_strRow.Append(GetLeftOuterJoinBenefInfo("PAYE", CP_Type))
                l_strRow.Append(" WHERE VIR.STATUS=2 and VIR.IDTRSVIR IN ( ")
                l_strRow.Append(p_objValues.Item("WHERE").ToString)
                l_strRow.Append(")")
                l_strRow.Append(" and ")
                l_strRow.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRow.Append(" VIR.VIR_TYPE = ")
                l_strRow.Append(p_strVirType)
                l_strRow.Append(" and VIR.VPNAME='")
                l_strRow.Append(Entity_Name)
                l_strRow.Append("'")
                l_strRow.Append(l_strValidName)
                l_strRow.Append(" order by VIR.OP_DATE ASC,VIR.ACCT_FROM ASC,VIR.CURRENCY_AMOUNT ASC,VIR.AMOUNT ASC,VIR.PAYE ASC")

                l_strHead.Append("<values>")
                l_strHead.Append("<nb_ref><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF"))
                l_strHead.Append("]]></nb_ref>")
                l_strHead.Append("<nb_ref_rmv><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_RMV"))
                l_strHead.Append("]]></nb_ref_rmv>")
                l_strHead.Append("<nb_ref_all><![CDATA[")
                l_strHead.Append(p_objValues.Item("NB_REF_ALL"))
                l_strHead.Append("]]></nb_ref_all>")
                l_strHead.Append("<idbatch>")
                l_strHead.Append(p_objValues.Item("idbatch"))
                l_strHead.Append("</idbatch>")
                l_strHead.Append("<filter><![CDATA[")
                l_strHead.Append(p_objValues.Item("filter"))
                l_strHead.Append("]]></filter>")
                l_strHead.Append("<nb_ref_rq><![CDATA[")
                l_strRowReq.Append("select VIR.IDTRSVIR from ORDERPAYDATA VIR WHERE VIR.STATUS=2 and VIR.IDTRSVIR IN ( ")
                l_strRowReq.Append(p_objValues.Item("WHERE").ToString)
                l_strRowReq.Append(")")
                l_strRowReq.Append(" and ")
                l_strRowReq.Append(p_objValues.Item("IDBATCH").ToString)
                l_strRowReq.Append(" VIR.VIR_TYPE = ")
                l_strRowReq.Append(p_strVirType)
                l_strRowReq.Append(" and VIR.VPNAME='")
                l_strRowReq.Append(Entity_Name)
                l_strRowReq.Append("'")
                l_strRowReq.Append(l_strValidName)
                l_strHead.Append(TxtToBase64(l_strRowReq.ToString))
                l_strHead.Append("]]></nb_ref_rq>")
                l_strHead.Append("</values>")

                l_strHead.Append(GetPagination(p_objValues.Item("CURRENTPAGE").ToString(), _
                                               p_objValues.Item("PAGESIZE").ToString(), _
                                               l_strTotal.ToString, l_oCmd, ""))

                l_oCmd.CommandText = l_strRow.ToString
                l_strRow.Remove(0, l_strRow.Length)
                l_oRs = l_oCmd.Execute
                l_strHead.Append("<lstaut i=""")
                l_strHead.Append(p_strVirType)
                l_strHead.Append(""">")

                If Not l_oRs.EOF Then
                    If Not String.IsNullOrEmpty(p_objValues.Item("CURRENTPAGE").ToString()) Then
                        l_oRs.Move((CInt(p_objValues.Item("CURRENTPAGE").ToString()) - 1) * CInt(p_objValues.Item("PAGESIZE").ToString()))
                        If Not l_oRs.EOF Then
                            l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                        Else
                            l_arrValues = Array.CreateInstance(GetType(System.String), 0, 0)
                        End If
                    Else
                        l_arrValues = l_oRs.GetRows(CInt(p_objValues.Item("PAGESIZE").ToString()))
                    End If

                    l_oRs.Close()
                    l_oRs = Nothing

                    For i = 0 To UBound(l_arrValues, 2)
                        l_strHead.Append("<row>")
                        l_strHead.Append("<idtrsvir>")
                        l_strHead.Append(l_arrValues.GetValue(0, i).ToString)
                        l_strHead.Append("</idtrsvir>")
                        l_strHead.Append("<reference><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(1, i).ToString)
                        l_strHead.Append("]]></reference>")
                        l_strHead.Append("<status>")
                        l_strHead.Append(l_arrValues.GetValue(2, i).ToString)
                        l_strHead.Append("</status>")
                        l_strHead.Append("<source>")
                        l_strHead.Append(l_arrValues.GetValue(3, i).ToString)
                        l_strHead.Append("</source>")
                        l_strHead.Append("<fullvuname><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(4, i).ToString)
                        l_strHead.Append("]]></fullvuname>")
                        l_strHead.Append("<acct_from>")
                        l_strHead.Append(l_arrValues.GetValue(5, i).ToString)
                        l_strHead.Append("</acct_from>")
                        l_strHead.Append("<paye><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(6, i).ToString)
                        l_strHead.Append("]]></paye>")
                        l_strHead.Append("<amount>")
                        l_strHead.Append(FormatISOAmount(l_arrValues.GetValue(8, i).ToString, Math.Round(AmountToDbl(l_arrValues.GetValue(7, i).ToString), 3)))
                        l_strHead.Append("</amount>")
                        l_strHead.Append("<currency_amount>")
                        l_strHead.Append(l_arrValues.GetValue(8, i).ToString)
                        l_strHead.Append("</currency_amount>")
                        l_strHead.Append("<op_date>")
                        If GetThreadLocale() = 1033 Then
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("MM/dd/yyyy"))
                        Else
                            l_strHead.Append(CDate(l_arrValues.GetValue(9, i)).ToString("dd/MM/yyyy"))
                        End If
                        l_strHead.Append("</op_date>")
                        l_strHead.Append("<cause><![CDATA[")
                        l_strHead.Append(l_arrValues.GetValue(10, i).ToString)
                        l_strHead.Append("]]></cause>")
                        l_strHead.Append("<recdate>")
                        l_strHead.Append(l_arrValues.GetValue(11, i).ToString)
                        l_strHead.Append("</recdate>")

                        l_strHead.Append(GetXmlBenefInfo(l_arrValues, i))

                        l_strHead.Append("</row>")

                    Next
                Else
                    l_oRs.Close()
                    l_oRs = Nothing
                End If
                l_strHead.Append("</lstaut>")

                'Fermeture des objets
                l_oCmd = Nothing
                l_oCn.Close()
                l_oCn = Nothing
                l_strTotal = Nothing
                l_strRow = Nothing
                l_strRowReq = Nothing
                ImplListPayToBeAut = l_strHead.ToString
            End If
        Catch Ex As Exception
            l_strTotal = Nothing
            l_strRow = Nothing
            l_strRowReq = Nothing
            If Not l_oRs Is Nothing Then
                l_oRs = Nothing
            End If
            If Not l_oCmd Is Nothing Then
                l_oCmd = Nothing
            End If
            If Not l_oCn Is Nothing Then
                l_oCn = Nothing
            End If
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15011]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15011]" & Ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Authorizes or refuses rows in status 2, for the whole selection or the checked rows in
    ''' chunks, following the same steps as ImplValTrn. ACTION "AUTORIS" sets status 4 and
    ''' "AUTREFUS" sets 5 with the CAUSE text. Each processed row gets an ORDERPAYSTATUS history
    ''' entry and an XML &lt;row&gt; inside &lt;aut&gt;, followed by &lt;ntrn&gt;, &lt;idbatch&gt;
    ''' and the time; p_lngNbTrn receives the number of rows updated.
    ''' </summary>
    Public Function ImplAutTrn(ByRef p_objValues As REQUESTDATA, _
                               ByVal p_strTypeTrans As String, _
                               ByRef p_blnGoAsyncMode As Boolean, _
                               ByRef p_lngNbTrn As Long, _
                               ByVal p_blnAsyncMode As Boolean) As String
        Dim l_strIDBATCH As String
        Dim l_strRefRequest, l_strRefRmv, l_strRefAll, l_strRefRq As String
        Dim l_arlstRefAExtr() As String = Nothing
        Dim l_lngCountArr, l_lngCountIn As Integer
        Dim l_strReq As New StringBuilder("", 3072)
        Dim l_strUpdateStatusRq As New StringBuilder("", 4096)
        Dim l_strXml As StringBuilder = New StringBuilder("", 4096)
        Dim l_objCnt As Object = Nothing
        Dim l_strNewStatus As String
        Dim l_strCause As String
        Dim l_oAutRs As Recordset = Nothing
        Dim l_strOrderPayData As String
        Dim l_oCnx As ADODB.Connection = New ADODB.Connection
        Dim l_oCmd As ADODB.Command = New ADODB.Command
        Dim l_lngCnt As Integer = 0

        ImplAutTrn = ""
        Try
            l_strNewStatus = ""
            l_strCause = ""
            ' With an ACTION other than these two the new status stays empty, which leaves the
            ' UPDATE without a value after "SET STATUS = ".
            If String.Compare(p_objValues.Item("ACTION").ToString(), "AUTREFUS") = 0 Then
                'refus aut
                l_strNewStatus = "5"
                l_strCause = p_objValues.Item("CAUSE").ToString()
            ElseIf String.Compare(p_objValues.Item("ACTION").ToString(), "AUTORIS") = 0 Then
                'Autorisation
                l_strNewStatus = "4"
            End If

            ' The table text follows the same type and database rule as the other bulk actions.
            If String.Compare(p_strTypeTrans, "7") = 0 Then
                If Dsn_FiType = 2 Then
                    l_strOrderPayData = "ORDERPAYDATA VIR"
                Else
                    l_strOrderPayData = "ORDERPAYDATA"
                End If
            Else
                l_strOrderPayData = "VIR"
            End If

            p_blnGoAsyncMode = False

            l_strRefRequest = p_objValues.Item("NB_REF").ToString()
            l_strRefRmv = p_objValues.Item("NB_REF_RMV").ToString()
            l_strRefAll = p_objValues.Item("NB_REF_ALL").ToString()
            l_strRefRq = p_objValues.Item("NB_REF_RQ").ToString()
            l_strIDBATCH = p_objValues.Item("IDBATCH").ToString

            InitCommand(l_oCmd, True)

            l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
            l_oCnx.Open(Dsn_Fi)
            InitConnection(l_oCnx)
            l_oCmd.ActiveConnection = l_oCnx

            ' A deferral request from goAsyncMode, when this call is not already asynchronous,
            ' skips all updates and returns an empty string.
            If goAsyncMode(l_strRefAll, l_strRefRq, l_strRefRmv, l_strRefRequest, l_strReq, _
                                    l_arlstRefAExtr, l_oCmd, "VIR", "VIR.IDTRSVIR", "", False) Then

                If Not p_blnAsyncMode Then
                    p_blnGoAsyncMode = True
                End If
            End If

            If p_blnGoAsyncMode = False Then
                p_lngNbTrn = 0
                l_lngCnt = l_oCnx.BeginTrans()
                Dim l_strFilterIdBatch As String
                ' IDBATCH "0" means rows with a null batch; any other value is matched on
                ' VIR.IDBATCH.
                If String.Compare(l_strIDBATCH, "0") = 0 Then
                    l_strFilterIdBatch = " AND VIR.IDBATCH is null "
                Else
                    l_strFilterIdBatch = " AND VIR.IDBATCH = " & l_strIDBATCH
                End If

                ' <aut> is opened before either path, so it is written even when no row is
                ' processed.
                l_strXml.Append("<aut>")

                '--- Autorisation de tout 
                If String.Compare(l_strRefAll, "ALL") = 0 Then
                    '-- Un header minimum doit être saisi pour autoriser des lignes.
                    If l_strRefRq <> "" Then
                        '-- on met en mode autoriser toutes les lignes non modifiées par l'utilisateur.
                        l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,PAYE FROM ")
                        ' The "ALL" path reads the status-2 rows before updating them, because
                        ' afterwards they are in status 4 or 5 and the filter would no longer
                        ' match.
                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                        If Dsn_FiType <> 2 Then
                            l_strUpdateStatusRq.Append(" VIR ")
                        End If
                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                        l_strUpdateStatusRq.Append(Entity_Name)
                        l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                        l_strUpdateStatusRq.Append(l_strRefRq)
                        l_strUpdateStatusRq.Append(") ")
                        l_strUpdateStatusRq.Append(" and VIR.STATUS = 2 ")
                        l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                        '-- au besoin on exclut les lignes déjà traitées dans la liste.
                        If l_strReq.Length <> 0 Then
                            l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(")")
                        End If
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        l_oAutRs = l_oCmd.Execute

                        ' BEGIN TREATMENT PVSI
                        While (Not l_oAutRs.EOF)
                            ' History is written row by row through UpdateTableStatus on the same
                            ' command while the already-executed recordset is read.
                            UpdateTableStatus(l_oCmd, l_oAutRs.Fields("IDTRSVIR").Value.ToString, l_strNewStatus, User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")
                            l_strXml.Append("<row>")
                            l_strXml.Append("<id>")
                            l_strXml.Append(l_oAutRs.Fields("IDTRSVIR").Value.ToString)
                            l_strXml.Append("</id>")
                            l_strXml.Append("<ref><![CDATA[")
                            l_strXml.Append(l_oAutRs.Fields("REFERENCE").Value.ToString)
                            l_strXml.Append("]]></ref>")
                            l_strXml.Append("<d>")
                            If GetThreadLocale() = 1033 Then
                                l_strXml.Append(CDate(l_oAutRs.Fields("OP_DATE").Value).ToString("MM/dd/yyyy"))
                            Else
                                l_strXml.Append(CDate(l_oAutRs.Fields("OP_DATE").Value).ToString("dd/MM/yyyy"))
                            End If
                            l_strXml.Append("</d>")
                            l_strXml.Append("<m>")
                            l_strXml.Append(FormatISOAmount(l_oAutRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oAutRs.Fields("AMOUNT").Value.ToString), 3)))
                            l_strXml.Append("</m>")
                            l_strXml.Append("<cur>")
                            l_strXml.Append(l_oAutRs.Fields("CURRENCY_AMOUNT").Value.ToString)
                            l_strXml.Append("</cur>")
                            l_strXml.Append("<cpte>")
                            l_strXml.Append(l_oAutRs.Fields("ACCT_FROM").Value.ToString)
                            l_strXml.Append("</cpte>")
                            l_strXml.Append("<paye><![CDATA[")
                            l_strXml.Append(l_oAutRs.Fields("PAYE").Value.ToString)
                            l_strXml.Append("]]></paye>")
                            l_strXml.Append("</row>")
                            l_oAutRs.MoveNext()
                        End While
                        l_oAutRs = Nothing

                        ' The bulk UPDATE reuses the id list, status, batch and exclusion filters
                        ' of the SELECT, so it updates the same rows that were reported.
                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_strUpdateStatusRq.Append("UPDATE ")
                        l_strUpdateStatusRq.Append(l_strOrderPayData)
                        l_strUpdateStatusRq.Append(" SET STATUS = ")
                        l_strUpdateStatusRq.Append(l_strNewStatus)
                        If Not String.IsNullOrEmpty(l_strCause) Then
                            l_strUpdateStatusRq.Append(", CAUSE = N'")
                            l_strUpdateStatusRq.Append(l_strCause.Replace("'", "''"))
                            l_strUpdateStatusRq.Append("'")
                        End If
                        If Dsn_FiType <> 2 Then
                            l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                        End If
                        l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                        l_strUpdateStatusRq.Append(p_strTypeTrans)
                        l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                        l_strUpdateStatusRq.Append(Entity_Name)
                        l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                        l_strUpdateStatusRq.Append(l_strRefRq)
                        l_strUpdateStatusRq.Append(") ")
                        l_strUpdateStatusRq.Append(" and VIR.STATUS = 2 ")
                        l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                        '-- au besoin on exclut les lignes déjà traitées dans la liste.
                        If l_strReq.Length <> 0 Then
                            l_strUpdateStatusRq.Append(" and VIR.IDTRSVIR not in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(")")
                        End If
                        l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                        l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                        l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                        p_lngNbTrn = CLng(l_objCnt)
                        ' END TREATMENT PVSI

                    End If
                Else
                    ' Per-item path: ids are taken after the '=' of each entry from index 1
                    ' onwards, and a chunk is flushed when the list passes 2500 characters or at
                    ' the last entry.
                    For l_lngCountArr = 1 To UBound(l_arlstRefAExtr)
                        l_lngCountIn = l_arlstRefAExtr(l_lngCountArr).IndexOf("="c)
                        If l_strReq.Length = 0 Then
                            l_strReq.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        Else
                            l_strReq.Append(",")
                            l_strReq.Append(l_arlstRefAExtr(l_lngCountArr).Substring(l_lngCountIn + 1, l_arlstRefAExtr(l_lngCountArr).Length - 1 - l_lngCountIn))
                        End If

                        If l_strReq.Length > 2500 Or l_lngCountArr = UBound(l_arlstRefAExtr) Then

                            l_strUpdateStatusRq.Append("UPDATE ")
                            l_strUpdateStatusRq.Append(l_strOrderPayData)
                            l_strUpdateStatusRq.Append(" SET STATUS = ")
                            l_strUpdateStatusRq.Append(l_strNewStatus)
                            If Not String.IsNullOrEmpty(l_strCause) Then
                                l_strUpdateStatusRq.Append(", CAUSE = N'")
                                l_strUpdateStatusRq.Append(l_strCause.Replace("'", "''"))
                                l_strUpdateStatusRq.Append("'")
                            End If
                            If Dsn_FiType <> 2 Then
                                l_strUpdateStatusRq.Append(" FROM ORDERPAYDATA VIR ")
                            End If
                            l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                            l_strUpdateStatusRq.Append(p_strTypeTrans)
                            l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                            l_strUpdateStatusRq.Append(Entity_Name)
                            l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                            l_strUpdateStatusRq.Append(l_strReq.ToString)
                            l_strUpdateStatusRq.Append(") ")
                            '-- on met en état voulu toutes les lignes cochées par l'utilisateur.
                            l_strUpdateStatusRq.Append(" and VIR.STATUS = 2 ")
                            l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                            l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            l_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
                            ' The running total adds each chunk's affected-row count.
                            p_lngNbTrn = p_lngNbTrn + CLng(l_objCnt)

                            ' BEGIN TREATMENT PVSI
                            If CLng(l_objCnt) <> 0 Then
                                ' When the chunk changed rows, they are read back by their new
                                ' status to write their history entries and XML rows.
                                l_strUpdateStatusRq.Append(" SELECT IDTRSVIR,REFERENCE,OP_DATE,AMOUNT,CURRENCY_AMOUNT,ACCT_FROM,PAYE FROM ")
                                l_strUpdateStatusRq.Append(l_strOrderPayData)
                                If Dsn_FiType <> 2 Then
                                    l_strUpdateStatusRq.Append(" VIR ")
                                End If
                                l_strUpdateStatusRq.Append(" WHERE VIR.VIR_TYPE = ")
                                l_strUpdateStatusRq.Append(p_strTypeTrans)
                                l_strUpdateStatusRq.Append("  and VIR.VPNAME = '")
                                l_strUpdateStatusRq.Append(Entity_Name)
                                l_strUpdateStatusRq.Append("' and VIR.IDTRSVIR in (")
                                l_strUpdateStatusRq.Append(l_strReq.ToString)
                                l_strUpdateStatusRq.Append(") ")
                                '-- on met en état voulu 
                                l_strUpdateStatusRq.Append(" and VIR.STATUS = ")
                                l_strUpdateStatusRq.Append(l_strNewStatus)
                                l_strUpdateStatusRq.Append(l_strFilterIdBatch)
                                l_oCmd.CommandText = l_strUpdateStatusRq.ToString
                                l_oAutRs = l_oCmd.Execute
                                While (Not l_oAutRs.EOF)
                                    UpdateTableStatus(l_oCmd, l_oAutRs.Fields("IDTRSVIR").Value.ToString, l_strNewStatus, User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")
                                    l_strXml.Append("<row>")
                                    l_strXml.Append("<id>")
                                    l_strXml.Append(l_oAutRs.Fields("IDTRSVIR").Value.ToString)
                                    l_strXml.Append("</id>")
                                    l_strXml.Append("<ref><![CDATA[")
                                    l_strXml.Append(l_oAutRs.Fields("REFERENCE").Value.ToString)
                                    l_strXml.Append("]]></ref>")
                                    l_strXml.Append("<d>")
                                    If GetThreadLocale() = 1033 Then
                                        l_strXml.Append(CDate(l_oAutRs.Fields("OP_DATE").Value).ToString("MM/dd/yyyy"))
                                    Else
                                        l_strXml.Append(CDate(l_oAutRs.Fields("OP_DATE").Value).ToString("dd/MM/yyyy"))
                                    End If
                                    l_strXml.Append("</d>")
                                    l_strXml.Append("<m>")
                                    l_strXml.Append(FormatISOAmount(l_oAutRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(AmountToDbl(l_oAutRs.Fields("AMOUNT").Value.ToString), 3)))
                                    l_strXml.Append("</m>")
                                    l_strXml.Append("<cur>")
                                    l_strXml.Append(l_oAutRs.Fields("CURRENCY_AMOUNT").Value.ToString)
                                    l_strXml.Append("</cur>")
                                    l_strXml.Append("<cpte>")
                                    l_strXml.Append(l_oAutRs.Fields("ACCT_FROM").Value.ToString)
                                    l_strXml.Append("</cpte>")
                                    l_strXml.Append("<paye><![CDATA[")
                                    l_strXml.Append(l_oAutRs.Fields("PAYE").Value.ToString)
                                    l_strXml.Append("]]></paye>")
                                    l_strXml.Append("</row>")
                                    l_oAutRs.MoveNext()
                                End While
                                l_oAutRs = Nothing
                            End If
                            ' END TREATMENT PVSI

                            l_strUpdateStatusRq.Remove(0, l_strUpdateStatusRq.Length)
                            ' Both builders are cleared after each chunk.
                            l_strReq.Remove(0, l_strReq.Length)
                        End If
                    Next
                End If

                l_strXml.Append("</aut>")

                ' The commit comes before the summary tags, so they describe committed work only.
                l_oCnx.CommitTrans()

                l_strXml.Append("<ntrn>")
                l_strXml.Append(p_lngNbTrn.ToString)
                l_strXml.Append("</ntrn>")

                l_strXml.Append("<idbatch>")
                l_strXml.Append(l_strIDBATCH)
                l_strXml.Append("</idbatch>")

                ' The time stamp uses the application server clock and the same locale-dependent
                ' day/month order as the list dates.
                l_strXml.Append("<date>")
                If GetThreadLocale() = 1033 Then
                    l_strXml.Append(Date.Now.ToString("MM/dd/yyyy HH:mm:ss"))
                Else
                    l_strXml.Append(Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                End If
                l_strXml.Append("</date>")

            End If

            l_oCmd = Nothing
            l_oCnx.Close()
            l_oCnx = Nothing
            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing

            ImplAutTrn = l_strXml.ToString

        Catch Ex As Exception

            l_strUpdateStatusRq = Nothing
            l_strReq = Nothing
            ' l_oAutRs is passed to FreeDbContext because the error may occur while an
            ' authorization recordset is still open.
            FreeDbContext(l_oAutRs, l_oCmd, l_oCnx, l_lngCnt)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[15013]" & Ex.Message & "<!--" & Ex.StackTrace & "-->")
            Else
                RaiseComException("[15013]" & Ex.Message)
            End If
        End Try
    End Function
End Class

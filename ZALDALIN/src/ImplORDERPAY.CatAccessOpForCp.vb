' Lists and updates which payment-order categories an entity may access, and moves payment orders
' into status 14 and then status 15 through ADODB commands on the Dsn_Fi connection.
' ImplLstCatAccess returns an XML page of transaction-type-7 categories the entity applied for,
' each flagged as already granted or not. ImplSetCatAccess writes a selection back to
' ORDERPAYACCESS, rebuilding the same id query through m_CatAccessLstSQL. ImplAvailableOpForCp
' opens one transaction and passes its command to one of the two m_ProcessOpForCp overloads,
' chosen by whether a batch id is given. ImplGetOpFromFiToCp moves status-14 orders in a batch's
' categories to status 15, and only when CP_Type is 1. Each public method opens its own connection
' and, on error, hands its objects to FreeDbContext and raises a COM exception tagged with a
' bracketed number.
Imports Microsoft.VisualBasic
Imports System
Imports System.Xml

Imports ADODB
Imports Scripting
Imports scripting2

Imports System.Text
Imports System.Runtime.InteropServices

Imports ComDTSPAY
Imports DTSCOMMONPAY
Imports System.IO
Imports SevenZip

Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class ImplORDERPAY
	Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Returns "&lt;values&gt;" holding the echoed NB_REF parameters and the Base64 id query, then
    ''' the GetPagination output, then a "&lt;cat&gt;" list of rows when the query finds any. Page
    ''' number and page size arrive as strings; an empty page number returns every row.
    ''' </summary>
    Public Function ImplLstCatAccess(ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, _
    Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

		Dim oXMLDoc As New System.Text.StringBuilder("", 1024)
		Dim oXMLFrom As New System.Text.StringBuilder("", 256)
		Dim oXMLWhere As New System.Text.StringBuilder("", 256)
		Dim oCn As New Connection
		Dim oCmd As New Command
		Dim oRs As Recordset = Nothing
		Dim allData As Array
		Dim allRecCount As Integer
		Dim strEntityLstSQL As New System.Text.StringBuilder("", 256)
		' Doubling single quotes lets the entity sit inside the SQL string literals below, so A'B
		' is embedded as 'A''B'.
		Dim strEntitySql As String = Replace(p_strEntity, "'", "''")

		ImplLstCatAccess = ""

		Try

            InitCommand(oCmd, True)

            ' The client-side cursor is what the paging code relies on when it moves the recordset
            ' to the first row of the requested page.
            oCn.CursorLocation = CursorLocationEnum.adUseClient
            oCn.Open(Dsn_Fi)
            InitConnection(oCn)
            oCmd.ActiveConnection = oCn
            'Build the pagination request
            '----------------------------
            oXMLFrom.Append(" select COUNT(distinct CAT_TRANS_PAY.IDCAT) AS NUMELMNT ")

            ' Putting the VPNAME test in the LEFT JOIN's ON clause, not in WHERE, keeps categories
            ' that have no access row for this entity; their ORDERPAYACCESS.IDCAT comes back NULL.
            oXMLFrom.Append("from ORDERPAYDEF,CAT_TRANS_PAY LEFT OUTER JOIN ORDERPAYACCESS ON ORDERPAYACCESS.IDCAT = CAT_TRANS_PAY.IDCAT " & _
            "AND ORDERPAYACCESS.VPNAME = '" & strEntitySql & "' where ")
            oXMLFrom.Append(" CAT_TRANS_PAY.IDCAT = ORDERPAYDEF.IDCAT AND CAT_TRANS_PAY.VPNAME = '" & Entity_Name & "'")
            oXMLFrom.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7 AND ORDERPAYDEF.APPLICANT = '" & strEntitySql & "'")


            'Fetch the entity list
            '--------------------
            oXMLWhere.Append(" select distinct CAT_TRANS_PAY.IDCAT,CAT_TRANS_PAY.LIBELLE, CASE WHEN ORDERPAYACCESS.IDCAT IS NULL THEN 0 ELSE 1 END AS ACC from ORDERPAYDEF,CAT_TRANS_PAY LEFT OUTER JOIN ORDERPAYACCESS ON ORDERPAYACCESS.IDCAT = CAT_TRANS_PAY.IDCAT " & _
            "AND ORDERPAYACCESS.VPNAME = '" & strEntitySql & "' where ")
            ' This FROM/WHERE text must stay the same as the count query above, or the page count
            ' will not match the listed rows. The CASE column yields 1 when an access row was
            ' joined and 0 otherwise, and it becomes the row's a attribute.
            oXMLWhere.Append(" CAT_TRANS_PAY.IDCAT = ORDERPAYDEF.IDCAT AND CAT_TRANS_PAY.VPNAME = '" & Entity_Name & "'")
            oXMLWhere.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7 AND ORDERPAYDEF.APPLICANT = '" & strEntitySql & "'")

            'Return the Xml string which contains pagination values
            '------------------------------------------------------
            oXMLDoc.Append("<values>")
            ' The three selection parameters go back to the caller unchanged inside CDATA. Only
            ' NB_REF_ALL is trimmed.
            oXMLDoc.Append("<nb_ref><![CDATA[" & p_strNbRef & "]]></nb_ref>")
            oXMLDoc.Append("<nb_ref_rmv><![CDATA[" & p_strNbRefRmv & "]]></nb_ref_rmv>")
            oXMLDoc.Append("<nb_ref_all><![CDATA[" & p_NbRefAll.Trim() & "]]></nb_ref_all>")

            ' The id-only form of the same filter. m_CatAccessLstSQL builds identical text, so any
            ' change here must be made there as well.
            strEntityLstSQL.Append("SELECT distinct CAT_TRANS_PAY.IDCAT FROM ORDERPAYDEF,CAT_TRANS_PAY LEFT OUTER JOIN ORDERPAYACCESS ON ORDERPAYACCESS.IDCAT = CAT_TRANS_PAY.IDCAT " & _
            "AND ORDERPAYACCESS.VPNAME = '" & strEntitySql & "' where ")
            strEntityLstSQL.Append(" CAT_TRANS_PAY.IDCAT = ORDERPAYDEF.IDCAT AND CAT_TRANS_PAY.VPNAME = '" & Entity_Name & "'")
            strEntityLstSQL.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7 AND ORDERPAYDEF.APPLICANT = '" & strEntitySql & "'")


            ' The id query is sent Base64-encoded. ImplSetCatAccess never decodes it: when
            ' NB_REF_RQ is present, it rebuilds the query from the entity.
            oXMLDoc.Append("<nb_ref_rq><![CDATA[" & TxtToBase64(strEntityLstSQL.ToString) & "]]></nb_ref_rq>")
            oXMLDoc.Append("</values>")

            ' GetPagination receives the count query and the shared command before the list query
            ' is assigned to that command.
            oXMLDoc.Append(GetPagination(p_strCurrentPage, p_strPageSize, oXMLFrom.ToString(), oCmd, ""))

            'build select Request SQL
            oCmd.CommandText = oXMLWhere.ToString()
            oXMLWhere.Remove(0, oXMLWhere.Length)

            'Execute the query
            oRs = oCmd.Execute()
            ' With no rows, the result has no "<cat>" element at all rather than an empty one.
            If Not oRs.EOF Then

                'go to the right page in cursor
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Pages start at 1: page 3 with size 20 skips (3-1)*20 = 40 rows, then GetRows
                    ' reads at most 20. Non-numeric page text makes CInt throw, which ends in the
                    ' Catch.
                    oRs.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize), )
                    allData = oRs.GetRows(CInt(p_strPageSize), )
                Else
                    'Return the Xml string which contains all values
                    '-----------------------------------------------
                    allData = oRs.GetRows()
                End If

                oRs.Close()
                oRs = Nothing

                oXMLDoc.Append("<cat>")
                ' GetRows returns a two-dimensional array indexed (field, row). Dimension 1 is the
                ' row count, and fields 0, 1 and 2 are IDCAT, LIBELLE and ACC in select order.
                For allRecCount = 0 To allData.GetLength(1) - 1

                    oXMLDoc.Append("<row a=""" & allData.GetValue(2, allRecCount) & """>")
                    oXMLDoc.Append("<id>" & allData.GetValue(0, allRecCount) & "</id>")
                    ' The label is wrapped in CDATA, so characters such as < or & in LIBELLE do
                    ' not break the XML.
                    oXMLDoc.Append("<desc><![CDATA[" & allData.GetValue(1, allRecCount) & "]]></desc>")
                    oXMLDoc.Append("</row>")
                Next
                oXMLDoc.Append("</cat>")
            Else
                oRs = Nothing
            End If

            oCmd = Nothing
            oCn.Close()
            oCn = Nothing
            oXMLFrom = Nothing
            oXMLWhere = Nothing
            strEntityLstSQL = Nothing

            ImplLstCatAccess = oXMLDoc.ToString()
            oXMLDoc = Nothing
        Catch e As System.Exception

            oXMLDoc = Nothing
            oXMLFrom = Nothing
            oXMLWhere = Nothing
            strEntityLstSQL = Nothing
            ' Zero is passed as the transaction count because this method never opens a
            ' transaction.
            FreeDbContext(oRs, oCmd, oCn, 0)

            ' Only the first error, while the shared WriteStackTrace flag is still False, carries
            ' the stack trace inside an XML comment. The flag then stays True, so later errors
            ' carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16011]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16011]" & e.Message)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Expects the entity with its quotes already doubled, as ImplSetCatAccess passes it. The text
    ''' must match the query built in ImplLstCatAccess.
    ''' </summary>
    Private Function m_CatAccessLstSQL(ByVal p_strEntitySql As String) As String
        Dim strSQL As New System.Text.StringBuilder("", 256)
        strSQL.Append("SELECT distinct CAT_TRANS_PAY.IDCAT FROM ORDERPAYDEF,CAT_TRANS_PAY LEFT OUTER JOIN ORDERPAYACCESS ON ORDERPAYACCESS.IDCAT = CAT_TRANS_PAY.IDCAT " & _
        "AND ORDERPAYACCESS.VPNAME = '" & p_strEntitySql & "' where ")
        strSQL.Append(" CAT_TRANS_PAY.IDCAT = ORDERPAYDEF.IDCAT AND CAT_TRANS_PAY.VPNAME = '" & Entity_Name & "'")
        strSQL.Append(" AND CAT_TRANS_PAY.TYPETRANS = 7 AND ORDERPAYDEF.APPLICANT = '" & p_strEntitySql & "'")
        Return strSQL.ToString()
    End Function

    ''' <summary>
    ''' Applies the NB_REF, NB_REF_RMV and NB_REF_ALL selections from the request to ORDERPAYACCESS
    ''' for one entity, inside a single transaction on one command.
    ''' </summary>
    Public Sub ImplSetCatAccess(ByVal p_strEntity As String, ByRef p_arrValues As REQUESTDATA)
        Dim oCn As New Connection
        Dim oCmd As New Command

        Dim oXMLDoc As New System.Text.StringBuilder("", 512)
        Dim arrIdToDelete() As String = Nothing
        Dim oXMLinsertedIds As StringBuilder = New StringBuilder("", 3072)
        Dim oXMLRef As String = ""
        Dim oXMLRefRmv As String = ""
        Dim oXMLRefAll As String = ""
        Dim oXMLRefRq As String = ""
        Dim iTransCount As Integer = 0
        Dim strEntitySql As String = Replace(p_strEntity, "'", "''")

        Try
            InitCommand(oCmd, True)

            oCn.CursorLocation = CursorLocationEnum.adUseClient
            oCn.Open(Dsn_Fi)
            InitConnection(oCn)
            oCmd.ActiveConnection = oCn

            ' Begin Transaction
            ' ----------------
            iTransCount = oCn.BeginTrans()

            'recuperation des valeurs
            If p_arrValues.Item("NB_REF") IsNot Nothing Then
                oXMLRef = p_arrValues.Item("NB_REF").ToString()
            End If
            If p_arrValues.Item("NB_REF_RMV") IsNot Nothing Then
                oXMLRefRmv = p_arrValues.Item("NB_REF_RMV").ToString()
            End If
            If p_arrValues.Item("NB_REF_ALL") IsNot Nothing Then
                oXMLRefAll = p_arrValues.Item("NB_REF_ALL").ToString()
            End If
            ' Only the presence of NB_REF_RQ matters. The posted value is ignored, and the query
            ' is regenerated on the server from the escaped entity.
            If p_arrValues.Item("NB_REF_RQ") IsNot Nothing Then
                oXMLRefRq = m_CatAccessLstSQL(strEntitySql)
            End If

            ' goAsyncMode receives the selections, the oXMLinsertedIds builder, the delete array,
            ' the command and the table and key names. oXMLinsertedIds is read afterwards as a
            ' comma-separated list inside a NOT IN clause.
            goAsyncMode(oXMLRefAll, oXMLRefRq, oXMLRefRmv, oXMLRef, oXMLinsertedIds, arrIdToDelete, oCmd, "ORDERPAYACCESS", "ORDERPAYACCESS.IDCAT", "", False)

            ' The select-all branch runs only when NB_REF_ALL is exactly "ALL" (a case-sensitive
            ' compare) and NB_REF_RQ was sent. It deletes this entity's access rows for every
            ' matching category, then inserts one row per category again.
            If String.Compare(oXMLRefAll, "ALL") = 0 AndAlso Not String.IsNullOrEmpty(oXMLRefRq) Then
                oCmd.CommandText = oXMLDoc.Append(" DELETE FROM ORDERPAYACCESS WHERE ORDERPAYACCESS.IDCAT in (").Append(oXMLRefRq).Append(") ").Append(" AND ORDERPAYACCESS.VPNAME = '" & strEntitySql & "'").ToString()

                ' The builder is emptied as soon as its text is taken, so the INSERT text starts
                ' fresh in the same builder.
                oXMLDoc.Remove(0, oXMLDoc.Length)
                oCmd.Execute()
                oCmd.CommandText = oXMLDoc.Append(" INSERT INTO ORDERPAYACCESS (VPNAME,IDCAT) " & _
                "SELECT '" & strEntitySql & "',CAT_TRANS_PAY.IDCAT FROM CAT_TRANS_PAY " & _
                "WHERE CAT_TRANS_PAY.IDCAT in (").Append(oXMLRefRq).Append(") ").ToString()

                ' Ids listed in oXMLinsertedIds are left out of the re-insert; with an empty list,
                ' every matching category is inserted.
                If oXMLinsertedIds.Length <> 0 Then
                    oCmd.CommandText = oCmd.CommandText & (" and CAT_TRANS_PAY.IDCAT not in (" & oXMLinsertedIds.ToString() & ")")
                End If
                oCmd.Execute()
            End If

            ' Commit Transaction
            ' -----------------
            oCn.CommitTrans()

            oCmd = Nothing
            oCn.Close()
            oCn = Nothing
            oXMLDoc = Nothing
            oXMLinsertedIds = Nothing
        Catch e As System.Exception
            oXMLDoc = Nothing
            oXMLinsertedIds = Nothing
            Dim oRs As Recordset = Nothing
            FreeDbContext(oRs, oCmd, oCn, iTransCount)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16012]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16012]" & e.Message)
            End If
        End Try

    End Sub

    '---------------------------------------------------------------------------
    ' DESCRIPTION : Process OP Available for CP 
    '---------------------------------------------------------------------------
    Private Sub m_ProcessOpForCp(ByRef p_oCmd As Command)
        ' Finds orders in status 1, 2 or 4 that appear in neither ORDERPAYVAL nor ORDERPAYAUT,
        ' have no IDBATCH, and belong to an entity other than those flagged IS_CP = 1. Each one is
        ' set to status 14 and gets a history entry recorded as $SYSTEM$.
        Dim strXMLDoc As New System.Text.StringBuilder("", 512)
        Dim oRs As Recordset = Nothing
        Try

            'Change status 1 to status14
            strXMLDoc.Append("SELECT IDTRSVIR,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE,REFERENCE FROM ORDERPAYDATA WHERE (STATUS = 1 OR STATUS = 2 OR STATUS = 4) AND IDTRSVIR not in (select IDTRSVIR from ORDERPAYVAL UNION select IDTRSVIR from ORDERPAYAUT) AND VPNAME NOT IN (SELECT VPNAME FROM ENTITE WHERE IS_CP = 1) AND IDBATCH is null ")

            p_oCmd.CommandText = strXMLDoc.ToString()
            strXMLDoc.Remove(0, strXMLDoc.Length)

            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            oRs = p_oCmd.Execute
            While Not oRs.EOF
                ' Each order is updated through its own IDTRSVIR, so the status change and its
                ' ORDERPAYSTATUS entry always refer to the same row.
                strXMLDoc.Append("UPDATE ORDERPAYDATA SET STATUS = 14 WHERE IDTRSVIR = " & oRs.Fields("IDTRSVIR").Value.ToString())
                p_oCmd.CommandText = strXMLDoc.ToString()
                strXMLDoc.Remove(0, strXMLDoc.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                UpdateTableStatus(p_oCmd, oRs.Fields("IDTRSVIR").Value.ToString(), "14", "$SYSTEM$", "$SYSTEM$", "", "", "", "", "", "ORDERPAYSTATUS", "")
                oRs.MoveNext()
            End While

            ' Only the recordset is freed here. The command and connection belong to
            ' ImplAvailableOpForCp, which commits or rolls back.
            FreeDbContext(oRs, Nothing, Nothing, 0)

            strXMLDoc = Nothing
        Catch e As Exception
            strXMLDoc = Nothing
            FreeDbContext(oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16015]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16015]" & e.Message)
            End If
        End Try
    End Sub

    '---------------------------------------------------------------------------
    ' DESCRIPTION : Process OP Available for CP by Batch
    '---------------------------------------------------------------------------
    Private Sub m_ProcessOpForCp(ByRef p_oCmd As Command, ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String)
        ' One set-based UPDATE moves the batch's eligible orders for the current entity to status
        ' 14. The method then re-reads every status-14 order of that batch and entity to record
        ' history under the current user and, when requested, to write one XML report row each.
        ' The re-read also returns orders that were already at 14 before this call.
        Dim v_oSWrtr As System.IO.StreamWriter = Nothing
        Dim strXMLDoc As New System.Text.StringBuilder("", 512)
        Dim oRs As Recordset = Nothing

        Dim strOpDate As String
        Dim dtOpDate As Date

        Try

            ' A report file is created only when a name is given and Gen_Rpt is set. Each write
            ' below tests Gen_Rpt again, because v_oSWrtr stays Nothing otherwise.
            If (Not String.IsNullOrEmpty(p_strRptFileName)) AndAlso Gen_Rpt Then
                v_oSWrtr = System.IO.File.CreateText(p_strRptFileName)
                v_oSWrtr.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            End If

            'Change status 1 to status14
            strXMLDoc.Append("UPDATE ORDERPAYDATA SET STATUS = 14 WHERE (STATUS = 1 OR STATUS = 2 OR STATUS = 4) AND IDTRSVIR not in (select IDTRSVIR from ORDERPAYVAL UNION select IDTRSVIR from ORDERPAYAUT) AND IDBATCH = ")
            ' StringBuilder.Append of a Long writes the bare number, which fits the unquoted
            ' numeric comparison.
            strXMLDoc.Append(p_lngIdBatch)
            strXMLDoc.Append(" AND VPNAME = '" & Entity_Name & "'")
            p_oCmd.CommandText = strXMLDoc.ToString()
            strXMLDoc.Remove(0, strXMLDoc.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            strXMLDoc.Append("SELECT IDTRSVIR,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE,REFERENCE FROM ORDERPAYDATA WHERE STATUS = 14 ")
            strXMLDoc.Append("AND IDBATCH = ")
            strXMLDoc.Append(p_lngIdBatch)
            strXMLDoc.Append(" AND VPNAME = '" & Entity_Name & "'")
            p_oCmd.CommandText = strXMLDoc.ToString()
            strXMLDoc.Remove(0, strXMLDoc.Length)

            oRs = p_oCmd.Execute
            While Not oRs.EOF
                UpdateTableStatus(p_oCmd, oRs.Fields("IDTRSVIR").Value.ToString(), "14", User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")

                If (p_lngIdBatch <> 0 AndAlso (Not String.IsNullOrEmpty(p_strRptFileName))) Then
                    'Report date format follows the thread locale
                    If GetThreadLocale() = 1033 Then
                        ' Locale 1033 gets month-first dates (MM/dd/yyyy); every other locale gets
                        ' day-first dates (dd/MM/yyyy).
                        dtOpDate = CDate(oRs.Fields("OP_DATE").Value)
                        strOpDate = dtOpDate.ToString("MM/dd/yyyy")
                    Else
                        dtOpDate = CDate(oRs.Fields("OP_DATE").Value)
                        strOpDate = dtOpDate.ToString("dd/MM/yyyy")
                    End If
                    ' Placeholders 0 to 6 hold the batch, the order id, the reference in CDATA,
                    ' the date, the account escaped by SecurityElement.Escape, the amount and the
                    ' currency. The amount is rounded to three decimals before FormatISOAmount, so
                    ' 12.34567 is passed as 12.346.
                    If Gen_Rpt Then v_oSWrtr.Write("<row idbatch=""{0}""><id>{1}</id><ref><![CDATA[{2}]]></ref><opdate>{3}</opdate><acct>{4}</acct><a>{5}</a><cur>{6}</cur></row>", _
                    p_lngIdBatch, oRs.Fields("IDTRSVIR").Value.ToString(), oRs.Fields("REFERENCE").Value.ToString(), strOpDate, System.Security.SecurityElement.Escape(oRs.Fields("ACCT_FROM").Value.ToString()), _
                    FormatISOAmount(oRs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(oRs.Fields("AMOUNT").Value.ToString()), 3)), _
                    oRs.Fields("CURRENCY_AMOUNT").Value.ToString())

                End If

                oRs.MoveNext()
            End While

            FreeDbContext(oRs, Nothing, Nothing, 0)
            strXMLDoc = Nothing
            '--------------------
            ' Construction EOF
            '--------------------
            If ((p_lngIdBatch <> 0) AndAlso Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt) Then
                v_oSWrtr.WriteLine("</root>")
                v_oSWrtr.Close()
                v_oSWrtr.Dispose()
                v_oSWrtr = Nothing
            End If

        Catch e As Exception
            strXMLDoc = Nothing
            ' On failure the writer is closed without "</root>", which leaves an unterminated
            ' report file.
            If v_oSWrtr IsNot Nothing Then v_oSWrtr.Close() : v_oSWrtr = Nothing
            FreeDbContext(oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16016]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16016]" & e.Message)
            End If
        End Try
    End Sub
    '------------------------------------------------------------------------------------
    ' DESCFnOpChngStatNumRef:
    '   Change les status d'un traitement suite au passage EN_DEMANDE . ERROR
    '------------------------------------------------------------------------------------
    Public Sub ImplAvailableOpForCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String)
        ' Wraps the status work in one transaction. Batch id 0 takes the unbatched $SYSTEM$ path;
        ' any other id takes the per-batch path with its optional report.
        Dim oCn As New Connection
        Dim oCmd As New Command
        Dim iTransCount As Integer = 0
        Try
            InitCommand(oCmd, True)
            oCn.CursorLocation = CursorLocationEnum.adUseClient
            ' When Dsn_FiType is 1, the connection is set to read uncommitted data, and the
            ' setting is made before Open.
            If Dsn_FiType = 1 Then oCn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            oCn.Open(Dsn_Fi)
            InitConnection(oCn)
            oCmd.ActiveConnection = oCn

            iTransCount = oCn.BeginTrans()

            If p_lngIdBatch <> 0 Then
                m_ProcessOpForCp(oCmd, p_lngIdBatch, p_strRptFileName)
            Else
                m_ProcessOpForCp(oCmd)
            End If

            ' The status updates and their history entries from the helper are committed together
            ' here, or not at all if the helper fails.
            oCn.CommitTrans()
            oCmd = Nothing
            oCn.Close()
            oCn = Nothing
        Catch e As System.Exception
            Dim v_oRs As Recordset = Nothing
            FreeDbContext(v_oRs, oCmd, oCn, iTransCount)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16014]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16014]" & e.Message)
            End If
        End Try
    End Sub

    '------------------------------------------------------------------------------------
    ' DESCRIPTION : Récupération des OP en immédiat du FI vers les CP
    '------------------------------------------------------------------------------------
    Public Sub ImplGetOpFromFiToCp(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String)
        ' Does nothing unless CP_Type is 1. It gathers the category ids attached to the batch's
        ' AP_EXEC rows, moves status-14 orders in those categories to status 15 and stamps them
        ' with the batch id in IDBATCHOPCP. It then re-reads them, filtered on PAYEUR, to record
        ' history and write the optional report.
        Dim oCn As New Connection
        Dim oCmd As New Command
        Dim iTransCount As Integer = 0
        Dim v_oSWrtr As System.IO.StreamWriter = Nothing
        Dim strXMLDoc As New System.Text.StringBuilder("", 1024)
        Dim oRs As Recordset = Nothing
        Dim strValues As New System.Text.StringBuilder("", 512)

        Try
            If CP_Type = 1 Then
                InitCommand(oCmd, True)
                oCn.CursorLocation = CursorLocationEnum.adUseClient
                ' Le niveau d'isolation a desormais l'avantage d'être accessible via l'objet Connection :)
                oCn.IsolationLevel = IsolationLevelEnum.adXactCursorStability
                oCn.Open(Dsn_Fi)
                InitConnection(oCn)
                oCmd.ActiveConnection = oCn

                iTransCount = oCn.BeginTrans()


                If (Not String.IsNullOrEmpty(p_strRptFileName)) AndAlso Gen_Rpt Then
                    v_oSWrtr = System.IO.File.CreateText(p_strRptFileName)
                    v_oSWrtr.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
                End If
                strXMLDoc.Append(" SELECT AP_CAT.IDCAT FROM AP_EXEC,AP_CAT WHERE AP_EXEC.IDAP = AP_CAT.IDAP AND AP_EXEC.IDBATCH = ")
                strXMLDoc.Append(p_lngIdBatch)
                oCmd.CommandText = strXMLDoc.ToString()
                strXMLDoc.Remove(0, strXMLDoc.Length)
                oRs = oCmd.Execute

                While Not oRs.EOF
                    ' A comma goes before every id except the first, so categories 3 and 8 give
                    ' "3,8" for the IN list.
                    If strValues.Length <> 0 Then
                        strValues.Append(",")
                    End If
                    strValues.Append(oRs.Fields("IDCAT").Value)
                    oRs.MoveNext()

                End While

                oRs.Close()
                oRs = Nothing

                'Update only Op toWhere categorie is equal to AP_CAT.IDCAT AND OP processed by CP
                strXMLDoc.Append(" UPDATE ORDERPAYDATA SET STATUS=15, IDBATCHOPCP=")
                strXMLDoc.Append(p_lngIdBatch)
                strXMLDoc.Append(" WHERE IDCAT IN (")
                strXMLDoc.Append(strValues.ToString())
                strXMLDoc.Append(") AND ")
                ' Only status-14 orders are moved, so an order already at 15 keeps the IDBATCHOPCP
                ' of the batch that moved it.
                strXMLDoc.Append(" STATUS = 14 ")
                oCmd.CommandText = strXMLDoc.ToString()
                strXMLDoc.Remove(0, strXMLDoc.Length)
                oCmd.Execute()

                ' This re-read filters on PAYEUR, unlike the status-14 steps, which filter on
                ' VPNAME. IDBATCH is read here so the report can show the order's original batch.
                strXMLDoc.Append("SELECT IDTRSVIR,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE,REFERENCE,DONORDRE,IDBATCH FROM ORDERPAYDATA WHERE STATUS = 15 ")
                strXMLDoc.Append("AND IDBATCHOPCP = ")
                strXMLDoc.Append(p_lngIdBatch)
                strXMLDoc.Append(" AND PAYEUR = '" & Entity_Name & "'")

                oCmd.CommandText = strXMLDoc.ToString()
                strXMLDoc.Remove(0, strXMLDoc.Length)

                oRs = oCmd.Execute
                Dim strOpDate As String

                While Not oRs.EOF
                    UpdateTableStatus(oCmd, oRs.Fields("IDTRSVIR").Value.ToString(), "15", User_Name, FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "")

                    If (p_lngIdBatch <> 0 AndAlso (Not String.IsNullOrEmpty(p_strRptFileName))) Then
                        'Report date format follows the thread locale
                        If GetThreadLocale() = 1033 Then
                            strOpDate = CDate(oRs.Fields("OP_DATE").Value).ToString("MM/dd/yyyy")
                        Else
                            strOpDate = CDate(oRs.Fields("OP_DATE").Value).ToString("dd/MM/yyyy")
                        End If
                        ' Compared with the status-14 report, placeholders 7 and 8 add the escaped
                        ' DONORDRE and the original IDBATCH, shown as idbatchori.
                        If Gen_Rpt Then v_oSWrtr.Write("<row idbatch=""{0}""><id>{1}</id><ref><![CDATA[{2}]]></ref><opdate>{3}</opdate><acct>{4}</acct><a>{5}</a><cur>{6}</cur><donordre>{7}</donordre><idbatchori>{8}</idbatchori></row>", _
                        p_lngIdBatch, oRs.Fields("IDTRSVIR").Value.ToString(), oRs.Fields("REFERENCE").Value.ToString(), strOpDate, System.Security.SecurityElement.Escape(oRs.Fields("ACCT_FROM").Value.ToString()), _
                        FormatISOAmount(oRs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Math.Round(AmountToDbl(oRs.Fields("AMOUNT").Value.ToString()), 3)), _
                        oRs.Fields("CURRENCY_AMOUNT").Value.ToString(), System.Security.SecurityElement.Escape(oRs.Fields("DONORDRE").Value.ToString()), oRs.Fields("IDBATCH").Value.ToString())

                    End If

                    oRs.MoveNext()
                End While

                oRs.Close()
                oRs = Nothing

                ' The report is finished before the commit, so a failure while writing it still
                ' leads to the Catch with the transaction open.
                If (Not String.IsNullOrEmpty(p_strRptFileName)) AndAlso Gen_Rpt Then
                    v_oSWrtr.WriteLine("</root>")
                    v_oSWrtr.Close()
                    v_oSWrtr.Dispose()
                    v_oSWrtr = Nothing
                End If

                ' Commit and Close happen inside the CP_Type block, because the connection is
                ' opened only there.
                oCn.CommitTrans()
                oCn.Close()

            End If

            oCmd = Nothing
            oCn = Nothing
            strXMLDoc = Nothing
        Catch e As System.Exception
            strXMLDoc = Nothing
            If v_oSWrtr IsNot Nothing Then v_oSWrtr.Close() : v_oSWrtr = Nothing
            ' FreeDbContext receives the recordset, command, connection and transaction level,
            ' which is still 0 if BeginTrans was never reached.
            FreeDbContext(oRs, oCmd, oCn, iTransCount)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16027]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[16027]" & e.Message)
            End If

        End Try
    End Sub
End Class

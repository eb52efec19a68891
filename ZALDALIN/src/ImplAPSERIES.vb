' Manages series records in the AP table for the current entity: creating, modifying, deleting and
' changing their status, listing them with their category labels, showing one for editing, listing
' their runs, and starting or stopping a run. Each public method opens its own ADO connection on
' Dsn_Fi with a client-side cursor and runs SQL text built in a StringBuilder. It then either
' returns an XML fragment as a string or commits a transaction. Numbers from request strings pass
' through SqlInteger before entering SQL, and request text such as the label and alert groups has
' its single quotes doubled. ImplLstSeries writes the Base64 of the all-series query into
' nb_ref_rq. ImplDelSerie and ImplChgStatusSerie only check that this value decodes to non-empty
' text, then rebuild the same query through m_SqlAllSeries.
Imports System.Text
Imports ADODB
Imports System.Globalization

''' <summary>
''' Has no fields of its own: every method keeps its connection, command and SQL builders in locals.
''' The only shared value this class's code assigns is WriteStackTrace, which every catch block
''' reads and sets. Entity_Name, User_Name, FullUser_Name, CP_Type, CP_Name and Dsn_Fi are only read
''' here.
''' </summary>
Public Class ImplAPSERIES
    Inherits BASE

    ''' VB Project Work Item: 12502
    Public Function ImplModSerie(ByRef p_arrValues As REQUESTDATA, ByVal p_iAll As Short) As Boolean
        ' Rewrites one series row, found by IDAP and limited to the current entity, then may
        ' replace its category links, all inside one transaction. Flag keys such as APSTATUS,
        ' RESTART, MODEMODIFBATCH, MODEANNULBATCH and BREAKNOTIF count as set when the item is
        ' present and as cleared when it is Nothing, whatever their value. With p_iAll = 1 the
        ' label, data type, level and categories are also written; any other value touches only
        ' the flags. The result is set True here and becomes False only after the commit; a
        ' failure raises [7007] instead of returning.
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim i As Integer
        Dim arrCat As String()
        Dim intIndex As Integer = 0
        Dim lngApCount As Long = 0

        ImplModSerie = True

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            ' BeginTrans returns the transaction nesting level, which is kept so the catch block
            ' can hand it to FreeDbContext. Until this line intIndex stays 0, so a failure while
            ' opening the connection passes 0.
            intIndex = oCnx.BeginTrans()

            strSqlQuery.Append("UPDATE AP SET ")
            ' Only presence is tested: a request that carries APSTATUS with any value, even 0,
            ' stores STATUS = 1.
            If p_arrValues.Item("APSTATUS") Is Nothing Then
                strSqlQuery.Append("STATUS = 0")
            Else
                strSqlQuery.Append("STATUS = 1")
            End If

            If p_arrValues.Item("RESTART") Is Nothing Then
                strSqlQuery.Append(",RESTART = 0")
            Else
                strSqlQuery.Append(",RESTART = 1")
            End If

            ' Label, data type and level are written only for the full edit. SqlInteger throws on
            ' a non-numeric DATATYPE or APLEVEL, which sends control to the catch block before the
            ' UPDATE is executed.
            If p_iAll = 1 Then
                strSqlQuery.Append(",LABEL = N'")
                ' Doubling single quotes keeps the label inside its N'...' literal: a label of
                ' it's is written as N'it''s'.
                strSqlQuery.Append(p_arrValues.Item("APLABEL").ToString().Replace("'", "''"))
                strSqlQuery.Append("'")

                strSqlQuery.Append(",DATATYPE = ")
                strSqlQuery.Append(SqlInteger(p_arrValues.Item("DATATYPE").ToString()))

                strSqlQuery.Append(",APLEVEL = ")
                strSqlQuery.Append(SqlInteger(p_arrValues.Item("APLEVEL").ToString()))
            End If

            ' MODEGESTBATCH is set to 1 on every update whatever the request holds, the same value
            ' ImplCreateSerie inserts.
            strSqlQuery.Append(",MODEGESTBATCH = 1")

            If p_arrValues.Item("MODEMODIFBATCH") Is Nothing Then
                strSqlQuery.Append(",MODEMODIFBATCH = 0")
            Else
                strSqlQuery.Append(",MODEMODIFBATCH = 1")
            End If

            If p_arrValues.Item("MODEANNULBATCH") Is Nothing Then
                strSqlQuery.Append(",MODEANNULBATCH = 0")
            Else
                strSqlQuery.Append(",MODEANNULBATCH = 1")
            End If

            ' Without BREAKNOTIF both alert columns become SQL null. m_ViewModSerie later prints
            ' such nulls as empty CDATA sections.
            If p_arrValues.Item("BREAKNOTIF") Is Nothing Then
                strSqlQuery.Append(",BREAK_NOTIF = 0,BREAK_ALERT1 = null,BREAK_ALERT2 = null")
            Else


                ' With notification on, each alert is written as an N'' literal even when its
                ' group key is missing, so a missing group stores an empty string rather than
                ' null. Example: GRP1 present as A and GRP2 missing gives BREAK_NOTIF =
                ' 1,BREAK_ALERT1 = N'A',BREAK_ALERT2 = N''.
                strSqlQuery.Append(",BREAK_NOTIF = 1,BREAK_ALERT1 = N'")
                If p_arrValues.Item("GRP1") Is Nothing Then
                    strSqlQuery.Append("',BREAK_ALERT2 = N'")
                Else
                    strSqlQuery.Append(p_arrValues.Item("GRP1").ToString().Replace("'", "''"))
                    strSqlQuery.Append("',BREAK_ALERT2 = N'")
                End If
                If p_arrValues.Item("GRP2") Is Nothing Then
                    strSqlQuery.Append("'")
                Else
                    strSqlQuery.Append(p_arrValues.Item("GRP2").ToString().Replace("'", "''"))
                    strSqlQuery.Append("'")
                End If

            End If

            ' Because the WHERE clause also requires VPNAME to be the current entity, an IDAP
            ' owned by another entity matches no row and the UPDATE changes nothing without
            ' raising.
            strSqlQuery.Append(" WHERE IDAP =")
            strSqlQuery.Append(SqlInteger(p_arrValues.Item("IDAP").ToString))
            strSqlQuery.Append(" AND  VPNAME = '")
            strSqlQuery.Append(Entity_Name)
            strSqlQuery.Append("'")
            oCmd.CommandText = strSqlQuery.ToString()

            oCmd.Execute()

            ' The categories are replaced only for a series of the current entity.
            oCmd.CommandText = "SELECT COUNT(*) FROM AP WHERE IDAP = ? AND VPNAME = ?"
            ' The count runs after the UPDATE and inside the same transaction, so it sees the row
            ' as this transaction left it. Both values are bound as ADO parameters: the id as a
            ' 4-byte adInteger and the entity as adVarWChar of up to 128 characters.
            oCmd.Parameters.Append(oCmd.CreateParameter("IDAP", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4, SqlInteger(p_arrValues.Item("IDAP").ToString)))
            oCmd.Parameters.Append(oCmd.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))
            ' COUNT(*) returns one record even when no row matches, holding 0. Fields(0) can
            ' therefore always be read, and lngApCount feeds the condition below.
            lngApCount = CLng(oCmd.Execute().Fields(0).Value)
            ' The two parameters are removed by name so that the DELETE and INSERT statements that
            ' follow, which have no placeholders, run on a command with an empty Parameters
            ' collection.
            oCmd.Parameters.Delete("IDAP")
            oCmd.Parameters.Delete("VPNAME")

            ' Categories change only when all three hold: a full edit, an IDCATLST item present,
            ' and the series found for this entity. Without IDCATLST the existing AP_CAT rows are
            ' kept as they are.
            If p_iAll = 1 AndAlso p_arrValues.Item("IDCATLST") IsNot Nothing AndAlso lngApCount > 0 Then
                strSqlQuery.Remove(0, strSqlQuery.Length)
                ' All existing links of the series are deleted first, so the list that follows
                ' replaces them instead of adding to them. Nothing is committed until every insert
                ' below has run.
                strSqlQuery.Append("DELETE FROM AP_CAT WHERE IDAP = ")
                strSqlQuery.Append(SqlInteger(p_arrValues.Item("IDAP").ToString()))
                oCmd.CommandText = strSqlQuery.ToString()
                oCmd.Execute()

                strSqlQuery.Remove(0, strSqlQuery.Length)
                ' IDCATLST is a comma-separated list of category ids: 3,8,15 yields three INSERT
                ' statements, one per id. Each element goes through SqlInteger, so an element that
                ' is not a whole number throws and the commit below is never reached.
                arrCat = p_arrValues.Item("IDCATLST").ToString().Split(","c)
                For i = 0 To arrCat.Length - 1
                    strSqlQuery.Append("INSERT INTO AP_CAT (IDCAT,IDAP) VALUES(")
                    strSqlQuery.Append(SqlInteger(arrCat(i)))
                    strSqlQuery.Append(",")
                    strSqlQuery.Append(SqlInteger(p_arrValues.Item("IDAP").ToString()))
                    strSqlQuery.Append(")")
                    oCmd.CommandText = strSqlQuery.ToString()
                    oCmd.Execute()
                    strSqlQuery.Remove(0, strSqlQuery.Length)
                Next
            End If

            ' The commit is reached only after the update, the count and every category statement
            ' have succeeded.
            oCnx.CommitTrans()

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQuery = Nothing

            ' False is the value returned once every statement has run and been committed.
            ImplModSerie = False

        Catch ex As Exception
            strSqlQuery = Nothing
            Dim oRs As Recordset = Nothing
            ' The command, the connection and the nesting level from BeginTrans (0 if the failure
            ' came earlier) go to FreeDbContext together with a Nothing recordset, since this
            ' method opens none.
            Call FreeDbContext(oRs, oCmd, oCnx, intIndex)
            If oCmd IsNot Nothing Then
                oCmd = Nothing
            End If
            If oCnx IsNot Nothing Then
                oCnx = Nothing
            End If

            ' The first exception reported while WriteStackTrace is false carries the stack trace
            ' inside an HTML comment, and reporting it sets the flag. Later reports carry only the
            ' code and the message. Every catch block in the class follows this pattern, each with
            ' its own code.
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7007]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7007]" + ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Deletes series of the current entity in one transaction: either all of them minus
    ''' exclusions, when NB_REF_ALL is ALL, or an explicit selection. Only rows with STATUS = 0 and
    ''' APTYPE = 0 are removed, so a series whose status is not 0 survives even when selected. Each
    ''' request key stays an empty string when its item is absent. The keys and the output builders
    ''' IdAPs and strSplit go to goAsyncMode before any SQL is built. Returns False after the
    ''' commit; a failure raises [7006].
    ''' </summary>
    Public Function ImplDelSerie(ByRef p_arrValues As REQUESTDATA) As Boolean

        Dim strSqlQuery As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim strLstAPRem As String = ""
        Dim strLstAP As String = ""
        Dim strAllAP As String = ""
        Dim strLstAPRq As String = ""
        Dim IdAPs As StringBuilder = New StringBuilder("", 2048)
        Dim strSplit As String() = Nothing
        Dim intIndex As Integer = 0

        ImplDelSerie = True

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            If p_arrValues.Item("NB_REF") IsNot Nothing Then
                strLstAP = p_arrValues.Item("NB_REF").ToString()
            End If

            If p_arrValues.Item("NB_REF_RMV") IsNot Nothing Then
                strLstAPRem = p_arrValues.Item("NB_REF_RMV").ToString()
            End If

            If p_arrValues.Item("NB_REF_ALL") IsNot Nothing Then
                strAllAP = p_arrValues.Item("NB_REF_ALL").ToString()
            End If

            ' NB_REF_RQ is decoded only to test that it is non-empty; the decoded text itself is
            ' not used. When it is non-empty, strLstAPRq becomes the server-built query from
            ' m_SqlAllSeries.
            If p_arrValues.Item("NB_REF_RQ") IsNot Nothing Then
                If Not String.IsNullOrEmpty(Me.Base64ToTxt(p_arrValues.Item("NB_REF_RQ").ToString())) Then
                    strLstAPRq = m_SqlAllSeries()
                End If
            End If
            ' The branch choice and both branches read strAllAP, IdAPs and strSplit only after
            ' this call, so it has to come before BeginTrans and before the comparison. The
            ' literal arguments name the AP table and its AP.IDAP key column.
            Call Me.goAsyncMode(strAllAP, strLstAPRq, strLstAPRem, strLstAP, IdAPs, strSplit, oCmd, "AP", "AP.IDAP", "", False) 'MCR000567

            intIndex = oCnx.BeginTrans()
            ' String.Compare without options is case-sensitive, so only the exact text ALL selects
            ' this branch. A value such as all, or an empty value, goes to the explicit-list
            ' branch.
            If String.Compare(strAllAP, "ALL") = 0 Then
                ' With an empty strLstAPRq the ALL branch runs no statement, and the transaction
                ' commits with nothing deleted.
                If Not String.IsNullOrEmpty(strLstAPRq) Then
                    strSqlQuery.Append("DELETE FROM AP ")
                    ' The all-series query is nested as an IN subquery, so the delete covers the
                    ' series that exist when the statement runs, not a list captured earlier.
                    strSqlQuery.Append(" WHERE STATUS = 0 AND AP.APTYPE = 0 AND AP.IDAP in (")
                    strSqlQuery.Append(strLstAPRq)
                    strSqlQuery.Append(") AND VPNAME = '")
                    strSqlQuery.Append(Entity_Name)
                    strSqlQuery.Append("' ")
                    ' A nonzero IdAPs.Length converts to True, so the NOT IN exclusion is added
                    ' only when IdAPs holds text after goAsyncMode. An empty builder means every
                    ' matching series of the entity is deleted.
                    If IdAPs.Length Then
                        strSqlQuery.Append(" and AP.IDAP not in (")
                        strSqlQuery.Append(IdAPs.ToString())
                        strSqlQuery.Append(")")
                    End If
                    oCmd.CommandText = strSqlQuery.ToString()
                    oCmd.Execute()
                End If
            Else
                Dim intI As Integer
                Dim intB As Integer

                ' The loop starts at index 1, so element 0 of strSplit is never read as an id.
                ' Each later element is read as key=value, keeping the text after the first equals
                ' sign. Example: x=42 gives intB = 1 and Substring(2, 4 - 1 - 1), which is 42.
                ' Without an equals sign IndexOf returns -1 and Substring(0, Length) keeps the
                ' whole element. A strSplit of one element runs no delete.
                For intI = 1 To strSplit.GetLength(0) - 1
                    intB = strSplit(intI).IndexOf("="c)
                    ' The first id is written bare and each later one gets a leading comma,
                    ' building a list such as 42,57,61 for the IN clause. If IdAPs already holds
                    ' text when the loop starts, the first id also gets a comma. SqlInteger throws
                    ' on anything that is not a whole number, which leaves the transaction
                    ' uncommitted.
                    If IdAPs.Length = 0 Then
                        IdAPs.Append(SqlInteger(strSplit(intI).Substring(intB + 1, (strSplit(intI).Length - 1 - intB))))
                    Else
                        IdAPs.Append(",")
                        IdAPs.Append(SqlInteger(strSplit(intI).Substring(intB + 1, (strSplit(intI).Length - 1 - intB))))
                    End If

                    ' A statement is sent once the list passes 2500 characters or the last element
                    ' is reached, which bounds each IN list. Example: with six-digit ids, n ids
                    ' take 7n - 1 characters, so the 358th id pushes the list past 2500 and
                    ' triggers the delete.
                    If (IdAPs.Length > 2500) Or (intI = strSplit.GetLength(0) - 1) Then
                        strSqlQuery.Append("DELETE FROM AP ")
                        strSqlQuery.Append(" WHERE STATUS = 0 AND AP.APTYPE = 0 AND AP.IDAP in (")
                        strSqlQuery.Append(IdAPs.ToString())
                        strSqlQuery.Append(") AND VPNAME = '")
                        strSqlQuery.Append(Entity_Name)
                        strSqlQuery.Append("'")
                        oCmd.CommandText = strSqlQuery.ToString()
                        ' The SQL builder is cleared as soon as its text is in CommandText, so the
                        ' next batch starts from an empty statement. IdAPs is cleared after
                        ' Execute so the next batch does not repeat these ids.
                        strSqlQuery.Remove(0, strSqlQuery.Length)
                        oCmd.Execute()
                        IdAPs.Remove(0, IdAPs.Length)
                    End If
                Next
            End If
            ' All batches commit together here, so a failure in a later batch leaves the earlier
            ' batches uncommitted as well.
            oCnx.CommitTrans()

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQuery = Nothing
            IdAPs = Nothing

            ImplDelSerie = False

        Catch ex As Exception
            strSqlQuery = Nothing
            IdAPs = Nothing
            Dim oRs As Recordset = Nothing
            Call FreeDbContext(oRs, oCmd, oCnx, intIndex)
            If oCmd IsNot Nothing Then
                oCmd = Nothing
            End If
            If oCnx IsNot Nothing Then
                oCnx = Nothing
            End If

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7006]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7006]" + ex.Message)
            End If
        End Try

    End Function
    ''' FIN VB Project Work Item: 12502

    Public Function ImplChgStatusSerie(ByRef p_arrValues As REQUESTDATA, ByVal p_iStatus As Integer) As Boolean
        ' Sets STATUS of the selected series of the current entity to p_iStatus. It uses the same
        ' request keys, the same goAsyncMode call and the same two selection branches as
        ' ImplDelSerie. Unlike the delete, it applies to rows with any current status; only APTYPE
        ' = 0 and VPNAME restrict it. p_iStatus is typed Integer and is written with ToString.
        ' Returns False after the commit; a failure raises [7005].
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim strLstAPRem As String = ""
        Dim strLstAP As String = ""
        Dim strAllAP As String = ""
        Dim strLstAPRq As String = ""
        Dim IdAPs As StringBuilder = New StringBuilder("", 2048)
        Dim strSplit As String() = Nothing
        Dim intIndex As Integer = 0

        ImplChgStatusSerie = True

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            If p_arrValues.Item("NB_REF") IsNot Nothing Then
                strLstAP = p_arrValues.Item("NB_REF").ToString()
            End If

            If p_arrValues.Item("NB_REF_RMV") IsNot Nothing Then
                strLstAPRem = p_arrValues.Item("NB_REF_RMV").ToString()
            End If

            If p_arrValues.Item("NB_REF_ALL") IsNot Nothing Then
                strAllAP = p_arrValues.Item("NB_REF_ALL").ToString()
            End If

            If p_arrValues.Item("NB_REF_RQ") IsNot Nothing Then
                If Not String.IsNullOrEmpty(Me.Base64ToTxt(p_arrValues.Item("NB_REF_RQ").ToString())) Then
                    strLstAPRq = m_SqlAllSeries()
                End If
            End If
            Call Me.goAsyncMode(strAllAP, strLstAPRq, strLstAPRem, strLstAP, IdAPs, strSplit, oCmd, "AP", "AP.IDAP", "", False) 'MCR000567

            intIndex = oCnx.BeginTrans()
            If String.Compare(strAllAP, "ALL") = 0 Then                ''' VB Project Work Item: 12502

                ' The subquery selects every APTYPE 0 series of the entity, minus the ids in IdAPs
                ' when that builder holds any. An empty strLstAPRq leaves every status unchanged.
                If Not String.IsNullOrEmpty(strLstAPRq) Then
                    strSqlQuery.Append("UPDATE AP SET STATUS = ")
                    strSqlQuery.Append(p_iStatus.ToString)
                    strSqlQuery.Append(" WHERE AP.APTYPE = 0 AND AP.IDAP in (")
                    strSqlQuery.Append(strLstAPRq)
                    strSqlQuery.Append(") AND VPNAME = '")
                    strSqlQuery.Append(Entity_Name)
                    strSqlQuery.Append("' ")
                    If IdAPs.Length Then
                        strSqlQuery.Append(" and AP.IDAP not in (")
                        strSqlQuery.Append(IdAPs.ToString())
                        strSqlQuery.Append(")")
                    End If
                    oCmd.CommandText = strSqlQuery.ToString()
                    oCmd.Execute()
                End If
            Else
                Dim intI As Integer
                Dim intB As Integer

                ' Parsing works as in ImplDelSerie: element 0 is skipped and the text after the
                ' first equals sign becomes the id. Ids accumulate until the list passes 2500
                ' characters or the last element is reached, and then one UPDATE is sent.
                For intI = 1 To strSplit.GetLength(0) - 1
                    intB = strSplit(intI).IndexOf("="c)
                    If IdAPs.Length = 0 Then
                        IdAPs.Append(SqlInteger(strSplit(intI).Substring(intB + 1, (strSplit(intI).Length - 1 - intB))))
                    Else
                        IdAPs.Append(",")
                        IdAPs.Append(SqlInteger(strSplit(intI).Substring(intB + 1, (strSplit(intI).Length - 1 - intB))))
                    End If

                    If (IdAPs.Length > 2500) Or (intI = strSplit.GetLength(0) - 1) Then
                        strSqlQuery.Append("UPDATE AP SET STATUS = ")
                        strSqlQuery.Append(p_iStatus.ToString)
                        strSqlQuery.Append(" WHERE AP.APTYPE = 0 AND AP.IDAP in (")
                        strSqlQuery.Append(IdAPs.ToString())
                        strSqlQuery.Append(") AND VPNAME = '")
                        strSqlQuery.Append(Entity_Name)
                        strSqlQuery.Append("' ")
                        oCmd.CommandText = strSqlQuery.ToString()
                        strSqlQuery.Remove(0, strSqlQuery.Length)
                        oCmd.Execute()
                        IdAPs.Remove(0, IdAPs.Length)
                    End If
                Next
            End If

            ' One commit covers every batch of updates made above.
            oCnx.CommitTrans()

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQuery = Nothing
            IdAPs = Nothing

            ImplChgStatusSerie = False

        Catch ex As Exception
            strSqlQuery = Nothing
            IdAPs = Nothing
            Dim oRs As Recordset = Nothing
            Call FreeDbContext(oRs, oCmd, oCnx, intIndex)

            If oCmd IsNot Nothing Then
                oCmd = Nothing
            End If
            If oCnx IsNot Nothing Then
                oCnx = Nothing
            End If

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7005]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7005]" + ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the XML for one page of the entity's series. It starts with a &lt;values&gt; block
    ''' echoing the selection state, then the GetPagination output for the total count. After that
    ''' comes an &lt;lstap&gt; list with one &lt;row&gt; per series, including its category labels.
    ''' p_strNbRef and p_strNbRefRmv are echoed as given into CDATA, while p_NbRefAll is trimmed
    ''' first. When the entity has no series, only &lt;values&gt; and the pagination part are
    ''' returned.
    ''' </summary>
    Public Function ImplLstSeries(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, Optional ByVal p_strNbRef As String = "", Optional ByVal p_strNbRefRmv As String = "", Optional ByVal p_NbRefAll As String = "") As String

        Dim strSqlQuery As StringBuilder = New StringBuilder("", 4096)
        Dim strSqlTaskQuery As StringBuilder = New StringBuilder("", 1024)
        Dim strSqlQueryCpt As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim oRs As ADODB.Recordset = Nothing
        Dim values As Array
        Dim i As Int32
        Dim strSqlAllAp As StringBuilder = New StringBuilder("", 256)
        Dim blbService As New ImplORDERPAY

        ImplLstSeries = ""

        Try
            InitCommand(oCmd, True)

            ' The cursor location is set before Open, so recordsets on this connection are
            ' client-side; the paging further down moves to an offset and then reads a block of
            ' rows.
            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            ' The count uses the same APTYPE and entity filters as the row query, so the
            ' pagination total matches the rows that can be paged through.
            strSqlQueryCpt.Append("SELECT COUNT(*) AS NUMELMNT FROM AP WHERE AP.APTYPE = 0 AND VPNAME = '")
            strSqlQueryCpt.Append(Entity_Name)
            strSqlQueryCpt.Append("'")

            ' The left outer join keeps series that have no tasks: such a series joins one row
            ' whose AP_TASK.IDAP is NULL, and the CASE adds 0 for it. A series with three tasks
            ' joins three rows and gets NBTASK 3. Grouping by every selected AP column gives one
            ' row per series.
            strSqlTaskQuery.Append("SELECT AP.IDAP,AP.LABEL,AP.DATATYPE,AP.APLEVEL,AP.STATUS,sum(CASE WHEN AP_TASK.IDAP IS NULL THEN 0 ELSE 1  END) AS NBTASK, AP.CP FROM AP LEFT OUTER JOIN AP_TASK ON AP.IDAP = AP_TASK.IDAP WHERE AP.APTYPE = 0 AND AP.VPNAME = '")
            strSqlTaskQuery.Append(Entity_Name)
            strSqlTaskQuery.Append("' GROUP BY AP.IDAP,AP.LABEL,AP.DATATYPE,AP.APLEVEL,AP.STATUS,AP.CP")

            strSqlQuery.Append("<values>")
            strSqlQuery.Append("<nb_ref><![CDATA[")
            strSqlQuery.Append(p_strNbRef)
            strSqlQuery.Append("]]></nb_ref>")
            strSqlQuery.Append("<nb_ref_rmv><![CDATA[")
            strSqlQuery.Append(p_strNbRefRmv)
            strSqlQuery.Append("]]></nb_ref_rmv>")
            strSqlQuery.Append("<nb_ref_all><![CDATA[")
            strSqlQuery.Append(p_NbRefAll.Trim())
            strSqlQuery.Append("]]></nb_ref_all>")

            strSqlQuery.Append("<nb_ref_rq><![CDATA[")
            ' Only the presence of this encoded query matters to ImplDelSerie and
            ' ImplChgStatusSerie, which rebuild the same text through m_SqlAllSeries.
            strSqlAllAp.Append("SELECT AP.IDAP AS NUMELMNT FROM AP WHERE AP.APTYPE = 0 AND VPNAME = '")
            strSqlAllAp.Append(Entity_Name)
            strSqlAllAp.Append("'")
            strSqlQuery.Append(Me.TxtToBase64(strSqlAllAp.ToString))
            strSqlQuery.Append("]]></nb_ref_rq>")

            strSqlQuery.Append("</values>")
            ' The count query and the open command are handed to GetPagination, and its text is
            ' appended right after </values>. CommandText is set for the row query only
            ' afterwards.
            strSqlQuery.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, strSqlQueryCpt.ToString(), oCmd, ""))

            oCmd.CommandText = strSqlTaskQuery.ToString()
            ' The builder is emptied once its text is in CommandText, so it can be reused for the
            ' category query of each row.
            strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)
            oRs = oCmd.Execute


            If Not oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Move skips the rows of earlier pages, counting from the first record. Page 3
                    ' with a page size of 20 skips 40 rows, and GetRows then reads up to 20, rows
                    ' 41 to 60, or fewer when fewer remain. Both strings are converted with CType,
                    ' so a non-numeric page or size throws and is reported as [7000].
                    oRs.Move((CType(p_strCurrentPage, Integer) - 1) * CType(p_strPageSize, Integer))
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                Else
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                End If

                oRs.Close()
                oRs = Nothing

                strSqlQuery.Append("<lstap>")
                ' GetRows returns a two-dimensional array indexed (field, row). GetLength(1) is
                ' therefore the number of rows read, and GetValue(f, i) is field f of row i in
                ' SELECT order: 0 IDAP, 1 LABEL, 2 DATATYPE, 3 APLEVEL, 4 STATUS, 5 NBTASK, 6 CP.
                For i = 0 To values.GetLength(1) - 1
                    strSqlQuery.Append("<row>")
                    strSqlQuery.Append("<id>")
                    strSqlQuery.Append(values.GetValue(0, i).ToString())
                    strSqlQuery.Append("</id>")
                    strSqlQuery.Append("<label><![CDATA[")
                    strSqlQuery.Append(values.GetValue(1, i).ToString())
                    strSqlQuery.Append("]]></label>")
                    strSqlQuery.Append("<datatype>")
                    strSqlQuery.Append(values.GetValue(2, i).ToString())
                    strSqlQuery.Append("</datatype>")
                    strSqlQuery.Append("<level>")
                    strSqlQuery.Append(values.GetValue(3, i).ToString())
                    strSqlQuery.Append("</level>")
                    strSqlQuery.Append("<status>")
                    strSqlQuery.Append(values.GetValue(4, i).ToString())
                    strSqlQuery.Append("</status>")
                    strSqlQuery.Append("<nbtask>")
                    strSqlQuery.Append(values.GetValue(5, i).ToString())
                    strSqlQuery.Append("</nbtask>")
                    strSqlQuery.Append("<lstcat>")
                    ' Category labels come from a second query per row, joined through AP_CAT,
                    ' which drops any category listed in AUTOACCTRANS for the current user. The
                    ' trailing AND is completed by one of the clauses below.
                    strSqlTaskQuery.Append("SELECT CAT_TRANS_PAY.LIBELLE FROM CAT_TRANS_PAY,AP_CAT WHERE AP_CAT.IDCAT = CAT_TRANS_PAY.IDCAT AND CAT_TRANS_PAY.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    strSqlTaskQuery.Append(User_Name)
                    strSqlTaskQuery.Append("') AND IDAP = ")
                    strSqlTaskQuery.Append(values.GetValue(0, i).ToString())
                    strSqlTaskQuery.Append(" AND ")
                    ''''' VB Project work item: 8174
                    If CInt(values.GetValue(2, i)) = 7 AndAlso CP_Type = 1 Then
                        ' Reached for data type 7 while CP_Type is 1, where the series' own CP
                        ' column decides. CP = 1 passes 1 as the type to
                        ' GetCatTransPayClauseForOp; otherwise labels are restricted to the
                        ' entity's categories with RESCP = 0.
                        If (CInt(values.GetValue(6, i)) = 1) Then
                            strSqlTaskQuery.Append(Me.GetCatTransPayClauseForOp(values.GetValue(2, i).ToString(), "CAT_TRANS_PAY", 1, CP_Name, Entity_Name))
                        Else
                            strSqlTaskQuery.Append("CAT_TRANS_PAY.VPNAME='")
                            strSqlTaskQuery.Append(Entity_Name)
                            strSqlTaskQuery.Append("' AND CAT_TRANS_PAY.RESCP = 0")
                        End If

                    Else

                        ' Every other data type, or any CP_Type other than 1, passes the inherited
                        ' CP_Type through unchanged.
                        strSqlTaskQuery.Append(Me.GetCatTransPayClauseForOp(values.GetValue(2, i).ToString(), "CAT_TRANS_PAY", CP_Type, CP_Name, Entity_Name))

                    End If


                    oCmd.CommandText = strSqlTaskQuery.ToString()
                    strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)
                    ' The recordset was closed before the loop, so each row opens and closes its
                    ' own category recordset. A series without labels still gets an empty
                    ' <lstcat>.
                    oRs = oCmd.Execute
                    While Not oRs.EOF
                        strSqlQuery.Append("<n><![CDATA[")
                        strSqlQuery.Append(oRs.Fields("LIBELLE").Value.ToString)
                        strSqlQuery.Append("]]></n>")
                        oRs.MoveNext()
                    End While
                    oRs.Close()
                    oRs = Nothing

                    strSqlQuery.Append("</lstcat>")
                    strSqlQuery.Append("</row>")
                Next
                strSqlQuery.Append("</lstap>")
            Else
                ' No rows: the recordset is released and no <lstap> element is written.
                oRs = Nothing
            End If

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            strSqlAllAp = Nothing
            ImplLstSeries = strSqlQuery.ToString()

        Catch ex As Exception
            ' Level 0 is passed because this method opens no transaction. oRs can still be an open
            ' category recordset if a failure happens inside the label loop.
            Call FreeDbContext(oRs, oCmd, oCnx, 0)
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            strSqlAllAp = Nothing

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7000]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7000]" + ex.Message)
            End If
        End Try

    End Function

    ''' <summary>
    ''' For ADD, a non-empty id fills the form from that existing series through m_ViewModSerie; an
    ''' empty id appends nothing, so the caller's XML ends after &lt;cmd&gt;. If m_ViewModSerie
    ''' fails, its handler has already set WriteStackTrace, so the [7002] report made here carries
    ''' no stack trace.
    ''' </summary>
    Private Sub m_ViewAddSerie(ByRef p_strXml As StringBuilder, ByVal p_strIdAp As String, ByRef p_oCmd As Command)
        Try
            If Not String.IsNullOrEmpty(p_strIdAp) Then
                Call m_ViewModSerie(p_strXml, p_strIdAp, p_oCmd)
            End If

        Catch ex As Exception
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7002]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7002]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends an &lt;ap&gt;&lt;values&gt; block for one series of the current entity, found by id
    ''' with APTYPE 0, using the caller's command. Fields are read by position from GetRows in
    ''' SELECT order, 0 IDAP to 12 CP, and only row 0 is used. If no row matches, nothing is
    ''' appended. A null column such as BREAK_ALERT1 reaches ToString as DBNull and prints as empty
    ''' text.
    ''' </summary>
    Private Sub m_ViewModSerie(ByRef p_strXml As StringBuilder, ByVal p_strIdAp As String, ByRef p_oCmd As Command)
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 1024)
        Dim oRs As Recordset = Nothing
        Dim values As Array

        Try
            strSqlQuery.Append("SELECT AP.IDAP,AP.LABEL,AP.DATATYPE,AP.APLEVEL,AP.STATUS,RESTART,BREAK_NOTIF,BREAK_ALERT1,BREAK_ALERT2,AP.MODEMODIFBATCH,AP.MODEANNULBATCH,AP.MODEGESTBATCH,AP.CP FROM AP WHERE AP.APTYPE = 0 AND AP.VPNAME = '")
            strSqlQuery.Append(Entity_Name)
            strSqlQuery.Append("' AND AP.IDAP = ")
            ' SqlInteger makes a non-numeric id throw before the query runs, and the catch reports
            ' it as [7003].
            strSqlQuery.Append(SqlInteger(p_strIdAp))
            p_oCmd.CommandText = strSqlQuery.ToString()
            strSqlQuery.Remove(0, strSqlQuery.Length)

            oRs = p_oCmd.Execute()

            If Not oRs.EOF Then
                ' GetRows without a count reads every remaining row; the id and entity filter
                ' leave at most the rows for that IDAP.
                values = oRs.GetRows()
                oRs.Close()
                oRs = Nothing

                p_strXml.Append("<ap>")
                p_strXml.Append("<values>")
                p_strXml.Append("<id>")
                p_strXml.Append(values.GetValue(0, 0).ToString())
                p_strXml.Append("</id>")
                p_strXml.Append("<label><![CDATA[")
                p_strXml.Append(values.GetValue(1, 0).ToString())
                p_strXml.Append("]]></label>")
                p_strXml.Append("<datatype>")
                p_strXml.Append(values.GetValue(2, 0).ToString())
                p_strXml.Append("</datatype>")
                p_strXml.Append("<level>")
                p_strXml.Append(values.GetValue(3, 0).ToString())
                p_strXml.Append("</level>")
                p_strXml.Append("<status>")
                p_strXml.Append(values.GetValue(4, 0).ToString())
                p_strXml.Append("</status>")
                p_strXml.Append("<restart>")
                p_strXml.Append(values.GetValue(5, 0).ToString())
                p_strXml.Append("</restart>")
                p_strXml.Append("<break_notif>")
                p_strXml.Append(values.GetValue(6, 0).ToString())
                p_strXml.Append("</break_notif>")
                p_strXml.Append("<break_alert1><![CDATA[")
                p_strXml.Append(values.GetValue(7, 0).ToString())
                p_strXml.Append("]]></break_alert1>")
                p_strXml.Append("<break_alert2><![CDATA[")
                p_strXml.Append(values.GetValue(8, 0).ToString())
                p_strXml.Append("]]></break_alert2>")


                p_strXml.Append("<MODEMODIFBATCH>")
                p_strXml.Append(values.GetValue(9, 0).ToString())
                p_strXml.Append("</MODEMODIFBATCH>")

                p_strXml.Append("<MODEANNULBATCH>")
                p_strXml.Append(values.GetValue(10, 0).ToString())
                p_strXml.Append("</MODEANNULBATCH>")

                p_strXml.Append("<MODEGESTBATCH>")
                p_strXml.Append(values.GetValue(11, 0).ToString())
                p_strXml.Append("</MODEGESTBATCH>")
                p_strXml.Append("<CP>")
                p_strXml.Append(values.GetValue(12, 0).ToString())
                p_strXml.Append("</CP>")

                p_strXml.Append("</values>")
                p_strXml.Append("</ap>")
            Else
                oRs.Close()
                oRs = Nothing
            End If

            strSqlQuery = Nothing

        Catch ex As Exception
            ' Only the recordset is passed: the command and connection belong to ImplViewSerie,
            ' whose own handler passes them to FreeDbContext.
            Call FreeDbContext(oRs, Nothing, Nothing, 0)
            strSqlQuery = Nothing

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7003]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7003]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the XML for the series edit form: first whatever GetLstNotif adds to the builder,
    ''' then the command echoed in &lt;cmd&gt;, then, for ADD or MOD, the series block. The
    ''' comparisons are case-sensitive, so any other value, lower-case add included, yields only the
    ''' notification part and &lt;cmd&gt;. No transaction is opened here.
    ''' </summary>
    Public Function ImplViewSerie(ByVal p_strCmd As String, ByVal p_strIdAp As String) As String

        Dim strSqlQuery As StringBuilder = New StringBuilder("", 4096)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command

        ImplViewSerie = ""

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            Call Me.GetLstNotif(oCmd, strSqlQuery, Entity_Name) 'MCR00030

            strSqlQuery.Append("<cmd>")
            strSqlQuery.Append(p_strCmd)
            strSqlQuery.Append("</cmd>")

            If String.Compare(p_strCmd, "ADD") = 0 Then
                Call m_ViewAddSerie(strSqlQuery, p_strIdAp, oCmd)
            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                Call m_ViewModSerie(strSqlQuery, p_strIdAp, oCmd)
            End If

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            ImplViewSerie = strSqlQuery.ToString()


        Catch ex As Exception
            Dim oRs As Recordset = Nothing
            Call FreeDbContext(oRs, oCmd, oCnx, 0)

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7001]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7001]" + ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new series for the current entity, links its categories and returns the new IDAP,
    ''' all in one transaction. The insert hands back no id, so the new row is found again by the
    ''' RECDATE and RANDOM pair written with it. The result stays 0 until after the commit; a
    ''' failure raises [7004] instead of returning.
    ''' </summary>
    Public Function ImplCreateSerie(ByRef p_arrValues As REQUESTDATA) As Long
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 4096)
        Dim strCurDateTime As String
        Dim dtmTmp As Date
        dtmTmp = Nothing
        Dim objRaw As New Random
        Dim strRdmNb As String
        Dim idAp As Long
        Dim idCat As String()
        Dim intC As Integer
        Dim ind As Integer = 0

        ImplCreateSerie = 0
        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)
            Call InitConnection(oCnx)

            ''''''' VB Project TSE work item : 5001'
            ind = oCnx.BeginTrans
            oCmd.ActiveConnection = oCnx

            dtmTmp = System.DateTime.Now
            ' The backslashes make t, s and the quotes print literally, giving an ODBC timestamp
            ' escape of the form {ts 'yyyy-MM-dd HH:mm:ss'}. The invariant format info keeps the
            ' digits and separators fixed whatever the thread culture. The lookup below reuses
            ' this exact text, so both statements compare against an identical literal.
            strCurDateTime = dtmTmp.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", DateTimeFormatInfo.InvariantInfo)
            dtmTmp = Nothing
            ' Masking the hash with Integer.MaxValue clears the sign bit, so the bound given to
            ' Next is never negative, a value Next would reject. The result runs from 0 to one
            ' less than that bound, or is 0 when the bound is 0. Together with the time, to the
            ' second, it marks this insert for the lookup below.
            intC = objRaw.Next(objRaw.GetHashCode() And Integer.MaxValue)
            strRdmNb = intC.ToString
            objRaw = Nothing

            ' The values below are appended in exactly this column order, with APTYPE fixed at 0
            ' and MODEGESTBATCH fixed at 1.
            strSqlQuery.Append("INSERT INTO AP (RECDATE,RANDOM,APTYPE,STATUS,VPNAME,LABEL,DATATYPE,APLEVEL,RESTART,MODEGESTBATCH,MODEMODIFBATCH,MODEANNULBATCH,BREAK_NOTIF,BREAK_ALERT1,BREAK_ALERT2,CP) values (")
            strSqlQuery.Append(strCurDateTime)
            strSqlQuery.Append(",")
            strSqlQuery.Append(strRdmNb)
            strSqlQuery.Append(",0,")

            ' As in ImplModSerie, each flag depends only on whether its key is present: any value,
            ' even 0, stores 1.
            If p_arrValues.Item("APSTATUS") Is Nothing Then ''' VB Project Work Item: 12502
                strSqlQuery.Append("0,'")
            Else
                strSqlQuery.Append("1,'")
            End If

            strSqlQuery.Append(Entity_Name)
            strSqlQuery.Append("',N'")
            ' APLABEL, DATATYPE and APLEVEL are read without a presence check, so each must be in
            ' the request: a missing item makes ToString throw before the insert runs.
            strSqlQuery.Append(p_arrValues.Item("APLABEL").ToString().Replace("'", "''"))
            strSqlQuery.Append("',")

            strSqlQuery.Append(SqlInteger(p_arrValues.Item("DATATYPE").ToString()))
            strSqlQuery.Append(",")

            strSqlQuery.Append(SqlInteger(p_arrValues.Item("APLEVEL").ToString()))
            strSqlQuery.Append(",")

            If p_arrValues.Item("RESTART") Is Nothing Then
                strSqlQuery.Append("0,")
            Else
                strSqlQuery.Append("1,")
            End If

            strSqlQuery.Append("1,")

            If p_arrValues.Item("MODEMODIFBATCH") Is Nothing Then
                strSqlQuery.Append("0,")
            Else
                strSqlQuery.Append("1,")
            End If

            If p_arrValues.Item("MODEANNULBATCH") Is Nothing Then
                strSqlQuery.Append("0,")
            Else
                strSqlQuery.Append("1,")
            End If

            ' Without BREAKNOTIF both alert columns are stored as null; with it, a missing group
            ' is stored as an empty N'' string.
            If p_arrValues.Item("BREAKNOTIF") Is Nothing Then
                strSqlQuery.Append("0,null,null")
            Else
                strSqlQuery.Append("1,N'")
                If p_arrValues.Item("GRP1") Is Nothing Then
                    strSqlQuery.Append("',N'")
                Else
                    strSqlQuery.Append(p_arrValues.Item("GRP1").ToString().Replace("'", "''"))
                    strSqlQuery.Append("',N'")
                End If
                If p_arrValues.Item("GRP2") Is Nothing Then
                    strSqlQuery.Append("'")
                Else
                    strSqlQuery.Append(p_arrValues.Item("GRP2").ToString().Replace("'", "''"))
                    strSqlQuery.Append("'")
                End If
            End If

            ' CP is the last column, so its value carries its own leading comma.
            If p_arrValues.Item("CP") Is Nothing Then
                strSqlQuery.Append(",0")
            Else
                strSqlQuery.Append(",1")
            End If

            strSqlQuery.Append(")")

            oCmd.CommandText = strSqlQuery.ToString()
            oCmd.Execute()

            strSqlQuery.Remove(0, strSqlQuery.Length)
            ' The row is fetched back by the same timestamp literal and random number, and
            ' Fields(0) of the first matching row becomes idAp.
            strSqlQuery.Append("SELECT IDAP FROM AP WHERE RECDATE = ")
            strSqlQuery.Append(strCurDateTime)
            strSqlQuery.Append("AND RANDOM = ")
            strSqlQuery.Append(strRdmNb)

            oCmd.CommandText = strSqlQuery.ToString()
            idAp = CType(oCmd.Execute.Fields(0).Value, Long)
            strSqlQuery.Remove(0, strSqlQuery.Length)

            ' Links are inserted only when IDCATLST is present, with no delete first, since the
            ' new series has none yet. Each list element goes through SqlInteger: 4,9 gives two
            ' INSERT statements, both with idAp as the series.
            If p_arrValues.Item("IDCATLST") IsNot Nothing Then ''' VB Project Work Item: 12502
                idCat = p_arrValues.Item("IDCATLST").ToString().Split(","c)
                For intC = 0 To idCat.Length - 1
                    strSqlQuery.Append("INSERT INTO AP_CAT (IDCAT,IDAP) VALUES(")
                    strSqlQuery.Append(SqlInteger(idCat(intC)))
                    strSqlQuery.Append(",")
                    strSqlQuery.Append(idAp.ToString())
                    strSqlQuery.Append(")")
                    oCmd.CommandText = strSqlQuery.ToString()
                    oCmd.Execute()
                    strSqlQuery.Remove(0, strSqlQuery.Length)
                Next
            End If

            ''''''''' VB Project TSE WIWT: 5001 '
            oCnx.CommitTrans

            strSqlQuery = Nothing
            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing

            ' The id is returned only after the commit, so a caller is never handed the id of an
            ' uncommitted row.
            ImplCreateSerie = idAp

        Catch ex As Exception
            strSqlQuery = Nothing
            dtmTmp = Nothing
            objRaw = Nothing
            Dim oRs As Recordset = Nothing
            ' ind holds the BeginTrans nesting level, or 0 if the failure came before BeginTrans.
            FreeDbContext(oRs, oCmd, oCnx, ind)

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7004]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7004]" + ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the runs of the entity's series one page at a time: each AP_EXEC row joined with its
    ''' PAYBATCH and AP rows, highest batch id first. The XML holds the GetPagination output
    ''' followed by &lt;lsthstap&gt; rows. Each row carries batch id, data type, description,
    ''' origin, series id, the run status in &lt;s&gt;, ISLOCKBY in &lt;b&gt;, and the series'
    ''' category labels. Paging and the category rules work as in ImplLstSeries.
    ''' </summary>
    Public Function ImplLstHstSeries(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        Dim strSqlQuery As StringBuilder = New StringBuilder("", 4096)
        Dim strSqlTaskQuery As StringBuilder = New StringBuilder("", 1024)
        Dim strSqlQueryCpt As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim oRs As ADODB.Recordset = Nothing
        Dim values As Array
        Dim i As Int32
        Dim blbService As New ImplORDERPAY

        ImplLstHstSeries = ""

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            ' The count joins the same three tables with the same filters as the row query, so the
            ' total equals the number of joined rows: a series with runs in two batches counts
            ' twice.
            strSqlQueryCpt.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYBATCH,AP,AP_EXEC WHERE AP.IDAP = AP_EXEC.IDAP AND PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0 AND AP.VPNAME = '")
            strSqlQueryCpt.Append(Entity_Name)
            strSqlQueryCpt.Append("'")

            strSqlTaskQuery.Append("SELECT PAYBATCH.IDBATCH,AP.DATATYPE,PAYBATCH.APP_DESC,PAYBATCH.APP_ORI,AP.IDAP,AP_EXEC.STATUS,AP_EXEC.ISLOCKBY,AP.CP FROM PAYBATCH,AP,AP_EXEC WHERE AP.IDAP = AP_EXEC.IDAP AND PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0 AND AP.VPNAME = '")
            strSqlTaskQuery.Append(Entity_Name)
            ' Ordering by IDBATCH descending puts the highest batch ids on page 1 and gives the
            ' Move offset below a fixed order to count from.
            strSqlTaskQuery.Append("' ORDER BY PAYBATCH.IDBATCH DESC")

            strSqlQuery.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, strSqlQueryCpt.ToString(), oCmd, ""))

            oCmd.CommandText = strSqlTaskQuery.ToString()
            strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)
            oRs = oCmd.Execute

            If Not oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    oRs.Move((CType(p_strCurrentPage, Integer) - 1) * CType(p_strPageSize, Integer))
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                Else
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                End If

                oRs.Close()
                oRs = Nothing

                strSqlQuery.Append("<lsthstap>")
                ' Fields by position: 0 IDBATCH, 1 DATATYPE, 2 APP_DESC, 3 APP_ORI, 4 IDAP, 5
                ' AP_EXEC.STATUS, 6 ISLOCKBY, 7 CP.
                For i = 0 To values.GetLength(1) - 1
                    strSqlQuery.Append("<row>")
                    strSqlQuery.Append("<idbatch>")
                    strSqlQuery.Append(values.GetValue(0, i).ToString())
                    strSqlQuery.Append("</idbatch>")
                    strSqlQuery.Append("<datatype>")
                    strSqlQuery.Append(values.GetValue(1, i).ToString())
                    strSqlQuery.Append("</datatype>")
                    strSqlQuery.Append("<app_desc><![CDATA[")
                    strSqlQuery.Append(values.GetValue(2, i).ToString())
                    strSqlQuery.Append("]]></app_desc>")
                    strSqlQuery.Append("<app_ori><![CDATA[")
                    strSqlQuery.Append(values.GetValue(3, i).ToString())
                    strSqlQuery.Append("]]></app_ori>")
                    strSqlQuery.Append("<idap>")
                    strSqlQuery.Append(values.GetValue(4, i).ToString())
                    strSqlQuery.Append("</idap>")
                    strSqlQuery.Append("<s>")
                    strSqlQuery.Append(values.GetValue(5, i).ToString())
                    strSqlQuery.Append("</s>")
                    strSqlQuery.Append("<b>")
                    strSqlQuery.Append(values.GetValue(6, i).ToString())
                    strSqlQuery.Append("</b>")
                    strSqlQuery.Append("<lstcat>")
                    ' The category query keys on field 4 here, because field 0 of this result is
                    ' the batch id, not the series id.
                    strSqlTaskQuery.Append("SELECT CAT_TRANS_PAY.LIBELLE FROM CAT_TRANS_PAY,AP_CAT WHERE AP_CAT.IDCAT = CAT_TRANS_PAY.IDCAT AND CAT_TRANS_PAY.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                    strSqlTaskQuery.Append(User_Name)
                    strSqlTaskQuery.Append("') AND IDAP = ")
                    strSqlTaskQuery.Append(values.GetValue(4, i).ToString())
                    strSqlTaskQuery.Append(" AND ")

                    ''''' VB Project work item: 8174
                    If CInt(values.GetValue(1, i)) = 7 AndAlso CP_Type = 1 Then
                        ' Data type is field 1 and CP is field 7 in this query, but the rule
                        ' matches ImplLstSeries. CP = 1 passes type 1; otherwise only the entity's
                        ' categories with RESCP = 0 are listed.
                        If (CInt(values.GetValue(7, i)) = 1) Then
                            strSqlTaskQuery.Append(Me.GetCatTransPayClauseForOp(values.GetValue(1, i).ToString(), "CAT_TRANS_PAY", 1, CP_Name, Entity_Name))
                        Else
                            strSqlTaskQuery.Append("CAT_TRANS_PAY.VPNAME='")
                            strSqlTaskQuery.Append(Entity_Name)
                            strSqlTaskQuery.Append("' AND CAT_TRANS_PAY.RESCP = 0")
                        End If
                    Else
                        strSqlTaskQuery.Append(Me.GetCatTransPayClauseForOp(values.GetValue(1, i).ToString(), "CAT_TRANS_PAY", CP_Type, CP_Name, Entity_Name))
                    End If

                    oCmd.CommandText = strSqlTaskQuery.ToString()
                    strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)
                    oRs = oCmd.Execute
                    While Not oRs.EOF
                        strSqlQuery.Append("<n><![CDATA[")
                        strSqlQuery.Append(oRs.Fields("LIBELLE").Value.ToString)
                        strSqlQuery.Append("]]></n>")
                        oRs.MoveNext()
                    End While
                    oRs.Close()
                    oRs = Nothing

                    strSqlQuery.Append("</lstcat>")
                    strSqlQuery.Append("</row>")
                Next
                strSqlQuery.Append("</lsthstap>")
            Else
                oRs = Nothing
            End If

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            ImplLstHstSeries = strSqlQuery.ToString()

        Catch ex As Exception
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            Call FreeDbContext(oRs, oCmd, oCnx, 0)

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7008]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7008]" + ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Shows one run of one series: the run status from AP_EXEC as attribute s, then a page of its
    ''' AP_EXEC_HST task lines. Each line carries status, label, begin and end times, IDRAP, IDREJ,
    ''' job, task and task type. Both ids pass through SqlInteger for the queries, while the
    ''' attributes echo the input strings as given.
    ''' </summary>
    Public Function ImplEditHstSeries(ByVal p_strIdSerie As String, ByVal p_strIdBatch As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        Dim strSqlQuery As StringBuilder = New StringBuilder("", 4096)
        Dim strSqlTaskQuery As StringBuilder = New StringBuilder("", 1024)
        Dim strSqlQueryCpt As StringBuilder = New StringBuilder("", 1024)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim oRs As ADODB.Recordset = Nothing
        Dim values As Array
        Dim i As Int32
        Dim strStatus As String = Nothing

        ImplEditHstSeries = ""

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            oCmd.ActiveConnection = oCnx

            strSqlTaskQuery.Append("SELECT AP_EXEC.STATUS FROM AP_EXEC WHERE AP_EXEC.IDAP = ")
            strSqlTaskQuery.Append(SqlInteger(p_strIdSerie))
            strSqlTaskQuery.Append(" AND AP_EXEC.IDBATCH = ")
            strSqlTaskQuery.Append(SqlInteger(p_strIdBatch))
            oCmd.CommandText = strSqlTaskQuery.ToString()
            strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)

            oRs = oCmd.Execute()

            ' When no AP_EXEC row matches, strStatus stays Nothing and appending it writes
            ' nothing, so the s attribute ends up empty.
            If Not oRs.EOF Then
                strStatus = oRs.Fields("STATUS").Value.ToString()
            End If

            strSqlQueryCpt.Append("SELECT COUNT(*) AS NUMELMNT FROM AP_EXEC_HST WHERE AP_EXEC_HST.IDAP = ")
            strSqlQueryCpt.Append(SqlInteger(p_strIdSerie))
            strSqlQueryCpt.Append(" AND AP_EXEC_HST.IDBATCH = ")
            strSqlQueryCpt.Append(SqlInteger(p_strIdBatch))


            ' POS is 1 for lines without DATE_BEGIN, so sorting on POS first puts those lines
            ' after every started line, and started lines follow in start order. Example: lines
            ' begun at 10:00 and 09:00 plus one not started come out as 09:00, 10:00, then the
            ' unstarted one.
            strSqlTaskQuery.Append("SELECT AP_EXEC_HST.STATUS,AP_EXEC_HST.LABEL,AP_EXEC_HST.DATE_BEGIN,AP_EXEC_HST.DATE_END,AP_EXEC_HST.IDRAP,AP_EXEC_HST.IDREJ,AP_EXEC_HST.IDJOB,AP_EXEC_HST.IDTASK,AP_EXEC_HST.TASKTYPE, CASE WHEN AP_EXEC_HST.DATE_BEGIN IS NULL THEN 1 ELSE 0 END AS POS FROM AP_EXEC_HST WHERE AP_EXEC_HST.IDAP = ")
            strSqlTaskQuery.Append(SqlInteger(p_strIdSerie))
            strSqlTaskQuery.Append(" AND AP_EXEC_HST.IDBATCH = ")
            strSqlTaskQuery.Append(SqlInteger(p_strIdBatch))
            strSqlTaskQuery.Append(" ORDER BY POS ASC,DATE_BEGIN ASC")

            strSqlQuery.Append(Me.GetPagination(p_strCurrentPage, p_strPageSize, strSqlQueryCpt.ToString(), oCmd, ""))
            oCmd.CommandText = strSqlTaskQuery.ToString()
            strSqlTaskQuery.Remove(0, strSqlTaskQuery.Length)
            oRs = oCmd.Execute()

            If Not oRs.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Paging works as in ImplLstSeries: page 2 with size 10 skips 10 lines and
                    ' reads up to 10.
                    oRs.Move((CType(p_strCurrentPage, Integer) - 1) * CType(p_strPageSize, Integer))
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                Else
                    values = oRs.GetRows(CType(p_strPageSize, Integer))
                End If

                oRs.Close()
                oRs = Nothing

                ' The <lsthstap> element is written only when the run has history lines; otherwise
                ' only the pagination output is returned.
                strSqlQuery.Append("<lsthstap idbatch=""")
                strSqlQuery.Append(p_strIdBatch)
                strSqlQuery.Append(""" idap=""")
                strSqlQuery.Append(p_strIdSerie)
                strSqlQuery.Append(""" s=""")
                strSqlQuery.Append(strStatus)
                strSqlQuery.Append(""">")

                For i = 0 To values.GetLength(1) - 1
                    strSqlQuery.Append("<row>")
                    strSqlQuery.Append("<s>")
                    strSqlQuery.Append(values.GetValue(0, i).ToString())
                    strSqlQuery.Append("</s>")
                    strSqlQuery.Append("<label><![CDATA[")
                    strSqlQuery.Append(values.GetValue(1, i).ToString())
                    strSqlQuery.Append("]]></label>")
                    strSqlQuery.Append("<dateb>")
                    ' DBNull prints as empty text, so an unset begin time leaves <dateb> empty and
                    ' the DateTime conversion is skipped. With thread locale 1033 the month is
                    ' written before the day, otherwise the day comes first; both formats use a
                    ' 24-hour clock.
                    If Not String.IsNullOrEmpty(values.GetValue(2, i).ToString()) Then
                        If (GetThreadLocale() = 1033) Then
                            strSqlQuery.Append(CType(values.GetValue(2, i), DateTime).ToString("MM/dd/yyyy HH:mm:ss"))
                        Else
                            strSqlQuery.Append(CType(values.GetValue(2, i), DateTime).ToString("dd/MM/yyyy HH:mm:ss"))
                        End If
                    End If
                    strSqlQuery.Append("</dateb>")
                    strSqlQuery.Append("<datee>")
                    ' The end time follows the same null check and locale rule for <datee>.
                    If Not String.IsNullOrEmpty(values.GetValue(3, i).ToString()) Then
                        If (GetThreadLocale() = 1033) Then
                            strSqlQuery.Append(CType(values.GetValue(3, i), DateTime).ToString("MM/dd/yyyy HH:mm:ss"))
                        Else
                            strSqlQuery.Append(CType(values.GetValue(3, i), DateTime).ToString("dd/MM/yyyy HH:mm:ss"))
                        End If
                    End If
                    strSqlQuery.Append("</datee>")
                    strSqlQuery.Append("<rpt>")
                    strSqlQuery.Append(values.GetValue(4, i).ToString())
                    strSqlQuery.Append("</rpt>")
                    strSqlQuery.Append("<rj>")
                    strSqlQuery.Append(values.GetValue(5, i).ToString())
                    strSqlQuery.Append("</rj>")
                    strSqlQuery.Append("<idjob>")
                    strSqlQuery.Append(values.GetValue(6, i).ToString())
                    strSqlQuery.Append("</idjob>")
                    strSqlQuery.Append("<idtask>")
                    strSqlQuery.Append(values.GetValue(7, i).ToString())
                    strSqlQuery.Append("</idtask>")
                    strSqlQuery.Append("<tasktype>")
                    strSqlQuery.Append(values.GetValue(8, i).ToString())
                    strSqlQuery.Append("</tasktype>")
                    strSqlQuery.Append("</row>")
                Next
                strSqlQuery.Append("</lsthstap>")
            Else
                oRs.Close()
                oRs = Nothing
            End If

            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            ImplEditHstSeries = strSqlQuery.ToString()

        Catch ex As Exception
            strSqlQueryCpt = Nothing
            strSqlTaskQuery = Nothing
            Call FreeDbContext(oRs, oCmd, oCnx, 0)

            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7009]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7009]" + ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resumes one task of a run in a single transaction. The batch moves from status 3 to 1, and a
    ''' STATUS_PAYBATCH row is added only if that change happened. The task's AP_EXEC_HST line goes
    ''' from 3 to 0 with its times and job cleared, and the series run moves from 5 to 6. Each
    ''' UPDATE tests the old status in its WHERE clause, so a second identical call changes nothing.
    ''' </summary>
    Public Sub ImplStartTaskNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String, ByVal p_strIdTask As String)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 512)
        Dim oRecordAffected As Object = Nothing
        Dim intIndex As Integer = 0

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            intIndex = oCnx.BeginTrans()
            oCmd.ActiveConnection = oCnx

            strSqlQuery.Append("UPDATE PAYBATCH SET STATUS = 1 WHERE STATUS = 3 AND IDBATCH = ")
            strSqlQuery.Append(SqlInteger(p_strIdBatch))
            oCmd.CommandText = strSqlQuery.ToString()

            ' Execute fills its first argument with the number of affected rows. That number is 0
            ' when the batch was not in status 3, and then no history row is written.
            oCmd.Execute(oRecordAffected)

            strSqlQuery.Remove(0, strSqlQuery.Length)

            If CInt(oRecordAffected) > 0 Then
                strSqlQuery.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
                strSqlQuery.Append(SqlInteger(p_strIdBatch))
                ' {fn now()} is the ODBC scalar function for the current time, so the database
                ' supplies the time stamp.
                strSqlQuery.Append(",1,{fn now()},'")
                strSqlQuery.Append(User_Name + "',N'")
                ' The full name has its single quotes doubled so it stays inside its N'' literal.
                strSqlQuery.Append(FullUser_Name.Replace("'", "''"))
                strSqlQuery.Append("')")
                oCmd.CommandText = strSqlQuery.ToString()
                oCmd.Execute()
                strSqlQuery.Remove(0, strSqlQuery.Length)
            End If

            ' Clearing DATE_BEGIN gives the reset line POS 1 in ImplEditHstSeries, which lists it
            ' after the started lines.
            strSqlQuery.Append("UPDATE AP_EXEC_HST SET STATUS = 0, DATE_BEGIN = NULL, DATE_END = NULL, IDJOB = NULL WHERE STATUS = 3 AND IDAP = ")
            strSqlQuery.Append(SqlInteger(p_strIdAp))
            strSqlQuery.Append(" AND IDBATCH = ")
            strSqlQuery.Append(SqlInteger(p_strIdBatch))
            strSqlQuery.Append(" AND IDTASK = ")
            strSqlQuery.Append(SqlInteger(p_strIdTask))
            oCmd.CommandText = strSqlQuery.ToString()
            oCmd.Execute()
            strSqlQuery.Remove(0, strSqlQuery.Length)

            strSqlQuery.Append("UPDATE AP_EXEC SET STATUS = 6 WHERE STATUS = 5 AND IDAP = ")
            strSqlQuery.Append(SqlInteger(p_strIdAp))
            strSqlQuery.Append(" AND IDBATCH = ") ''''' VB Project Work Item: 12502
            strSqlQuery.Append(SqlInteger(p_strIdBatch))
            oCmd.CommandText = strSqlQuery.ToString()
            oCmd.Execute()

            ' The three updates and the optional insert all commit together.
            oCnx.CommitTrans
            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQuery = Nothing

        Catch ex As Exception
            strSqlQuery = Nothing
            Dim oRs As Recordset = Nothing
            FreeDbContext(oRs, oCmd, oCnx, intIndex)
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7010]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7010]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops a run in one transaction. The batch moves from status 3 to 2, and a STATUS_PAYBATCH
    ''' row with status 6 is added only when that update changed a row. The series run then moves
    ''' from 5 to 7. As in ImplStartTaskNow, each UPDATE tests the old status, so repeating the call
    ''' changes nothing.
    ''' </summary>
    Public Sub ImplStopSerieNow(ByVal p_strIdAp As String, ByVal p_strIdBatch As String)
        Dim oCnx As ADODB.Connection = New ADODB.Connection
        Dim oCmd As ADODB.Command = New ADODB.Command
        Dim strSqlQuery As StringBuilder = New StringBuilder("", 512)
        Dim oRecordAffected As Object = Nothing
        Dim intIndex As Integer = 0

        Try
            InitCommand(oCmd, True)

            oCnx.CursorLocation = CursorLocationEnum.adUseClient
            oCnx.Open(Dsn_Fi)

            Call InitConnection(oCnx)

            intIndex = oCnx.BeginTrans()
            oCmd.ActiveConnection = oCnx

            strSqlQuery.Append("UPDATE PAYBATCH SET STATUS = 2 WHERE STATUS = 3 AND IDBATCH = ")
            strSqlQuery.Append(SqlInteger(p_strIdBatch))
            oCmd.CommandText = strSqlQuery.ToString()

            oCmd.Execute(oRecordAffected)
            strSqlQuery.Remove(0, strSqlQuery.Length)

            If CInt(oRecordAffected) > 0 Then
                strSqlQuery.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
                strSqlQuery.Append(SqlInteger(p_strIdBatch))
                ' The history row records status 6 here, while the PAYBATCH row itself was set to
                ' 2 above.
                strSqlQuery.Append(",6,{fn now()},'")
                strSqlQuery.Append(User_Name + "',N'")
                strSqlQuery.Append(FullUser_Name.Replace("'", "''"))
                strSqlQuery.Append("')")
                oCmd.CommandText = strSqlQuery.ToString()
                oCmd.Execute()
                strSqlQuery.Remove(0, strSqlQuery.Length)
            End If

            strSqlQuery.Append("UPDATE AP_EXEC SET STATUS = 7 WHERE STATUS = 5 AND IDAP = ")
            strSqlQuery.Append(SqlInteger(p_strIdAp))
            strSqlQuery.Append(" AND IDBATCH = ")
            strSqlQuery.Append(SqlInteger(p_strIdBatch))
            oCmd.CommandText = strSqlQuery.ToString()
            oCmd.Execute()

            oCnx.CommitTrans
            oCmd = Nothing
            oCnx.Close()
            oCnx = Nothing
            strSqlQuery = Nothing

        Catch ex As Exception
            strSqlQuery = Nothing
            Dim oRs As Recordset = Nothing
            FreeDbContext(oRs, oCmd, oCnx, intIndex)
            If Not (WriteStackTrace) Then
                WriteStackTrace = True
                RaiseComException("[7011]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[7011]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the subquery that selects every APTYPE 0 series id of the entity. ImplLstSeries
    ''' encodes the same text into nb_ref_rq, and the delete and status updates place it inside IN
    ''' (...).
    ''' </summary>
    Private Function m_SqlAllSeries() As String
        Return "SELECT AP.IDAP AS NUMELMNT FROM AP WHERE AP.APTYPE = 0 AND VPNAME = '" & Entity_Name & "'"
    End Function

    ''' <summary>
    ''' Normalizes an integer given as text before it goes into SQL. Surrounding blanks are trimmed,
    ''' only an optional leading sign and digits are accepted, and the number is printed back in
    ''' invariant culture. Example: ' -42 ' gives -42, and 007 gives 7. Text such as 12a or 1,000
    ''' throws FormatException, and a value outside the Long range throws OverflowException; callers
    ''' let both reach their catch blocks.
    ''' </summary>
    Private Function SqlInteger(ByVal p_strValue As String) As String
        Return Long.Parse(p_strValue.Trim(), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

End Class

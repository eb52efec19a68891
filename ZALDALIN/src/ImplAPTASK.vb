Imports System.Text

''' <summary>
''' Reads and writes the tasks of one AP_TASK list. It covers reordering, paged listing, the XML
''' views used by the task edit screen, creation, update and deletion. Every public method opens its
''' own ADODB connection from Dsn_Fi with a client-side cursor. The private helpers reuse the
''' command they are given, so their statements run on the caller's connection and, for create and
''' modify, inside the caller's transaction. Each method reports failures through RaiseComException
''' with its own bracketed numeric tag.
''' </summary>
Public Class ImplAPTASK
    Inherits BASE


    ''' <summary>
    ''' Swaps the task at position p_strPos with its neighbour, the one above for "UP" or below for
    ''' "DOWN". Both positions change in a single UPDATE limited to the rows of p_strIdAp. The
    ''' Boolean result is inverted: it starts True and is set False only at the end of the success
    ''' path, so callers must read False as success.
    ''' </summary>
    Public Function ImplSortTask(ByVal p_strIdAp As String, ByVal p_strPos As String, ByVal p_strUpOrDown As String) As Boolean

        Dim strSQL As New StringBuilder("", 1024)
        Dim cnCnx As New ADODB.Connection
        Dim cmCmd As New ADODB.Command

        ImplSortTask = True

        Try

            ' Connections are opened in the same order in every public method here: InitCommand on
            ' the fresh command, client cursor location, Open on Dsn_Fi, InitConnection on the
            ' open connection, then binding the command to the connection. ImplCreateTask and
            ' ImplModTask also start a transaction just before the binding.
            InitCommand(cmCmd)
            ' The cursor location is set before Open, so every recordset from this connection is
            ' client-side. That is what lets ImplLstTasks skip whole pages with Move and fetch
            ' them with GetRows.
            cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            cnCnx.Open(Dsn_Fi)

            InitConnection(cnCnx)
            cmCmd.ActiveConnection = cnCnx

            ' Both ids are passed through CLng and written back as canonical numbers before they
            ' are put into the SQL text. Text that isn't numeric throws and ends in the catch
            ' below. A fractional value is rounded, for example "3.6" becomes "4".
            p_strIdAp = CLng(p_strIdAp).ToString()
            p_strPos = CLng(p_strPos).ToString()
            ' String.Compare without options is case-sensitive, so "up" or "Down" matches neither
            ' branch. In that case no statement is executed, the connection is still closed, and
            ' the method returns False as on success.
            If String.Compare(p_strUpOrDown, "UP") = 0 Then
                ' For "UP" with p_strPos 3, the statement sets TASKPOS 3 to 2 and every other
                ' matched row to its position plus one, limited to TASKPOS in (3,3-1). The row at
                ' 3 moves to 2 and the row at 2 moves to 3. If no row holds the neighbouring
                ' position, only the task at p_strPos is matched and moved.
                strSQL.Append("UPDATE AP_TASK SET TASKPOS = CASE WHEN TASKPOS = ")
                strSQL.Append(p_strPos)
                strSQL.Append(" THEN TASKPOS - 1 ELSE TASKPOS + 1 END WHERE IDAP =")
                strSQL.Append(p_strIdAp)
                strSQL.Append(" AND TASKPOS in (")
                strSQL.Append(p_strPos)
                strSQL.Append(",")
                strSQL.Append(p_strPos)
                ' The neighbour position is computed by the database: the SQL text contains "3-1"
                ' rather than "2".
                strSQL.Append("-1)")
                cmCmd.CommandText = strSQL.ToString()
                ' adExecuteNoRecords tells ADO the statement returns no rows, so no recordset
                ' object is built. The write statements throughout this class are executed the
                ' same way.
                cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ElseIf String.Compare(p_strUpOrDown, "DOWN") = 0 Then
                ' "DOWN" mirrors "UP". With p_strPos 3 the rows at 3 and 3+1 are matched: 3
                ' becomes 4 and 4 becomes 3, again in one statement.
                strSQL.Append("UPDATE AP_TASK SET TASKPOS = CASE WHEN TASKPOS = ")
                strSQL.Append(p_strPos)
                strSQL.Append(" THEN TASKPOS + 1 ELSE TASKPOS - 1 END WHERE IDAP =")
                strSQL.Append(p_strIdAp)
                strSQL.Append(" AND TASKPOS in (")
                strSQL.Append(p_strPos)
                strSQL.Append(",")
                strSQL.Append(p_strPos)
                strSQL.Append("+1)")
                cmCmd.CommandText = strSQL.ToString()
                cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            cmCmd = Nothing
            ' On the success path the connection is closed here and the other objects are just
            ' dereferenced. On failure the catch releases them instead.
            cnCnx.Close()
            cnCnx = Nothing
            strSQL = Nothing



            ' Reached only when nothing above threw. If an exception occurs, this assignment is
            ' skipped and the result keeps its initial True.
            ImplSortTask = False

        Catch objException As Exception
            strSQL = Nothing

            ' The command and connection are handed to FreeDbContext. Nothing is passed in the
            ' recordset slot because this method opens no recordset.
            FreeDbContext(Nothing, cmCmd, cnCnx)

            ' WriteStackTrace works as a one-shot switch. The first error reported while it is
            ' False carries the stack trace inside an HTML comment after the tagged message, and
            ' the switch is then set, so later errors carry only the tag and message. Every method
            ' in this class ends with this pattern, each with its own tag.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8009]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8009]" & objException.Message)
            End If

        End Try


    End Function

    ''' <summary>
    ''' Returns the XML for one page of the tasks of p_strIdAp, ordered by TASKPOS. The result is a
    ''' pagination block followed, when the AP has tasks, by a &lt;lsttask&gt; element with one
    ''' &lt;row&gt; per task. The page and page size arrive as text and are converted where they are
    ''' used.
    ''' </summary>
    Public Function ImplLstTasks(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strIdAp As String) As String

        Dim strResponseXml As New StringBuilder("", 4096)
        Dim strSQLCount As New StringBuilder("", 1024)
        Dim strSQL As New StringBuilder("", 1024)
        Dim cnCnx As New ADODB.Connection
        Dim rcSet As ADODB.Recordset = Nothing
        ' Receives the result of Recordset.GetRows, a two-dimensional array indexed (field, row).
        ' Its field order is the column order of the SELECT below.
        Dim arrTaskInfo As Array
        Dim intInd As Integer
        Dim cmCmd As New ADODB.Command

        ImplLstTasks = ""

        Try

            ' IsNullOrEmpty covers both a missing and an empty id. That branch builds a fixed
            ' response with zero elements and one page, and never opens a connection.
            If String.IsNullOrEmpty(p_strIdAp) Then
                'send xml default response
                strResponseXml.Append("<pagination><pagesize>")
                ' In this branch the page size is echoed exactly as received; it is converted only
                ' in the database branch.
                strResponseXml.Append(p_strPageSize)
                strResponseXml.Append("</pagesize><numelmt>0</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination>")
            Else


                InitCommand(cmCmd)
                cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

                cnCnx.Open(Dsn_Fi)

                InitConnection(cnCnx)
                cmCmd.ActiveConnection = cnCnx


                ' The id is normalised with CLng, as in ImplSortTask, before it is used in both
                ' the count query and the row query.
                p_strIdAp = CLng(p_strIdAp).ToString()
                ' The count query and the row query share the same WHERE clause. The totals given
                ' to GetPagination therefore describe the same set of rows that is paged below.
                strSQLCount.Append("SELECT COUNT(*) AS NUMELMNT FROM AP_TASK WHERE AP_TASK.IDAP = ")
                strSQLCount.Append(p_strIdAp)

                strSQL.Append("SELECT AP_TASK.IDTASK,AP_TASK.LABEL,AP_TASK.TASKPOS,AP_TASK.TASKTYPE,AP_TASK.RUNTASK FROM AP_TASK WHERE AP_TASK.IDAP = ")
                strSQL.Append(p_strIdAp)
                ' Ordering by TASKPOS ascending makes page boundaries follow task order, because
                ' the paging below counts rows in this order.
                strSQL.Append(" ORDER BY AP_TASK.TASKPOS ASC")

                ' GetPagination receives the current page, the page size, the count SQL and the
                ' already connected command, and its text is placed first in the response. The row
                ' query is assigned to the command only after this call, because the same command
                ' object is passed to it.
                strResponseXml.Append(GetPagination(p_strCurrentPage, p_strPageSize, strSQLCount.ToString(), cmCmd))

                cmCmd.CommandText = strSQL.ToString()
                ' CommandText already holds the separate string produced by ToString, so clearing
                ' the builder for reuse does not change the pending query. Every method here
                ' relies on this clear-after-assign pattern.
                strSQL.Remove(0, strSQL.Length)

                ' The connection's client cursor location makes this a client-side recordset,
                ' which is what allows Move to skip rows before GetRows.
                rcSet = cmCmd.Execute()


                ' When the AP has no tasks, no <lsttask> element is written; the response holds
                ' only the pagination block.
                If Not rcSet.EOF = True Then

                    If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                        ' Skips (page - 1) * size rows from the first record, then takes at most
                        ' page-size rows. Page 3 with size 10 skips 20 rows and returns rows 21 to
                        ' 30, or fewer on the last page. Both strings must convert to Integer,
                        ' otherwise CType throws and the catch reports it.
                        rcSet.Move((CType(p_strCurrentPage, Integer) - 1) * CType(p_strPageSize, Integer))
                        arrTaskInfo = rcSet.GetRows(CType(p_strPageSize, Integer))
                    Else
                        ' Without a current page, the first page-size rows are returned, the same
                        ' as page 1.
                        arrTaskInfo = rcSet.GetRows(CType(p_strPageSize, Integer))
                    End If

                    ' The recordset is closed before the XML is built; the fetched rows stay
                    ' available in arrTaskInfo.
                    rcSet.Close()
                    rcSet = Nothing


                    strResponseXml.Append("<lsttask>")
                    ' GetLength(1) is the number of rows actually fetched. On the last page it can
                    ' be smaller than the page size.
                    For intInd = 0 To arrTaskInfo.GetLength(1) - 1
                        strResponseXml.Append("<row>")
                        strResponseXml.Append("<id>")
                        ' Field indexes 0 to 4 follow the SELECT list: IDTASK, LABEL, TASKPOS,
                        ' TASKTYPE, RUNTASK.
                        strResponseXml.Append(arrTaskInfo.GetValue(0, intInd).ToString())
                        strResponseXml.Append("</id>")
                        ' Only the label is wrapped in CDATA, so it may contain markup characters.
                        ' The other fields are written as their plain ToString text.
                        strResponseXml.Append("<label><![CDATA[")
                        strResponseXml.Append(arrTaskInfo.GetValue(1, intInd).ToString())
                        strResponseXml.Append("]]></label>")
                        strResponseXml.Append("<taskpos>")
                        strResponseXml.Append(arrTaskInfo.GetValue(2, intInd).ToString())
                        strResponseXml.Append("</taskpos>")
                        strResponseXml.Append("<tasktype>")
                        strResponseXml.Append(arrTaskInfo.GetValue(3, intInd).ToString())
                        strResponseXml.Append("</tasktype>")
                        strResponseXml.Append("<runtask>")
                        strResponseXml.Append(arrTaskInfo.GetValue(4, intInd).ToString())
                        strResponseXml.Append("</runtask>")
                        strResponseXml.Append("</row>")
                    Next
                    strResponseXml.Append("</lsttask>")
                Else
                    rcSet.Close()
                    rcSet = Nothing
                End If

                cmCmd = Nothing
                cnCnx.Close()
                cnCnx = Nothing
            End If

            strSQLCount = Nothing
            strSQL = Nothing

            ' Both branches return through this line. In the database branch the builder already
            ' holds the pagination block and the rows.
            ImplLstTasks = strResponseXml.ToString()


        Catch objException As Exception

            ' Unlike the other public methods, the recordset may still be open here, so it is
            ' passed to FreeDbContext along with the command and connection.
            FreeDbContext(rcSet, cmCmd, cnCnx)
            strSQLCount = Nothing
            strSQL = Nothing


            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8000]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8000]" & objException.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Appends default schedule fields for a task that has no calendar yet, all taken from the
    ''' current local date. Repeat counters are set to 1, today's weekday is flagged, today's day
    ''' and month fill the monthly and yearly fields, and today is both start and end date.
    ''' m_ViewAddTask uses it for new tasks; m_ViewModTask uses it when a task is not in calendar
    ''' mode.
    ''' </summary>
    Private Sub m_initPlanifie(ByVal p_strXml As StringBuilder)

        Dim daToday As Date

        daToday = Nothing

        Try

            ' The daily day count and the weekly interval both default to 1.
            p_strXml.Append("<p0_nb_days>1</p0_nb_days><p1_week>1</p1_week>")

            daToday = DateTime.Now
            ' Exactly one empty weekday element is written. Monday maps to p1_lun and so on
            ' through Sunday to p1_dim, the same names that m_insertStartTask saves as P1_LUN to
            ' P1_DIM. Each DayOfWeek value has a branch, so one flag is always set.
            If daToday.DayOfWeek = DayOfWeek.Monday Then
                p_strXml.Append("<p1_lun/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Tuesday Then
                p_strXml.Append("<p1_mar/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Wednesday Then
                p_strXml.Append("<p1_mer/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Thursday Then
                p_strXml.Append("<p1_jeu/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Friday Then
                p_strXml.Append("<p1_ven/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Saturday Then
                p_strXml.Append("<p1_sam/>")
            ElseIf daToday.DayOfWeek = DayOfWeek.Sunday Then
                p_strXml.Append("<p1_dim/>")
            End If

            p_strXml.Append("<p2_numday>")
            ' ToString("dd") gives a two-digit day of the month, for example 07 for the seventh.
            ' The same value fills p3_days_0 below.
            p_strXml.Append(daToday.ToString("dd"))
            p_strXml.Append("</p2_numday>")
            ' The monthly counters p2_numday_month, p2_nieme and p2_nieme_month default to 1, as
            ' does the yearly p3_nieme.
            p_strXml.Append("<p2_numday_month>1</p2_numday_month>")
            p_strXml.Append("<p2_days>")
            p_strXml.Append(daToday.DayOfWeek)
            p_strXml.Append("</p2_days>")
            p_strXml.Append("<p2_nieme>1</p2_nieme>")
            p_strXml.Append("<p2_nieme_month>1</p2_nieme_month>")


            p_strXml.Append("<p3_days_0>")
            p_strXml.Append(daToday.ToString("dd"))
            p_strXml.Append("</p3_days_0>")
            p_strXml.Append("<p3_month_0>")
            ' ToString("MM") gives a two-digit month, and it fills both p3_month_0 and p3_month_1.
            p_strXml.Append(daToday.ToString("MM"))
            p_strXml.Append("</p3_month_0>")
            p_strXml.Append("<p3_nieme>1</p3_nieme>")
            p_strXml.Append("<p3_days_1>")
            p_strXml.Append(daToday.DayOfWeek)
            p_strXml.Append("</p3_days_1>")
            p_strXml.Append("<p3_month_1>")
            p_strXml.Append(daToday.ToString("MM"))
            p_strXml.Append("</p3_month_1>")

            ' When GetThreadLocale returns 1033, dates are written month first (MM/dd/yyyy);
            ' otherwise they are written day first (dd/MM/yyyy). m_insertModmass and
            ' m_insertStartTask read dates back with the same rule. In .NET custom formats the /
            ' stands for the current culture's date separator, not a literal slash.
            If GetThreadLocale() = 1033 Then
                p_strXml.Append("<startdate>")
                p_strXml.Append(daToday.ToString("MM/dd/yyyy"))
                p_strXml.Append("</startdate>")
                p_strXml.Append("<enddate>")
                p_strXml.Append(daToday.ToString("MM/dd/yyyy"))
                p_strXml.Append("</enddate>")
            Else
                p_strXml.Append("<startdate>")
                p_strXml.Append(daToday.ToString("dd/MM/yyyy"))
                p_strXml.Append("</startdate>")
                p_strXml.Append("<enddate>")
                p_strXml.Append(daToday.ToString("dd/MM/yyyy"))
                p_strXml.Append("</enddate>")

            End If

            daToday = Nothing

        Catch objException As Exception

            ' The Date local holds no resource; resetting it in the catch has no effect on the
            ' error reported.
            daToday = Nothing

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException(" [8021] " & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException(" [8021] " & objException.Message)
            End If

        End Try


    End Sub


    ''' <summary>
    ''' Chooses what the add screen shows. With no IDTASK in the request, the defaults of
    ''' m_initPlanifie are appended. Otherwise the stored values of that task are shown through
    ''' m_ViewModTask, which then also needs IDAP in the request, because its ToString call would
    ''' fail on Nothing.
    ''' </summary>
    Private Sub m_ViewAddTask(ByRef p_oCmd As ADODB.Command, ByVal p_strXml As StringBuilder, ByRef p_arrValues As REQUESTDATA)

        Try

            If p_arrValues.Item("IDTASK") Is Nothing Then
                m_initPlanifie(p_strXml)
            Else
                ' Uses the caller's command and connection; this method opens nothing of its own.
                m_ViewModTask(p_oCmd, p_strXml, p_arrValues.Item("IDAP").ToString(), p_arrValues.Item("IDTASK").ToString())

            End If


        Catch objException As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8010]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8010]" & objException.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Appends the stored values of one task to p_strXml. It writes the AP_TASK fields, one element
    ''' per AP_TASK_DATA parameter, and then either the calendar schedule from AP_TASK_CAL and
    ''' AP_TASK_CAL_DATA or the m_initPlanifie defaults. It runs on the caller's command and leaves
    ''' the connection open; it closes only the recordsets it opens itself.
    ''' </summary>
    Private Sub m_ViewModTask(ByRef p_oCmd As ADODB.Command, ByVal p_strXml As StringBuilder, ByVal p_strIdAp As String, ByVal p_strIdTask As String)

        Dim strSQL As New StringBuilder("", 1024)
        Dim rcSet As ADODB.Recordset = Nothing
        ' Holds the RUNTASK value of the task, not TASKTYPE. It stays -1 when no AP_TASK row
        ' matches, and a value other than 0 later selects the m_initPlanifie defaults.
        Dim intTaskType As Integer = -1
        ' Stays 0 unless an AP_TASK_CAL row is found, and 0 skips the AP_TASK_CAL_DATA query.
        Dim lngIdCal As Long = 0

        Try

            'get information task
            p_strIdTask = CLng(p_strIdTask).ToString()
            ' Both ids are normalised with CLng before they go into the SQL text, so non-numeric
            ' ids throw into the catch.
            p_strIdAp = CLng(p_strIdAp).ToString()
            ' Both IDTASK and IDAP must match, so a task id belonging to another AP produces no
            ' task elements and falls through to the defaults.
            strSQL.Append("SELECT TASKPOS,LABEL,TASKTYPE,RUNTASK,MODEGESTBATCH FROM AP_TASK WHERE IDTASK = ")
            strSQL.Append(p_strIdTask)
            strSQL.Append(" AND IDAP = ")
            strSQL.Append(p_strIdAp)

            p_oCmd.CommandText = strSQL.ToString()
            strSQL.Remove(0, strSQL.Length)

            rcSet = p_oCmd.Execute()
            If rcSet.EOF = False Then
                p_strXml.Append("<taskpos>")
                ' Each field is written with ToString; a NULL column gives an empty element,
                ' because DBNull.ToString returns an empty string.
                p_strXml.Append(rcSet.Fields("TASKPOS").Value.ToString())
                p_strXml.Append("</taskpos>")
                p_strXml.Append("<tasklabel><![CDATA[")
                p_strXml.Append(rcSet.Fields("LABEL").Value.ToString())
                p_strXml.Append("]]></tasklabel>")
                p_strXml.Append("<tasktype>")
                p_strXml.Append(rcSet.Fields("TASKTYPE").Value.ToString())
                p_strXml.Append("</tasktype>")
                p_strXml.Append("<runtask>")
                p_strXml.Append(rcSet.Fields("RUNTASK").Value.ToString())
                p_strXml.Append("</runtask>")
                p_strXml.Append("<modegestbatch>")
                p_strXml.Append(rcSet.Fields("MODEGESTBATCH").Value.ToString())
                p_strXml.Append("</modegestbatch>")

                ' RUNTASK is read again as a number here; the text copy was written just above.
                ' This value decides below whether calendar data is read.
                intTaskType = rcSet.Fields("RUNTASK").Value
            End If
            ' The recordset is closed whether or not a row was found, before the variable is
            ' reused for the next query.
            rcSet.Close()
            rcSet = Nothing


            'get information data task
            strSQL.Append("SELECT * FROM AP_TASK_DATA WHERE IDTASK =")
            ' The parameter query uses IDTASK alone. Rows are written by the m_insert helpers,
            ' which store each value in one of TINTEGER, TSHORT, TDATETIME, TVARCHAR or TFLOAT.
            strSQL.Append(p_strIdTask)

            p_oCmd.CommandText = strSQL.ToString()
            strSQL.Remove(0, strSQL.Length)

            rcSet = p_oCmd.Execute()
            ' Each AP_TASK_DATA row yields one element per filled value column, named after
            ' DATANAME in lower case. A column counts as filled when its ToString is not empty,
            ' which excludes database NULL. Example: DATANAME OBX_ACCOUNT with TVARCHAR 512 gives
            ' <obx_account><![CDATA[512]]></obx_account>.
            While rcSet.EOF = False

                ' The five value columns are tested independently, so a row with two filled
                ' columns yields two elements with the same name.
                If Not String.IsNullOrEmpty(rcSet.Fields("TINTEGER").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                    p_strXml.Append(rcSet.Fields("TINTEGER").Value.ToString())
                    p_strXml.Append("</")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                End If

                If Not String.IsNullOrEmpty(rcSet.Fields("TSHORT").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                    p_strXml.Append(rcSet.Fields("TSHORT").Value.ToString())
                    p_strXml.Append("</")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                End If

                If Not String.IsNullOrEmpty(rcSet.Fields("TDATETIME").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                    ' Date values keep only the date part, in the same order m_initPlanifie uses:
                    ' month first under 1033, day first otherwise.
                    If GetThreadLocale() = 1033 Then
                        p_strXml.Append(CType(rcSet.Fields("TDATETIME").Value, Date).ToString("MM/dd/yyyy"))
                    Else
                        p_strXml.Append(CType(rcSet.Fields("TDATETIME").Value, Date).ToString("dd/MM/yyyy"))
                    End If
                    p_strXml.Append("</")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                End If

                If Not String.IsNullOrEmpty(rcSet.Fields("TVARCHAR").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    ' Only TVARCHAR is wrapped in CDATA. These are the free-text values the insert
                    ' helpers store as N'...' literals.
                    p_strXml.Append("><![CDATA[")
                    p_strXml.Append(rcSet.Fields("TVARCHAR").Value.ToString())
                    p_strXml.Append("]]></")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                End If

                ' TFLOAT is read here although none of the insert helpers in this class writes it;
                ' its text is emitted unchanged.
                If Not String.IsNullOrEmpty(rcSet.Fields("TFLOAT").Value.ToString()) Then
                    p_strXml.Append("<")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                    p_strXml.Append(rcSet.Fields("TFLOAT").Value.ToString())
                    p_strXml.Append("</")
                    p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                    p_strXml.Append(">")
                End If

                rcSet.MoveNext()
            End While
            rcSet.Close()
            rcSet = Nothing


            ' RUNTASK 0 is calendar mode. m_insertStartTask writes AP_TASK_CAL and
            ' AP_TASK_CAL_DATA only for RUNTASK "0", so only then is there a schedule to read. Any
            ' other value, including -1 for a missing task, falls through to the defaults.
            If intTaskType = 0 Then

                'get data task cal
                strSQL.Append("SELECT * FROM AP_TASK_CAL WHERE IDTASK =")
                ' The calendar row is looked up by IDTASK only; m_insertStartTask deletes older
                ' rows of the task before inserting one.
                strSQL.Append(p_strIdTask)

                p_oCmd.CommandText = strSQL.ToString()
                strSQL.Remove(0, strSQL.Length)

                rcSet = p_oCmd.Execute()
                ' Only the first AP_TASK_CAL row is used, and its IDCAL keys the detail query
                ' below.
                If rcSet.EOF = False Then
                    lngIdCal = rcSet.Fields("IDCAL").Value
                    ' starthour, startdate and period are written only when STARTDAYHOUR is set.
                    ' That column holds both the date and the time that m_insertStartTask built
                    ' from STARTDATE and STARTHOUR.
                    If Not String.IsNullOrEmpty(rcSet.Fields("STARTDAYHOUR").Value.ToString()) Then
                        p_strXml.Append("<starthour>")
                        ' HH:mm gives a 24-hour time with two digits each, for example 09:05,
                        ' which matches the hour:minute form m_insertStartTask splits on ':'.
                        p_strXml.Append(CType(rcSet.Fields("STARTDAYHOUR").Value, Date).ToString("HH:mm"))
                        p_strXml.Append("</starthour>")
                        p_strXml.Append("<startdate>")
                        If GetThreadLocale() = 1033 Then
                            p_strXml.Append(CType(rcSet.Fields("STARTDAYHOUR").Value, Date).ToString("MM/dd/yyyy"))
                        Else
                            p_strXml.Append(CType(rcSet.Fields("STARTDAYHOUR").Value, Date).ToString("dd/MM/yyyy"))
                        End If
                        p_strXml.Append("</startdate>")
                        p_strXml.Append("<period>")
                        ' CALTYPE is the PERIOD value saved by m_insertStartTask. Together with
                        ' the p0_ to p3_ elements read next, it restores the schedule form.
                        p_strXml.Append(rcSet.Fields("CALTYPE").Value)
                        p_strXml.Append("</period>")
                    End If

                End If
                rcSet.Close()
                rcSet = Nothing


                'get all data cal
                If lngIdCal <> 0 Then
                    strSQL.Append("SELECT * FROM AP_TASK_CAL_DATA WHERE IDCAL = ")
                    strSQL.Append(lngIdCal.ToString())

                    p_oCmd.CommandText = strSQL.ToString()
                    strSQL.Remove(0, strSQL.Length)

                    rcSet = p_oCmd.Execute()

                    ' Uses the same element rule as the AP_TASK_DATA loop, but reads only
                    ' TINTEGER, TSHORT and TDATETIME, the three columns m_insertStartTask fills in
                    ' AP_TASK_CAL_DATA. Names such as P1_LUN come out as p1_lun, matching the tags
                    ' m_initPlanifie writes for the defaults.
                    While rcSet.EOF = False

                        If Not String.IsNullOrEmpty(rcSet.Fields("TINTEGER").Value.ToString()) Then
                            p_strXml.Append("<")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                            p_strXml.Append(rcSet.Fields("TINTEGER").Value.ToString())
                            p_strXml.Append("</")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                        End If

                        If Not String.IsNullOrEmpty(rcSet.Fields("TSHORT").Value.ToString()) Then
                            p_strXml.Append("<")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                            p_strXml.Append(rcSet.Fields("TSHORT").Value.ToString())
                            p_strXml.Append("</")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                        End If

                        If Not String.IsNullOrEmpty(rcSet.Fields("TDATETIME").Value.ToString()) Then
                            p_strXml.Append("<")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                            If GetThreadLocale() = 1033 Then
                                p_strXml.Append(CType(rcSet.Fields("TDATETIME").Value, Date).ToString("MM/dd/yyyy"))
                            Else
                                p_strXml.Append(CType(rcSet.Fields("TDATETIME").Value, Date).ToString("dd/MM/yyyy"))
                            End If
                            p_strXml.Append("</")
                            p_strXml.Append(rcSet.Fields("DATANAME").Value.ToString().ToLower())
                            p_strXml.Append(">")
                        End If

                        rcSet.MoveNext()
                    End While
                    rcSet.Close()
                    rcSet = Nothing
                End If

            Else
                'init data cal
                m_initPlanifie(p_strXml)
            End If

            ' The builder is dropped only on success; the catch below does the same after
            ' releasing the recordset.
            strSQL = Nothing

        Catch objException As Exception
            ' Only the recordset belongs to this method, so it alone is passed to FreeDbContext.
            ' The command and connection are left to the caller, whose own catch handles them.
            FreeDbContext(rcSet, Nothing, Nothing)
            strSQL = Nothing

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8011]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8011]" & objException.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Builds the full XML for the task edit screen named by p_strCmd. It writes the command echo,
    ''' then the sections produced by GetLstNotif, GetLstSchemaRp, GetFilterPay and GetModelPay
    ''' (each receives the same builder), then a &lt;values&gt; block with an open id and, for
    ''' "ADDTASK" or "MODTASK", the task's values. DATATYPE and APLEVEL must be present in
    ''' p_arrValues, because their ToString calls throw on Nothing.
    ''' </summary>
    Public Function ImplViewTask(ByVal p_strCmd As String, ByRef p_arrValues As REQUESTDATA) As String
        Dim strResponseXml As New StringBuilder("", 4096)
        Dim cnCnx As New ADODB.Connection
        Dim cmCmd As New ADODB.Command

        ImplViewTask = ""

        Try

            InitCommand(cmCmd)
            cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            cnCnx.Open(Dsn_Fi)

            InitConnection(cnCnx)
            cmCmd.ActiveConnection = cnCnx

            'cmd xml response
            strResponseXml.Append("<cmd>")
            ' p_strCmd is echoed as given and then compared again below to choose the value
            ' helper.
            strResponseXml.Append(p_strCmd)
            strResponseXml.Append("</cmd>")

            'get notification
            GetLstNotif(cmCmd, strResponseXml, Entity_Name)

            'get all planification batch
            GetLstSchemaRp(cmCmd, strResponseXml, Entity_Name, p_arrValues.Item("DATATYPE").ToString())

            ' IDCATLST is set to an empty string when it is absent, so the ToString calls below
            ' never meet Nothing. Since REQUESTDATA is passed ByRef and modified through Item, the
            ' caller sees the empty entry afterwards.
            If p_arrValues.Item("IDCATLST") Is Nothing Then
                p_arrValues.Item("IDCATLST") = ""
            End If


            'get all filter
            If String.Compare(p_arrValues.Item("APLEVEL").ToString(), "0") = 0 Then
                ' This branch handles APLEVEL "0", with filter kind "2" and model kind "1". The
                ' ElseIf below tests for a Compare result of 1, which holds for any APLEVEL that
                ' sorts after "0", such as "1" or "10". An empty APLEVEL compares as -1 and gets
                ' neither filters nor models.
                GetFilterPay(cmCmd, strResponseXml, Entity_Name, User_Name, p_arrValues.Item("DATATYPE").ToString(), p_arrValues.Item("IDCATLST").ToString(), "2")

                'get model
                GetModelPay(cmCmd, strResponseXml, Entity_Name, User_Name, "1", p_arrValues.Item("DATATYPE").ToString())
            ElseIf String.Compare(p_arrValues.Item("APLEVEL").ToString(), "0") = 1 Then
                ' Levels sorting after "0" use filter kind "3" and model kind "2".
                GetFilterPay(cmCmd, strResponseXml, Entity_Name, User_Name, p_arrValues.Item("DATATYPE").ToString(), p_arrValues.Item("IDCATLST").ToString(), "3")

                'get model
                GetModelPay(cmCmd, strResponseXml, Entity_Name, User_Name, "2", p_arrValues.Item("DATATYPE").ToString())
            End If


            ' <values> is opened after all the list sections; the add and modify helpers append
            ' their elements inside it.
            strResponseXml.Append("<values>")

            'get open wkf
            If String.Compare(p_arrValues.Item("DATATYPE").ToString(), "6") = 0 Then
                ' DATATYPE "6" gives openid 47, "7" gives 450, and every other value gives 45, so
                ' exactly one openid is written.
                strResponseXml.Append("<openid>47</openid>")
            ElseIf String.Compare(p_arrValues.Item("DATATYPE").ToString(), "7") = 0 Then
                strResponseXml.Append("<openid>450</openid>")
            Else
                strResponseXml.Append("<openid>45</openid>")
            End If

            ' Any other p_strCmd leaves <values> holding only the openid.
            If String.Compare(p_strCmd, "ADDTASK") = 0 Then
                ' ADDTASK goes through m_ViewAddTask, which shows defaults unless the request
                ' already names an IDTASK.
                m_ViewAddTask(cmCmd, strResponseXml, p_arrValues)
            ElseIf String.Compare(p_strCmd, "MODTASK") = 0 Then
                ' MODTASK needs both IDAP and IDTASK in the request.
                m_ViewModTask(cmCmd, strResponseXml, p_arrValues.Item("IDAP").ToString(), p_arrValues.Item("IDTASK").ToString())
            End If

            strResponseXml.Append("</values>")

            cmCmd = Nothing
            ' The connection is closed only on the success path; on failure the catch hands it to
            ' FreeDbContext.
            cnCnx.Close()
            cnCnx = Nothing

            ImplViewTask = strResponseXml.ToString()


        Catch objException As Exception

            FreeDbContext(Nothing, cmCmd, cnCnx)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8001]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8001]" & objException.Message)
            End If

        End Try

    End Function


    ''' <summary>
    ''' Replaces the AP_TASK_DATA parameters of a TASKTYPE 1 task with the values in the request.
    ''' All existing rows of the task are deleted, then one row is inserted per key found. It runs
    ''' on the caller's command, inside the transaction opened by ImplCreateTask or ImplModTask, so
    ''' the delete and the inserts commit or fail together with the task row.
    ''' </summary>
    Private Sub m_insertEnrichdata(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            ' Deleting first makes the saved set match the request: a key left out of the request
            ' has no row afterwards, and saving twice never duplicates a name.
            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("apply_model") Is Nothing Then
                ' Flag-like values go into TSHORT as bare numbers, so their text has to be numeric
                ' for the statement to run. apply_model, apply_model_for_nocat and
                ' force_model_values are written whenever their keys exist.
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('apply_model',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("apply_model").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("apply_model_for_nocat") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('apply_model_for_nocat',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("apply_model_for_nocat").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' model_for_nocat and enrichdatarpt are also skipped when their value is empty.
            If Not p_arrValues.Item("model_for_nocat") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("model_for_nocat").ToString()) Then
                ' Text values go into TVARCHAR as an N'...' Unicode literal with each single quote
                ' doubled, so l'ordre is written as N'l''ordre'.
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('model_for_nocat',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("model_for_nocat").ToString().Replace("'", "''"))
                strSQL.Append("')")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("force_model_values") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('force_model_values',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("force_model_values").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("enrichdatarpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("enrichdatarpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('enrichdatarpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("enrichdatarpt").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            ' The builder is dropped on both exits; there are no ADO objects of its own to
            ' release.
            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8003]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8003]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same replace pattern as m_insertEnrichdata for TASKTYPE 2. The task's AP_TASK_DATA
    ''' rows are deleted, then the send flag, the two text groups, the errors-only flag, the report
    ''' flag with its optional level, and the execution-date flag are inserted when present.
    ''' </summary>
    Private Sub m_insertCtrldata(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            ' ctrlsendrpt needs only to be present; each key after it also needs a non-empty
            ' value.
            If Not p_arrValues.Item("ctrlsendrpt") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('ctrlsendrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("ctrlsendrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' ctrlgrp1 and ctrlgrp2 are free text, stored in TVARCHAR with quotes doubled and read
            ' back inside CDATA by m_ViewModTask.
            If Not p_arrValues.Item("ctrlgrp1") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrlgrp1").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('ctrlgrp1',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("ctrlgrp1").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("ctrlgrp2") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrlgrp2").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('ctrlgrp2',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("ctrlgrp2").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("ctrlsendonlyerr") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrlsendonlyerr").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('ctrlsendonlyerr',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("ctrlsendonlyerr").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("ctrlrpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrlrpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('ctrlrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("ctrlrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)

                ' ctrlrptlevel is nested inside the ctrlrpt branch. It is saved only when ctrlrpt
                ' was saved, so a level sent without ctrlrpt is dropped.
                If Not p_arrValues.Item("ctrlrptlevel") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrlrptlevel").ToString()) Then
                    strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('ctrlrptlevel',")
                    strSQL.Append(p_lngIdTask.ToString())
                    strSQL.Append(",N'")
                    strSQL.Append(p_arrValues.Item("ctrlrptlevel").ToString().Replace("'", "''"))
                    strSQL.Append("')")

                    p_oCmd.CommandText = strSQL.ToString()
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    strSQL.Remove(0, strSQL.Length)
                End If
            End If


            ' ctrldateexec is stored as a TSHORT number, not as a date.
            If Not p_arrValues.Item("ctrldateexec") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("ctrldateexec").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('ctrldateexec',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("ctrldateexec").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8004]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8004]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the AP_TASK_DATA rows of a TASKTYPE 3 task with the request's values. These are a
    ''' filter id, date switches and values, account codes and labels, a bank flag, three more
    ''' account codes and a report flag. Two values, od1 and nd1, are typed dates that are rebuilt
    ''' as ODBC timestamp literals; the rest are stored as numbers or quoted text.
    ''' </summary>
    Private Sub m_insertModmass(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 4096)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()


            ' Holds the '/'-separated parts of a date; it is reused for od1 and then nd1.
            Dim arrValues() As String


            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("modmassfilter") Is Nothing Then
                ' The filter goes into TINTEGER as a bare number whenever the key exists;
                ' activedate and olddate below are TSHORT flags with the same presence-only rule.
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('modmassfilter',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("modmassfilter").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("activedate") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('activedate',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("activedate").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("olddate") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('olddate',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("olddate").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("od1") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od1").ToString()) Then
                ' The input needs at least three '/'-separated parts, or indexing throws. The
                ' third part is the year and is copied unchanged.
                arrValues = p_arrValues.Item("od1").ToString().Split("/"c)

                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TDATETIME) VALUES ('od1',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                ' {ts '...'} is the ODBC timestamp escape, which the driver translates regardless
                ' of the server's own date format.
                strSQL.Append("{ts '")
                strSQL.Append(arrValues(2))
                strSQL.Append("-")

                ' The part order follows the same locale rule as m_initPlanifie: under 1033 the
                ' input is read as month/day/year, otherwise as day/month/year. Single-digit parts
                ' get a leading zero. So 7/3/YYYY becomes {ts 'YYYY-07-03 00:00:00'} under 1033
                ' and {ts 'YYYY-03-07 00:00:00'} otherwise.
                If GetThreadLocale() = 1033 Then
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                    strSQL.Append("-")
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                Else
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                    strSQL.Append("-")
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                End If

                ' Only the date is kept; the time is fixed at midnight.
                strSQL.Append(" 00:00:00'})")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            ' od2, od3, newdate and nd2 are TSHORT numbers, written only when non-empty.
            If Not p_arrValues.Item("od2") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od2").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('od2',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("od2").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("od3") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od3").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('od3',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("od3").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("newdate") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("newdate").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('newdate',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("newdate").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            ' nd1 is converted exactly like od1, with the same locale-dependent part order and
            ' zero padding.
            If Not p_arrValues.Item("nd1") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("nd1").ToString()) Then
                arrValues = p_arrValues.Item("nd1").ToString().Split("/"c)

                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TDATETIME) VALUES ('nd1',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append("{ts '")
                strSQL.Append(arrValues(2))
                strSQL.Append("-")

                If GetThreadLocale() = 1033 Then
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                    strSQL.Append("-")
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                Else
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                    strSQL.Append("-")
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                End If

                strSQL.Append(" 00:00:00'})")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("nd2") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("nd2").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('nd2',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("nd2").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            ' activeacct is written whenever the key exists; the account fields after it also need
            ' a non-empty value.
            If Not p_arrValues.Item("activeacct") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('activeacct',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("activeacct").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("oldcpte") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("oldcpte").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('oldcpte',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("oldcpte").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("oc1") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("oc1").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('oc1',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("oc1").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("oclist") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("oclist").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('oclist',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("oclist").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' The OBX_ account codes and labels keep their upper-case DATANAME. m_ViewModTask
            ' lowers the name when reading them back, so OBX_ACCOUNT_TO is shown as
            ' <obx_account_to>.
            If Not p_arrValues.Item("OBX_ACCOUNT_TO") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT_TO").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT_TO',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT_TO").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("OBX_ACCOUNT_TO_LABEL") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT_TO_LABEL").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT_TO_LABEL',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT_TO_LABEL").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("OBX_ACCOUNT") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("OBX_ACCOUNT_LABEL") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT_LABEL").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT_LABEL',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT_LABEL").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("OBX_ACCOUNT_ORDERPAY") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT_ORDERPAY").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT_ORDERPAY',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT_ORDERPAY").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("OBX_ACCOUNT_ORDERPAY_LABEL") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("OBX_ACCOUNT_ORDERPAY_LABEL").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('OBX_ACCOUNT_ORDERPAY_LABEL',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("OBX_ACCOUNT_ORDERPAY_LABEL").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' bankemet is stored as TSHORT 1 only when the value is exactly "YES", compared
            ' case-sensitively. Any other value, or a missing key, writes no row.
            If Not p_arrValues.Item("bankemet") Is Nothing AndAlso String.Compare(p_arrValues.Item("bankemet").ToString(), "YES") = 0 Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('bankemet',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",1)")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' CPTEADEBIT, CPTEACREDIT and CPTECOURANT are free-text account codes, stored in
            ' TVARCHAR with quotes doubled.
            If Not p_arrValues.Item("CPTEADEBIT") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("CPTEADEBIT").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('CPTEADEBIT',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("CPTEADEBIT").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("CPTEACREDIT") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("CPTEACREDIT").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('CPTEACREDIT',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("CPTEACREDIT").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("CPTECOURANT") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("CPTECOURANT").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('CPTECOURANT',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("CPTECOURANT").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' modmassrpt is written only when non-empty, like the report flags of the other
            ' helpers.
            If Not p_arrValues.Item("modmassrpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("modmassrpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('modmassrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("modmassrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8005]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8005]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' The TASKTYPE 8 counterpart of m_insertModmass, with the same delete-then-insert replacement
    ''' of AP_TASK_DATA. Every key ends in rm; od1rm and nd1rm are rebuilt as timestamps. The motif
    ''' keys activemotifrm, oldmotifrm and newmotifrm take the place of the account and bank keys.
    ''' </summary>
    Private Sub m_insertModmassrm(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 4096)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()


            Dim arrValues() As String


            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            ' modmassfilterrm goes into TINTEGER; activedaterm and olddaterm below are TSHORT
            ' flags. All three are written whenever the key exists.
            If Not p_arrValues.Item("modmassfilterrm") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('modmassfilterrm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("modmassfilterrm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("activedaterm") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('activedaterm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("activedaterm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("olddaterm") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('olddaterm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("olddaterm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("od1rm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od1rm").ToString()) Then
                ' Same split, locale-dependent part order and zero padding as od1 in
                ' m_insertModmass; the year part is copied unchanged and the time is midnight.
                arrValues = p_arrValues.Item("od1rm").ToString().Split("/"c)

                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TDATETIME) VALUES ('od1rm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append("{ts '")
                strSQL.Append(arrValues(2))
                strSQL.Append("-")

                If GetThreadLocale() = 1033 Then
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                    strSQL.Append("-")
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                Else
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                    strSQL.Append("-")
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                End If

                strSQL.Append(" 00:00:00'})")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("od2rm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od2rm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('od2rm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("od2rm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("od3rm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("od3rm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('od3rm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("od3rm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("newdaterm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("newdaterm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('newdaterm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("newdaterm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("nd1rm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("nd1rm").ToString()) Then
                ' nd1rm is rebuilt like od1rm.
                arrValues = p_arrValues.Item("nd1rm").ToString().Split("/"c)

                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TDATETIME) VALUES ('nd1rm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append("{ts '")
                strSQL.Append(arrValues(2))
                strSQL.Append("-")

                If GetThreadLocale() = 1033 Then
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                    strSQL.Append("-")
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                Else
                    If arrValues(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(1))
                    strSQL.Append("-")
                    If arrValues(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrValues(0))
                End If

                strSQL.Append(" 00:00:00'})")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("nd2rm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("nd2rm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('nd2rm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("nd2rm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            ' activemotifrm is a TSHORT flag written whenever present; the old and new motif texts
            ' need a non-empty value and go into TVARCHAR.
            If Not p_arrValues.Item("activemotifrm") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('activemotifrm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("activemotifrm").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("oldmotifrm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("oldmotifrm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('oldmotifrm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("oldmotifrm").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("newmotifrm") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("newmotifrm").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('newmotifrm',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("newmotifrm").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("modmassrmrpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("modmassrmrpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('modmassrmrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("modmassrmrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8016]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8016]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 4 the only parameter kept is constirmrpt. The delete still runs first, so a
    ''' request without that key leaves the task with no AP_TASK_DATA rows.
    ''' </summary>
    Private Sub m_insertConstirm(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            ' The value is inserted into TSHORT as a bare number, so it must be numeric text.
            If Not p_arrValues.Item("constirmrpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("constirmrpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('constirmrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("constirmrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8006]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8006]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 10 the task's AP_TASK_DATA rows are replaced by at most one row, regrpoprpt,
    ''' written only when non-empty.
    ''' </summary>
    Private Sub m_insertRegrpop(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("regrpoprpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("regrpoprpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('regrpoprpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("regrpoprpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8018]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8018]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 11 the task's AP_TASK_DATA rows are replaced by at most one row,
    ''' translatopfirpt, written only when non-empty.
    ''' </summary>
    Private Sub m_insertTranslatopfi(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("translatopfirpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("translatopfirpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('translatopfirpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("translatopfirpt").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8019]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8019]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 12 the task's AP_TASK_DATA rows are replaced by at most one row,
    ''' translatopcprpt, written only when non-empty.
    ''' </summary>
    Private Sub m_insertTranslatopcp(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("translatopcprpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("translatopcprpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('translatopcprpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("translatopcprpt").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8020]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8020]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 6 the task's AP_TASK_DATA rows are replaced by actioncplmntii and
    ''' miseadisporpt. Both are TSHORT numbers and each is skipped when empty.
    ''' </summary>
    Private Sub m_insertMiseadispo(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            If Not p_arrValues.Item("actioncplmntii") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("actioncplmntii").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('actioncplmntii',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("actioncplmntii").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("miseadisporpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("miseadisporpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('miseadisporpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("miseadisporpt").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8014]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8014]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 9 the task's AP_TASK_DATA rows are replaced by madcpfilter as TINTEGER, written
    ''' whenever the key exists, and miseadispocprpt as TSHORT, written only when non-empty.
    ''' </summary>
    Private Sub m_insertMiseadispoCp(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)


            If Not p_arrValues.Item("madcpfilter") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('madcpfilter',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("madcpfilter").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("miseadispocprpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("miseadispocprpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('miseadispocprpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("miseadispocprpt").ToString())
                strSQL.Append(")")


                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8017]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8017]" & objException.Message)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' For TASKTYPE 7 the task's AP_TASK_DATA rows are replaced by schema as TINTEGER, written
    ''' whenever the key exists, and rprpt as TSHORT, written only when non-empty.
    ''' </summary>
    Private Sub m_insertRp(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 1024)

        Try

            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            If Not p_arrValues.Item("schema") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('schema',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("schema").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("rprpt") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("rprpt").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('rprpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("rprpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8015]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8015]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Saves how a task is started. It first removes the task's AP_TASK_CAL rows. For RUNTASK "0"
    ''' it inserts a calendar row with the start date-time and PERIOD, reads back its IDCAL, and
    ''' writes the period details and optional end date into AP_TASK_CAL_DATA. For RUNTASK "2" it
    ''' writes ACTIONMANU into AP_TASK_DATA; any other RUNTASK only clears the calendar rows.
    ''' </summary>
    Private Sub m_insertStartTask(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 4096)
        Dim dtNow As Date
        Dim rndVar As Random
        Dim strDate, strRandom As String
        Dim lngIdCal As Long
        Dim arrDate() As String

        dtNow = Nothing

        rndVar = New Random()

        Try

            ' Deleting first means a task saved again keeps only the calendar row inserted below,
            ' which is the one m_ViewModTask reads back.
            strSQL.Append("DELETE FROM AP_TASK_CAL WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())
            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            dtNow = DateTime.Now
            ' The pattern escapes t, s and the quotes, producing an ODBC literal of the form {ts
            ' 'yyyy-MM-dd HH:mm:ss'} for the current local time. InvariantInfo keeps the - and :
            ' separators fixed whatever the culture.
            strDate = dtNow.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            dtNow = Nothing

            ' The mask clears the sign bit so Next gets a non-negative upper bound; a hash code of
            ' -5 becomes 2147483643. A masked bound of 0 makes Next return 0. RECDATE together
            ' with this number is the only key the code uses to find the new AP_TASK_CAL row.
            strRandom = rndVar.Next(rndVar.GetHashCode() And Integer.MaxValue).ToString()
            rndVar = Nothing


            ' RUNTASK is compared as text, so only the exact string "0" selects calendar mode.
            If String.Compare(p_arrValues.Item("RUNTASK").ToString(), "0") = 0 Then
                ' Each date part goes through CInt, which drops leading zeros and spaces before
                ' the padding below adds one zero back: "07" becomes "7" and then "07". A
                ' non-numeric part throws.
                arrDate = Array.ConvertAll(Of String, String)(p_arrValues.Item("STARTDATE").ToString().Split("/"c), Function(s As String) CInt(s).ToString())
                strSQL.Append("INSERT INTO AP_TASK_CAL (IDTASK,RECDATE,RANDOM,STARTDAYHOUR,CALTYPE) VALUES (")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(strDate)
                strSQL.Append(",")
                strSQL.Append(strRandom)
                strSQL.Append(",")
                strSQL.Append("{ts '")
                strSQL.Append(arrDate(2))
                strSQL.Append("-")

                ' Same locale rule as m_insertModmass: under 1033 STARTDATE is read as
                ' month/day/year, otherwise as day/month/year, and the year part is copied as
                ' converted.
                If GetThreadLocale() = 1033 Then
                    If arrDate(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrDate(0))
                    strSQL.Append("-")
                    If arrDate(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrDate(1))
                Else
                    If arrDate(1).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrDate(1))
                    strSQL.Append("-")
                    If arrDate(0).Length = 1 Then
                        strSQL.Append("0")
                    End If
                    strSQL.Append(arrDate(0))
                End If


                strSQL.Append(" ")
                ' STARTHOUR is split on ':' and each part is written as two digits, then ':00' is
                ' added as seconds, so "9:5" becomes 09:05:00. The input is expected to hold
                ' exactly an hour and a minute.
                arrDate = Array.ConvertAll(Of String, String)(p_arrValues.Item("STARTHOUR").ToString().Split(":"c), Function(s As String) CInt(s).ToString("00"))
                strSQL.Append(String.Join(":", arrDate))
                strSQL.Append(":00'}")
                strSQL.Append(",")
                ' PERIOD is saved as CALTYPE after CLng, but the branches below compare the raw
                ' text, so only the exact strings "0" to "3" add period details.
                strSQL.Append(CLng(p_arrValues.Item("PERIOD").ToString()).ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)

                strSQL.Append("SELECT IDCAL FROM AP_TASK_CAL WHERE RECDATE = ")
                strSQL.Append(strDate)
                strSQL.Append(" AND RANDOM = ")
                strSQL.Append(strRandom)

                p_oCmd.CommandText = strSQL.ToString()

                ' Takes the first field of the first row returned for this RECDATE and RANDOM
                ' pair. If no row comes back, reading Fields throws and the catch reports it.
                lngIdCal = p_oCmd.Execute().Fields(0).Value
                strSQL.Remove(0, strSQL.Length)


                ' PERIOD "0": P0_DAYS is saved, and only when it is "0" does the day count
                ' P0_NB_DAYS follow, as TINTEGER.
                If String.Compare(p_arrValues.Item("PERIOD").ToString(), "0") = 0 Then
                    If Not p_arrValues.Item("P0_DAYS") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P0_DAYS',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P0_DAYS").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        ' Executed without adExecuteNoRecords; the object it returns is ignored,
                        ' so the effect is the same insert.
                        p_oCmd.Execute()
                        strSQL.Remove(0, strSQL.Length)

                        If String.Compare(p_arrValues.Item("P0_DAYS").ToString(), "0") = 0 Then
                            If Not p_arrValues.Item("P0_NB_DAYS") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TINTEGER) VALUES ('P0_NB_DAYS',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P0_NB_DAYS").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If
                        End If
                    End If

                ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "1") = 0 Then
                    ' PERIOD "1": P1_WEEK is saved, then one row per weekday key that is present,
                    ' from P1_LUN for Monday to P1_DIM for Sunday, the same names m_initPlanifie
                    ' uses in lower case.
                    If Not p_arrValues.Item("P1_WEEK") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_WEEK',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_WEEK").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_LUN") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_LUN',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_LUN").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_MAR") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_MAR',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_MAR").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_MER") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_MER',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_MER").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_JEU") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_JEU',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_JEU").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_VEN") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_VEN',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_VEN").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_SAM") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_SAM',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_SAM").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                    If Not p_arrValues.Item("P1_DIM") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P1_DIM',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P1_DIM").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)
                    End If

                ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "2") = 0 Then
                    ' PERIOD "2": P2_MONTH chooses the monthly form. "0" saves P2_NUMDAY and
                    ' P2_NUMDAY_MONTH; "1" saves P2_NIEME, P2_DAYS and P2_NIEME_MONTH; any other
                    ' value saves only P2_MONTH.
                    If Not p_arrValues.Item("P2_MONTH") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_MONTH',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P2_MONTH").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        strSQL.Remove(0, strSQL.Length)

                        If String.Compare(p_arrValues.Item("P2_MONTH").ToString(), "0") = 0 Then
                            If Not p_arrValues.Item("P2_NUMDAY") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NUMDAY',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P2_NUMDAY").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If


                            If Not p_arrValues.Item("P2_NUMDAY_MONTH") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NUMDAY_MONTH',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P2_NUMDAY_MONTH").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If
                        ElseIf String.Compare(p_arrValues.Item("P2_MONTH").ToString(), "1") = 0 Then
                            If Not p_arrValues.Item("P2_NIEME") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NIEME',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P2_NIEME").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                            If Not p_arrValues.Item("P2_DAYS") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_DAYS',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P2_DAYS").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                            If Not p_arrValues.Item("P2_NIEME_MONTH") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P2_NIEME_MONTH',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P2_NIEME_MONTH").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                        End If
                    End If

                ElseIf String.Compare(p_arrValues.Item("PERIOD").ToString(), "3") = 0 Then
                    ' PERIOD "3": P3_YEAR chooses the yearly form. "0" saves P3_DAYS_0 and
                    ' P3_MONTH_0; "1" saves P3_NIEME, P3_DAYS_1 and P3_MONTH_1.
                    If Not p_arrValues.Item("P3_YEAR") Is Nothing Then
                        strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_YEAR',")
                        strSQL.Append(lngIdCal.ToString())
                        strSQL.Append(",")
                        strSQL.Append(CLng(p_arrValues.Item("P3_YEAR").ToString()).ToString())
                        strSQL.Append(")")

                        p_oCmd.CommandText = strSQL.ToString()
                        p_oCmd.Execute()
                        strSQL.Remove(0, strSQL.Length)

                        If String.Compare(p_arrValues.Item("P3_YEAR").ToString(), "0") = 0 Then
                            If Not p_arrValues.Item("P3_DAYS_0") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_DAYS_0',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P3_DAYS_0").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                            If Not p_arrValues.Item("P3_MONTH_0") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_MONTH_0',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P3_MONTH_0").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If
                        ElseIf String.Compare(p_arrValues.Item("P3_YEAR").ToString(), "1") = 0 Then
                            If Not p_arrValues.Item("P3_NIEME") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_NIEME',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P3_NIEME").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                            If Not p_arrValues.Item("P3_DAYS_1") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_DAYS_1',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P3_DAYS_1").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If

                            If Not p_arrValues.Item("P3_MONTH_1") Is Nothing Then
                                strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('P3_MONTH_1',")
                                strSQL.Append(lngIdCal.ToString())
                                strSQL.Append(",")
                                strSQL.Append(CLng(p_arrValues.Item("P3_MONTH_1").ToString()).ToString())
                                strSQL.Append(")")

                                p_oCmd.CommandText = strSQL.ToString()
                                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                                strSQL.Remove(0, strSQL.Length)
                            End If
                        End If
                    End If


                End If

                ' END is saved for every PERIOD. Only END "1" adds ENDDATE, which is converted
                ' like STARTDATE but stored at midnight as TDATETIME.
                If Not p_arrValues.Item("END") Is Nothing Then
                    strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TSHORT) VALUES ('END',")
                    strSQL.Append(lngIdCal.ToString())
                    strSQL.Append(",")
                    strSQL.Append(CLng(p_arrValues.Item("END").ToString()).ToString())
                    strSQL.Append(")")

                    p_oCmd.CommandText = strSQL.ToString()
                    p_oCmd.Execute()
                    strSQL.Remove(0, strSQL.Length)

                    If String.Compare(p_arrValues.Item("END").ToString(), "1") = 0 Then
                        If Not p_arrValues.Item("ENDDATE") Is Nothing Then
                            arrDate = Array.ConvertAll(Of String, String)(p_arrValues.Item("ENDDATE").ToString().Split("/"c), Function(s As String) CInt(s).ToString())

                            strSQL.Append("INSERT INTO AP_TASK_CAL_DATA (DATANAME,IDCAL,TDATETIME) VALUES ('ENDDATE',")
                            strSQL.Append(lngIdCal.ToString())
                            strSQL.Append(",")
                            strSQL.Append("{ts '")
                            strSQL.Append(arrDate(2))
                            strSQL.Append("-")

                            If GetThreadLocale() = 1033 Then
                                If arrDate(0).Length = 1 Then
                                    strSQL.Append("0")
                                End If
                                strSQL.Append(arrDate(0))
                                strSQL.Append("-")
                                If arrDate(1).Length = 1 Then
                                    strSQL.Append("0")
                                End If
                                strSQL.Append(arrDate(1))
                            Else
                                If arrDate(1).Length = 1 Then
                                    strSQL.Append("0")
                                End If
                                strSQL.Append(arrDate(1))
                                strSQL.Append("-")
                                If arrDate(0).Length = 1 Then
                                    strSQL.Append("0")
                                End If
                                strSQL.Append(arrDate(0))
                            End If

                            strSQL.Append(" 00:00:00'})")

                            p_oCmd.CommandText = strSQL.ToString()
                            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                            strSQL.Remove(0, strSQL.Length)
                        End If
                    End If
                End If

            ElseIf String.Compare(p_arrValues.Item("RUNTASK").ToString(), "2") = 0 Then
                ' RUNTASK "2" stores ACTIONMANU in AP_TASK_DATA rather than in the calendar
                ' tables. The row survives only because the type-specific helper, which deletes
                ' the task's AP_TASK_DATA rows, has already run.
                If Not p_arrValues.Item("ACTIONMANU") Is Nothing Then
                    strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('ACTIONMANU',")
                    strSQL.Append(p_lngIdTask.ToString())
                    strSQL.Append(",")
                    strSQL.Append(CLng(p_arrValues.Item("ACTIONMANU").ToString()).ToString())
                    strSQL.Append(")")

                    p_oCmd.CommandText = strSQL.ToString()
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    strSQL.Remove(0, strSQL.Length)
                End If
            End If


            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            dtNow = Nothing
            rndVar = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8012]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8012]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 5 the task's AP_TASK_DATA rows are replaced by the export settings. expfilter,
    ''' expmodel and expformat are TINTEGER values and expsendrpt is a TSHORT flag, all written
    ''' whenever their keys exist. expgrp1 and expgrp2 are quoted text that also needs a non-empty
    ''' value.
    ''' </summary>
    Private Sub m_insertExport(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 4096)

        Try


            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            If Not p_arrValues.Item("expfilter") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('expfilter',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("expfilter").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("expmodel") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('expmodel',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("expmodel").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("expformat") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TINTEGER) VALUES ('expformat',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("expformat").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

            If Not p_arrValues.Item("expsendrpt") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('expsendrpt',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("expsendrpt").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("expgrp1") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("expgrp1").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('expgrp1',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("expgrp1").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            If Not p_arrValues.Item("expgrp2") Is Nothing AndAlso Not String.IsNullOrEmpty(p_arrValues.Item("expgrp2").ToString()) Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TVARCHAR) VALUES ('expgrp2',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",N'")
                strSQL.Append(p_arrValues.Item("expgrp2").ToString().Replace("'", "''"))
                strSQL.Append("')")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If


            strSQL = Nothing

        Catch objException As Exception
            strSQL = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8007]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8007]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' For TASKTYPE 13 the task's AP_TASK_DATA rows are replaced by at most one row, levelxu,
    ''' stored as TSHORT whenever the key exists.
    ''' </summary>
    Private Sub m_insertGenXuFile(ByRef p_arrValues As REQUESTDATA, ByRef p_oCmd As ADODB.Command, ByVal p_lngIdTask As Long)

        Dim strSQL As New StringBuilder("", 4096)

        Try


            strSQL.Append("DELETE FROM AP_TASK_DATA WHERE IDTASK = ")
            strSQL.Append(p_lngIdTask.ToString())

            p_oCmd.CommandText = strSQL.ToString()
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            If Not p_arrValues.Item("levelxu") Is Nothing Then
                strSQL.Append("INSERT INTO AP_TASK_DATA (DATANAME,IDTASK,TSHORT) VALUES ('levelxu',")
                strSQL.Append(p_lngIdTask.ToString())
                strSQL.Append(",")
                strSQL.Append(p_arrValues.Item("levelxu").ToString())
                strSQL.Append(")")

                p_oCmd.CommandText = strSQL.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                strSQL.Remove(0, strSQL.Length)
            End If

        Catch objException As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8022]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8022]" & objException.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Deletes tasks of the AP named by IDAP, then renumbers the remaining tasks from 1 in their
    ''' current order, all in one transaction. The tasks come either from an id list when NB_REF_ALL
    ''' is "ALL", or from the entries in arrIdTask. Like ImplSortTask, it returns False on success;
    ''' the False assignment is skipped if anything throws.
    ''' </summary>
    Public Function ImplDelTask(ByRef p_arrValues As REQUESTDATA) As Boolean
        Dim strSQL As New StringBuilder("", 1024)
        Dim strBaseType As String = ""
        Dim strAccessRemoveFile As String = ""
        Dim strAccessAllFile As String = ""
        Dim strAccessRqFile As String = ""
        Dim strMassCmd As New StringBuilder("", 2048)
        Dim arrIdTask() As String = Nothing
        Dim cnCnx As New ADODB.Connection
        Dim cmCmd As New ADODB.Command
        Dim rcSet As ADODB.Recordset = Nothing
        Dim arrTaskPos As Array
        Dim intRowInd As Integer
        Dim intColInd As Integer
        Dim intInd As Integer = 0

        ImplDelTask = True

        Try

            InitCommand(cmCmd)
            cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            cnCnx.Open(Dsn_Fi)

            InitConnection(cnCnx)
            cmCmd.ActiveConnection = cnCnx

            ' Each of the four NB_REF values defaults to an empty string when absent. goAsyncMode
            ' then receives them together with strMassCmd, arrIdTask, the command, and the table
            ' and key column names.
            If Not p_arrValues.Item("NB_REF") Is Nothing Then
                strBaseType = p_arrValues.Item("NB_REF").ToString()
            End If

            If Not p_arrValues.Item("NB_REF_RMV") Is Nothing Then
                strAccessRemoveFile = p_arrValues.Item("NB_REF_RMV").ToString()
            End If

            If Not p_arrValues.Item("NB_REF_ALL") Is Nothing Then
                strAccessAllFile = p_arrValues.Item("NB_REF_ALL").ToString()
            End If

            If Not p_arrValues.Item("NB_REF_RQ") Is Nothing Then
                strAccessRqFile = p_arrValues.Item("NB_REF_RQ").ToString()
            End If

            goAsyncMode(strAccessAllFile, strAccessRqFile, strAccessRemoveFile, strBaseType, strMassCmd, arrIdTask, cmCmd, "AP_TASK", "AP_TASK.IDTASK")

            ' BeginTrans starts after goAsyncMode, so anything that call executes on the command
            ' is not part of this transaction. The returned nesting level is kept for
            ' FreeDbContext in the catch.
            intInd = cnCnx.BeginTrans()

            ' In "ALL" mode the ids come from strAccessRqFile, and any ids already in strMassCmd
            ' are excluded. An empty strAccessRqFile deletes nothing in this branch.
            If String.Compare(strAccessAllFile, "ALL") = 0 Then
                'delete all tasks
                If Not String.IsNullOrEmpty(strAccessRqFile) Then
                    strSQL.Append("delete from AP_TASK WHERE AP_TASK.IDTASK in (")
                    strSQL.Append(strAccessRqFile)
                    strSQL.Append(") AND AP_TASK.IDAP = ?")
                    ' IDAP is bound as a 4-byte integer input parameter for the ?, and it is
                    ' removed again after execution. The Parameters collection is therefore empty
                    ' before the next statement appends it once more.
                    cmCmd.Parameters.Append(cmCmd.CreateParameter("IDAP", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CLng(p_arrValues.Item("IDAP").ToString)))

                    If strMassCmd.Length <> 0 Then
                        strSQL.Append(" and AP_TASK.IDTASK not in (")
                        strSQL.Append(strMassCmd.ToString())
                        strSQL.Append(")")
                    End If


                    cmCmd.CommandText = strSQL.ToString()
                    strSQL.Remove(0, strSQL.Length)
                    cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    cmCmd.Parameters.Delete("IDAP")
                End If
            Else
                'delete selected tasks
                For intColInd = 1 To arrIdTask.GetLength(0) - 1
                    ' Otherwise ids come from the arrIdTask entries, read as name=value. The loop
                    ' starts at index 1, so element 0 is never used. If arrIdTask is Nothing,
                    ' GetLength throws; if it has one element, nothing is deleted.
                    intRowInd = arrIdTask(intColInd).IndexOf("="c)
                    If strMassCmd.Length = 0 Then
                        ' For the entry "id=12", IndexOf gives 2 and Substring(3, 2) yields "12".
                        ' With strMassCmd empty, entries id=12 and id=15 build the list "12,15".
                        strMassCmd.Append(arrIdTask(intColInd).Substring(intRowInd + 1, arrIdTask(intColInd).Length - 1 - intRowInd))
                    Else
                        strMassCmd.Append(",")
                        strMassCmd.Append(arrIdTask(intColInd).Substring(intRowInd + 1, arrIdTask(intColInd).Length - 1 - intRowInd))
                    End If

                    ' A batch is executed once the list passes 2500 characters, or at the last
                    ' entry, which bounds the length of each IN list. The builder is cleared after
                    ' each batch, so the next batch starts without a leading comma.
                    If (strMassCmd.Length > 2500) Or (intColInd = arrIdTask.GetLength(0) - 1) Then
                        strSQL.Append("delete from AP_TASK WHERE AP_TASK.IDTASK in (")
                        strSQL.Append(strMassCmd.ToString())
                        strSQL.Append(") AND AP_TASK.IDAP = ?")
                        cmCmd.Parameters.Append(cmCmd.CreateParameter("IDAP", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CLng(p_arrValues.Item("IDAP").ToString)))

                        cmCmd.CommandText = strSQL.ToString()
                        strSQL.Remove(0, strSQL.Length)

                        cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        cmCmd.Parameters.Delete("IDAP")

                        strMassCmd.Remove(0, strMassCmd.Length)
                    End If
                Next

            End If

            ' Renumbering runs whenever IDAP is in the request, in both modes, even when no row
            ' was deleted.
            If Not p_arrValues.Item("IDAP") Is Nothing Then
                'select all tasks
                strSQL.Append("SELECT IDTASK FROM AP_TASK WHERE AP_TASK.IDAP =?")
                strSQL.Append(" ORDER BY TASKPOS ASC")
                cmCmd.Parameters.Append(cmCmd.CreateParameter("IDAP", ADODB.DataTypeEnum.adInteger, ADODB.ParameterDirectionEnum.adParamInput, 4, CLng(p_arrValues.Item("IDAP").ToString)))

                cmCmd.CommandText = strSQL.ToString()
                strSQL.Remove(0, strSQL.Length)


                rcSet = cmCmd.Execute()


                If rcSet.EOF = False Then
                    ' GetRows with no count fetches every remaining task. Element (0, row) is the
                    ' IDTASK, in TASKPOS order.
                    arrTaskPos = rcSet.GetRows()
                    rcSet.Close()
                    rcSet = Nothing

                    'update new position for all remaining tasks (IDAP: the parameter of the select)
                    For intRowInd = 0 To arrTaskPos.GetLength(1) - 1
                        ' Positions are rewritten as 1 to n in the existing order, so remaining
                        ' positions 1, 3 and 4 become 1, 2 and 3. The IDAP parameter appended for
                        ' the SELECT is still on the command and binds the ? in every UPDATE.
                        strSQL.Append(" UPDATE AP_TASK SET TASKPOS =")
                        strSQL.Append((intRowInd + 1).ToString())
                        strSQL.Append(" WHERE IDAP =?")
                        strSQL.Append(" AND IDTASK =")
                        strSQL.Append(arrTaskPos.GetValue(0, intRowInd).ToString())

                        cmCmd.CommandText = strSQL.ToString()
                        strSQL.Remove(0, strSQL.Length)
                        cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    Next

                End If
            End If


            ' The deletions and the renumbering become visible together at commit.
            cnCnx.CommitTrans()

            cmCmd = Nothing
            cnCnx.Close()
            strSQL = Nothing
            strMassCmd = Nothing
            cnCnx = Nothing

            ImplDelTask = False

        Catch objException As Exception
            strSQL = Nothing
            strMassCmd = Nothing

            ' FreeDbContext receives the transaction level, which is still 0 when the failure
            ' happens before BeginTrans.
            FreeDbContext(Nothing, cmCmd, cnCnx, intInd)
            cnCnx = Nothing

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8008]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8008]" & objException.Message)
            End If

        End Try

    End Function

    ''' <summary>
    ''' Creates a task in one transaction and returns the new IDTASK after commit. It inserts the
    ''' AP_TASK row, reads back its IDTASK, saves the type-specific parameters, then saves the start
    ''' mode. The result stays 0 if anything throws.
    ''' </summary>
    Public Function ImplCreateTask(ByRef p_arrValues As REQUESTDATA) As Long

        Dim cnCnx As New ADODB.Connection
        Dim cmCmd As New ADODB.Command
        Dim strSQL As New StringBuilder("", 4096)
        Dim dtNow As Date
        Dim rndVar As Random
        Dim strDate, strRandom As String
        Dim lngIdTask As Long
        Dim intInd As Integer = 0

        ImplCreateTask = 0

        dtNow = Nothing

        rndVar = New Random()

        Try

            InitCommand(cmCmd)
            cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            cnCnx.Open(Dsn_Fi)

            InitConnection(cnCnx)
            ' The transaction begins before the command is bound. The insert, the read-back and
            ' every helper call below therefore share it.
            intInd = cnCnx.BeginTrans()
            cmCmd.ActiveConnection = cnCnx
            dtNow = DateTime.Now
            ' RECDATE and RANDOM are built the same way as in m_insertStartTask. The INSERT
            ' returns no id, so this pair is the key used to find the new row.
            strDate = dtNow.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            dtNow = Nothing

            strRandom = rndVar.Next(rndVar.GetHashCode() And Integer.MaxValue).ToString()
            rndVar = Nothing

            strSQL.Append("INSERT INTO AP_TASK (IDAP,RECDATE,RANDOM,TASKPOS,LABEL,TASKTYPE,RUNTASK) VALUES (")
            strSQL.Append(CLng(p_arrValues.Item("IDAP").ToString()).ToString())
            strSQL.Append(",")
            strSQL.Append(strDate)
            strSQL.Append(",")
            strSQL.Append(strRandom)
            strSQL.Append(",")
            ' TASKRANK becomes the initial TASKPOS. Numeric fields pass through CLng; the label is
            ' written as N'...' with single quotes doubled.
            strSQL.Append(CLng(p_arrValues.Item("TASKRANK").ToString()).ToString())
            strSQL.Append(",N'")
            strSQL.Append(p_arrValues.Item("TASKLABEL").ToString().Replace("'", "''"))
            strSQL.Append("',")
            strSQL.Append(CLng(p_arrValues.Item("TASKTYPE").ToString()).ToString())
            strSQL.Append(",")
            strSQL.Append(CLng(p_arrValues.Item("RUNTASK").ToString()).ToString())
            strSQL.Append(")")

            cmCmd.CommandText = strSQL.ToString()
            cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            strSQL.Remove(0, strSQL.Length)

            strSQL.Append("SELECT IDTASK FROM AP_TASK WHERE RECDATE = ")
            strSQL.Append(strDate)
            strSQL.Append(" AND RANDOM = ")
            strSQL.Append(strRandom)

            cmCmd.CommandText = strSQL.ToString()

            ' This query runs on the same connection inside the open transaction, so the
            ' uncommitted row is visible to it.
            lngIdTask = cmCmd.Execute().Fields(0).Value
            strSQL.Remove(0, strSQL.Length)


            ' TASKTYPE "1" to "13" each select one parameter helper, and every one of them begins
            ' by deleting the task's AP_TASK_DATA rows. Any other TASKTYPE saves no parameters.
            If String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "1") = 0 Then
                m_insertEnrichdata(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "2") = 0 Then
                m_insertCtrldata(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "3") = 0 Then
                m_insertModmass(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "4") = 0 Then
                m_insertConstirm(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "5") = 0 Then
                m_insertExport(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "6") = 0 Then
                m_insertMiseadispo(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "7") = 0 Then
                m_insertRp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "8") = 0 Then
                m_insertModmassrm(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "9") = 0 Then
                m_insertMiseadispoCp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "10") = 0 Then
                m_insertRegrpop(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "11") = 0 Then
                m_insertTranslatopfi(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "12") = 0 Then
                m_insertTranslatopcp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "13") = 0 Then
                m_insertGenXuFile(p_arrValues, cmCmd, lngIdTask)
            End If

            ' m_insertStartTask must run after the type helper. For RUNTASK "2" it adds an
            ' AP_TASK_DATA row, which the helper's delete would otherwise remove.
            m_insertStartTask(p_arrValues, cmCmd, lngIdTask)

            cnCnx.CommitTrans()
            strSQL = Nothing
            cmCmd = Nothing
            cnCnx.Close()
            cnCnx = Nothing

            ' The id is returned only after the commit and close succeeded.
            ImplCreateTask = lngIdTask

        Catch objException As Exception
            strSQL = Nothing
            dtNow = Nothing
            rndVar = Nothing

            ' The transaction level lets FreeDbContext deal with the uncommitted task row together
            ' with the command and connection.
            FreeDbContext(Nothing, cmCmd, cnCnx, intInd)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8002]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8002]" & objException.Message)
            End If
        End Try

    End Function


    ''' <summary>
    ''' Updates a task in one transaction. Only RUNTASK changes on the AP_TASK row; label, type and
    ''' position are left as they are. The type-specific parameters and the start mode are then
    ''' rewritten exactly as in ImplCreateTask. Returns False on success, and the False assignment
    ''' is skipped if anything throws.
    ''' </summary>
    Public Function ImplModTask(ByRef p_arrValues As REQUESTDATA) As Boolean

        Dim cnCnx As New ADODB.Connection
        Dim cmCmd As New ADODB.Command
        Dim strSQL As New StringBuilder("", 4096)
        Dim lngIdTask As Long
        Dim intInd As Integer = 0

        ImplModTask = True

        Try

            InitCommand(cmCmd)
            cnCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            cnCnx.Open(Dsn_Fi)

            InitConnection(cnCnx)
            ' The transaction is begun before any statement runs, so the RUNTASK update and the
            ' helpers' deletes and inserts commit together.
            intInd = cnCnx.BeginTrans()
            cmCmd.ActiveConnection = cnCnx

            ' IDTASK is converted implicitly from the request value to Long. A non-numeric value
            ' throws here, inside the transaction, and the catch reports it.
            lngIdTask = p_arrValues.Item("IDTASK")


            ' The IDTASK and IDAP pair limits the update to a task of that AP.
            strSQL.Append("UPDATE AP_TASK SET RUNTASK = ")
            strSQL.Append(CLng(p_arrValues.Item("RUNTASK").ToString()).ToString())
            strSQL.Append(" WHERE IDTASK = ")
            strSQL.Append(lngIdTask.ToString())
            strSQL.Append(" AND IDAP = ")
            strSQL.Append(CLng(p_arrValues.Item("IDAP").ToString()).ToString())

            cmCmd.CommandText = strSQL.ToString()
            cmCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            strSQL.Remove(0, strSQL.Length)


            ' Uses the same TASKTYPE dispatch as ImplCreateTask. TASKTYPE comes from the request,
            ' not from the stored row.
            If String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "1") = 0 Then
                m_insertEnrichdata(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "2") = 0 Then
                m_insertCtrldata(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "3") = 0 Then
                m_insertModmass(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "4") = 0 Then
                m_insertConstirm(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "5") = 0 Then
                m_insertExport(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "6") = 0 Then
                m_insertMiseadispo(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "7") = 0 Then
                m_insertRp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "8") = 0 Then
                m_insertModmassrm(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "9") = 0 Then
                m_insertMiseadispoCp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "10") = 0 Then
                m_insertRegrpop(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "11") = 0 Then
                m_insertTranslatopfi(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "12") = 0 Then
                m_insertTranslatopcp(p_arrValues, cmCmd, lngIdTask)
            ElseIf String.Compare(p_arrValues.Item("TASKTYPE").ToString(), "13") = 0 Then
                m_insertGenXuFile(p_arrValues, cmCmd, lngIdTask)

            End If

            ' As in ImplCreateTask, this must come after the type helper so that an ACTIONMANU row
            ' is not deleted by it.
            m_insertStartTask(p_arrValues, cmCmd, lngIdTask)

            cnCnx.CommitTrans()
            strSQL = Nothing
            cmCmd = Nothing
            cnCnx.Close()
            cnCnx = Nothing

            ImplModTask = False

        Catch objException As Exception
            strSQL = Nothing

            ' FreeDbContext receives the transaction level together with the command and
            ' connection.
            FreeDbContext(Nothing, cmCmd, cnCnx, intInd)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[8013]" & objException.Message & "<!--" & objException.StackTrace & "-->")
            Else
                RaiseComException("[8013]" & objException.Message)
            End If
        End Try

    End Function

End Class

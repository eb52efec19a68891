Imports System.Text
Imports DTSCOMMONPAY
Imports ADODB

''' <summary>
''' Builds XML fragments that describe payment batches by reading PAYBATCH and related tables
''' through ADODB. Each method opens its own client-side-cursor connection to Dsn_Fi and prepares it
''' with the inherited InitCommand and InitConnection. It then begins a transaction that is rolled
''' back after reading and turns the GetRows array into repeated row elements. On an exception, the
''' database objects go to FreeDbContext together with the transaction counter, and a COM error with
''' a method-specific code is raised; the shared WriteStackTrace flag puts the stack trace only into
''' the first such error.
''' </summary>
Public Class ImplBATCH
    Inherits BASE

    ''' <summary>
    ''' Returns title and help in CDATA, then a pagination block, then one lstbatch element of at
    ''' most p_strPageSize rows, highest IDBATCH first. p_strSQL is appended unchanged after FROM
    ''' PAYBATCH in both the count query and the data query, so it must be a clause that fits both.
    ''' p_strPageSize must convert to an integer, and an empty p_strCurrentPage means the first
    ''' page.
    ''' </summary>
    Public Function ImplList(ByVal p_strTitle As String, ByVal p_strHelp As String, ByVal p_strSQL As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
        Dim l_strSB As StringBuilder
        Dim l_objTools As TOOLS
        Dim oConnection As New ADODB.Connection
        Dim oCommand As New ADODB.Command
        Dim oRecordset As ADODB.Recordset = Nothing
        Dim oDataTable As Array
        Dim iCpt As Integer = 0
        Dim i As Integer
        Dim strCountSql As StringBuilder
        Dim strSql As StringBuilder


        'All declarations go above the following line  
        l_strSB = New StringBuilder("", 4096)
        l_objTools = New TOOLS
        strCountSql = New StringBuilder("", 2048)
        strSql = New StringBuilder("", 2048)

        ' Default return value, still in place if the function leaves through the Catch block.
        ImplList = ""

        Try

            l_strSB.Append("<title><![CDATA[")
            l_strSB.Append(p_strTitle)
            l_strSB.Append("]]></title>")

            l_strSB.Append("<help><![CDATA[")
            l_strSB.Append(p_strHelp)
            l_strSB.Append("]]></help>")

            'initialisation de la commande
            InitCommand(oCommand, True)

            ' A client-side cursor lets the recordset be repositioned with Move during paging
            ' below.
            oConnection.CursorLocation = CursorLocationEnum.adUseClient
            'Cas MSSQL : READ UNCOMMITTED ne bloque pas
            If Dsn_FiType = 1 Then oConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            'ouverture de la connection avec le dsn de connection
            oConnection.Open(Dsn_Fi)
            'initialisation de la session
            InitConnection(oConnection)
            'debut de la transaction
            iCpt = oConnection.BeginTrans()
            ' InitCommand prepared the command before the connection was open; binding it here
            ' makes both GetPagination and Execute run on this connection, inside the transaction.
            oCommand.ActiveConnection = oConnection


            ' The count query reuses the caller's clause, so the pagination total matches the rows
            ' the data query can page through.
            strCountSql.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYBATCH ")
            strCountSql.Append(p_strSQL)


            strSql.Append("SELECT PAYBATCH.IDBATCH,PAYBATCH.APP_DESC,PAYBATCH.APP_ORI,PAYBATCH.STATUS FROM PAYBATCH ")
            strSql.Append(p_strSQL)
            ' The fixed descending order is what makes the row offsets computed below land on the
            ' same rows from call to call.
            strSql.Append(" ORDER BY PAYBATCH.IDBATCH DESC ")

            ' GetPagination receives the same command object, and this call comes before the data
            ' query's CommandText is assigned.
            l_strSB.Append(l_objTools.GetPagination(p_strCurrentPage, p_strPageSize, strCountSql.ToString(), oCommand, ""))

            oCommand.CommandText = strSql.ToString()
            strSql.Remove(0, strSql.Length)

            oRecordset = oCommand.Execute()

            ' An empty result produces no lstbatch element at all, only title, help and
            ' pagination.
            If Not oRecordset.EOF Then

                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Skips the rows of earlier pages: page 3 with size 20 moves 40 rows forward,
                    ' so GetRows starts at the 41st row. It returns at most PageSize rows, fewer
                    ' on a short last page.
                    oRecordset.Move((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize))
                    oDataTable = oRecordset.GetRows(CInt(p_strPageSize))
                Else
                    ' With no page number, the rows are taken from the start of the result.
                    oDataTable = oRecordset.GetRows(CInt(p_strPageSize))
                End If

                'fermeture du recordset
                oRecordset.Close()
                oRecordset = Nothing

                l_strSB.Append("<lstbatch>")
                ' GetRows returns a field-by-row array, so dimension 1 counts rows and the first
                ' index selects the column in SELECT order: 0 IDBATCH, 1 APP_DESC, 2 APP_ORI, 3
                ' STATUS.
                For i = 0 To oDataTable.GetLength(1) - 1
                    l_strSB.Append("<row>")
                    l_strSB.Append("<idbatch>")
                    ' A NULL column arrives as DBNull, and its ToString gives an empty string.
                    l_strSB.Append(oDataTable.GetValue(0, i).ToString())
                    l_strSB.Append("</idbatch>")
                    l_strSB.Append("<app_desc><![CDATA[")
                    l_strSB.Append(oDataTable.GetValue(1, i).ToString())
                    l_strSB.Append("]]></app_desc>")
                    l_strSB.Append("<app_ori><![CDATA[")
                    l_strSB.Append(oDataTable.GetValue(2, i).ToString())
                    l_strSB.Append("]]></app_ori>")
                    ' STATUS goes into the short element s, the same name the other methods use
                    ' for status.
                    l_strSB.Append("<s>")
                    l_strSB.Append(oDataTable.GetValue(3, i).ToString())
                    l_strSB.Append("</s>")
                    l_strSB.Append("</row>")
                Next
                l_strSB.Append("</lstbatch>")
            Else
                oRecordset = Nothing
            End If

            ' The method only reads, so rollback just ends the transaction opened above.
            oConnection.RollbackTrans()
            oCommand = Nothing
            oConnection.Close()
            oConnection = Nothing

            strCountSql = Nothing
            strSql = Nothing

            l_objTools = Nothing
            'envoi de la reponse et sortie de la fonction
            ImplList = l_strSB.ToString()

        Catch l_objException As Exception
            strCountSql = Nothing
            strSql = Nothing
            l_objTools = Nothing
            l_strSB = Nothing
            ' iCpt is still 0 if the failure happened before BeginTrans, and FreeDbContext
            ' receives it together with whichever objects exist at that moment.
            FreeDbContext(oRecordset, oCommand, oConnection, iCpt)
            If oRecordset IsNot Nothing Then oRecordset = Nothing
            If oCommand IsNot Nothing Then oCommand = Nothing
            If oConnection IsNot Nothing Then oConnection = Nothing
            ' WriteStackTrace is state shared across calls: the first error raised while it is
            ' false carries the stack trace inside an XML comment and sets the flag, and later
            ' errors carry only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' The bracketed code 12000 identifies this method; the other two methods use 12001
                ' and 12002.
                RaiseComException("[12000]" & l_objException.Message & "<!--" & l_objException.StackTrace & "-->")
            Else
                RaiseComException("[12000]" & l_objException.Message)
            End If
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns a pagination block and an hstbatch list of batches whose VUNAME has a UTILS row for
    ''' the current Entity_Name. Each row also carries the AP fields from a left-joined subquery. A
    ''' non-empty p_strType filters on IMPTYPE, and p_strWhere is appended unchanged to both
    ''' queries.
    ''' </summary>
    Public Function ImplHstList(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_strType As String, ByVal p_strWhere As String) As String
        Dim l_strSB As StringBuilder
        Dim l_objTools As TOOLS
        Dim l_objBatchConnection As New ADODB.Connection
        Dim l_objBatchCommand As New ADODB.Command
        Dim l_objBatchRs As ADODB.Recordset = Nothing
        Dim l_objBatchSet As Array
        Dim i As Integer
        Dim strCountSql As StringBuilder
        Dim strCountSqlOptW As StringBuilder
        Dim strSql As StringBuilder
        Dim blnIsOptionView As Boolean
        Dim blnOptBypass As Boolean
        Dim iCpt As Integer = 0

        l_strSB = New StringBuilder("", 4096)
        l_objTools = New TOOLS
        strCountSql = New StringBuilder("", 2048)
        strCountSqlOptW = New StringBuilder("", 128)
        strSql = New StringBuilder("", 2048)

        ImplHstList = ""

        Try
            'initialisation de la commande
            InitCommand(l_objBatchCommand, True)

            l_objBatchConnection.CursorLocation = CursorLocationEnum.adUseClient
            'ouverture de la connection avec le dsn de connection
            l_objBatchConnection.Open(Dsn_Fi)
            'initialisation de la session
            InitConnection(l_objBatchConnection)
            l_objBatchCommand.ActiveConnection = l_objBatchConnection

            ' The option lookup runs on the already bound command, and its results arrive in
            ' blnIsOptionView and blnOptBypass, which the following lines read.
            OptionViewList("PAYEFR", "3", Entity_Name, l_objBatchCommand, blnIsOptionView, blnOptBypass)

            ' Unlike the other two methods, uncommitted reads on SQL Server are enabled here only
            ' when the option view is on. The level is set before BeginTrans, which is where ADO
            ' applies it.
            If blnIsOptionView = True AndAlso Dsn_FiType = 1 Then l_objBatchConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted


            ' With the bypass option and no page size, no batch query runs. A zero count is paged
            ' with a size of 20, and only that block is returned. SQL Server accepts SELECT
            ' without FROM, and the other database type is given the DUAL form.
            If blnOptBypass AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                If Dsn_FiType = 1 Then
                    l_strSB.Append(GetPagination(p_strCurrentPage, "20", "SELECT 0 AS NUMELMNT", l_objBatchCommand, ""))
                Else
                    l_strSB.Append(GetPagination(p_strCurrentPage, "20", "SELECT 0 AS NUMELMNT FROM DUAL", l_objBatchCommand, ""))
                End If
                l_objBatchCommand = Nothing
                l_objBatchConnection.Close()
                l_objBatchConnection = Nothing
                ImplHstList = l_strSB.ToString
                ' No transaction has been begun on this path, so none is rolled back before
                ' leaving.
                GoTo EndImplHstList
            End If

            'dans le cas où p_strPageSize est vide, on met par defaut la page size à 20
            If String.IsNullOrEmpty(p_strPageSize) Then p_strPageSize = "20"

            ' Begun only after the bypass exit, so the early return never leaves a transaction
            ' open.
            iCpt = l_objBatchConnection.BeginTrans()

            If Not String.IsNullOrEmpty(p_strType) Then
                ' Single quotes are doubled so the value stays inside one N-prefixed literal; a
                ' type A'B becomes N'A''B'.
                strCountSqlOptW.Append(" AND IMPTYPE = N'") : strCountSqlOptW.Append(p_strType.Replace("'", "''"))
                strCountSqlOptW.Append("'")
            End If
            If Not String.IsNullOrEmpty(p_strWhere) Then
                ' Appended as given, so p_strWhere must bring its own leading connector such as
                ' AND.
                strCountSqlOptW.Append(p_strWhere)
            End If


            ' Joining UTILS limits batches to users linked to the current entity. The same join,
            ' entity test and extra filters are repeated in the data query so that the count
            ' matches it.
            strCountSql.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYBATCH,UTILS WHERE UTILS.VUNAME=PAYBATCH.VUNAME AND UTILS.VPNAME='")
            strCountSql.Append(Entity_Name) : strCountSql.Append("'")
            strCountSql.Append(strCountSqlOptW.ToString)

            '13/07/2003 ajout du champ imptype dans le select
            '02/10/2003 ajout du statut ap dans la requete (jointure entre paybatch et ap_exec)
            'correction des 2 champs, mauvais noms (datatype et idap)
            strSql.Append("SELECT PAYBATCH.IDBATCH,PAYBATCH.APP_DESC,PAYBATCH.IMPLEVEL,PAYBATCH.STATUS,PAYBATCH.IMPTYPE,H.DATATYPE,H.IDAP,H.STATUS AS HSTATUS,H.ISLOCKBY FROM UTILS,PAYBATCH ")
            ' Derived table H pairs batches with their AP_EXEC rows for APTYPE 0 of this entity.
            ' The outer join keeps batches that have none, and their H columns come back NULL.
            strSql.Append("LEFT OUTER JOIN (SELECT PAYBATCH.IDBATCH,AP.DATATYPE,PAYBATCH.APP_DESC,PAYBATCH.APP_ORI,AP.IDAP,AP_EXEC.STATUS,AP_EXEC.ISLOCKBY FROM PAYBATCH,AP,AP_EXEC WHERE AP.IDAP = AP_EXEC.IDAP AND PAYBATCH.IDBATCH = AP_EXEC.IDBATCH AND AP.APTYPE = 0 AND AP.VPNAME = '")
            strSql.Append(Entity_Name) : strSql.Append("' ) H ON H.IDBATCH = PAYBATCH.IDBATCH ")
            strSql.Append(" WHERE UTILS.VUNAME=PAYBATCH.VUNAME AND UTILS.VPNAME='")
            strSql.Append(Entity_Name) : strSql.Append("'")
            strSql.Append(strCountSqlOptW.ToString)

            l_strSB.Append(l_objTools.GetPagination(p_strCurrentPage, p_strPageSize, strCountSql.ToString(), l_objBatchCommand, ""))

            ' LimiteRow receives the page size, the page and the sort order and produces the text
            ' actually executed. This is why GetRows below reads the whole result with no Move.
            l_objBatchCommand.CommandText = LimiteRow(strSql.ToString(), p_strPageSize, p_strCurrentPage, "PAYBATCH.IDBATCH DESC", Dsn_FiType)
            strSql.Remove(0, strSql.Length)

            l_objBatchRs = l_objBatchCommand.Execute()

            If Not l_objBatchRs.EOF Then
                ' Indexes follow the SELECT list: 0 IDBATCH, 1 APP_DESC, 2 IMPLEVEL, 3 STATUS, 4
                ' IMPTYPE, and 5 to 8 the H columns DATATYPE, IDAP, HSTATUS and ISLOCKBY.
                l_objBatchSet = l_objBatchRs.GetRows
                l_objBatchRs.Close()
                l_objBatchRs = Nothing

                l_strSB.Append("<hstbatch>")
                For i = 0 To l_objBatchSet.GetLength(1) - 1
                    l_strSB.Append("<row>")
                    l_strSB.Append("<idbatch>")
                    l_strSB.Append(l_objBatchSet.GetValue(0, i).ToString())
                    l_strSB.Append("</idbatch>")
                    l_strSB.Append("<app_desc><![CDATA[")
                    l_strSB.Append(l_objBatchSet.GetValue(1, i).ToString())
                    l_strSB.Append("]]></app_desc>")
                    '13/07/2003 ajout du champ imptype dans le select
                    l_strSB.Append("<imptype>")
                    ' IMPTYPE is trimmed of surrounding spaces before output, unlike every other
                    ' column here.
                    l_strSB.Append(l_objBatchSet.GetValue(4, i).ToString().Trim())
                    l_strSB.Append("</imptype>")
                    l_strSB.Append("<level>")
                    l_strSB.Append(l_objBatchSet.GetValue(2, i).ToString())
                    l_strSB.Append("</level>")
                    l_strSB.Append("<s>")
                    l_strSB.Append(l_objBatchSet.GetValue(3, i).ToString())
                    l_strSB.Append("</s>")
                    ' For a batch without a joined AP execution, these four elements are empty,
                    ' because DBNull converts to an empty string.
                    l_strSB.Append("<hstap>")
                    l_strSB.Append("<datatype>") : l_strSB.Append(l_objBatchSet.GetValue(5, i).ToString()) : l_strSB.Append("</datatype>")
                    l_strSB.Append("<idap>") : l_strSB.Append(l_objBatchSet.GetValue(6, i).ToString()) : l_strSB.Append("</idap>")
                    l_strSB.Append("<s>") : l_strSB.Append(l_objBatchSet.GetValue(7, i).ToString()) : l_strSB.Append("</s>")
                    l_strSB.Append("<b>") : l_strSB.Append(l_objBatchSet.GetValue(8, i).ToString()) : l_strSB.Append("</b>")
                    l_strSB.Append("</hstap>")
                    l_strSB.Append("</row>")

                Next
                l_strSB.Append("</hstbatch>")
            Else
                ' Unlike ImplList, the empty recordset is closed explicitly before it is released.
                l_objBatchRs.Close()
                l_objBatchRs = Nothing
            End If

            l_objBatchCommand = Nothing
            ' Rollback only ends the read transaction begun after the bypass check.
            l_objBatchConnection.RollbackTrans()
            l_objBatchConnection.Close()
            l_objBatchConnection = Nothing

            strCountSql = Nothing
            strSql = Nothing

            l_objTools = Nothing
            'envoi de la reponse et sortie de la fonction
            ImplHstList = l_strSB.ToString()

        Catch l_objException As Exception
            strCountSql = Nothing
            strSql = Nothing
            l_objTools = Nothing
            l_strSB = Nothing
            ' iCpt is still 0 when the failure comes before BeginTrans, for example inside
            ' OptionViewList.
            FreeDbContext(l_objBatchRs, l_objBatchCommand, l_objBatchConnection, iCpt)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12001]" & l_objException.Message & "<!--" & l_objException.StackTrace & "-->")
            Else
                RaiseComException("[12001]" & l_objException.Message)
            End If
            Exit Function
        End Try

' Reached only by the GoTo on the bypass path, after ImplHstList has been set.
EndImplHstList:

    End Function

    ''' <summary>
    ''' Returns the batch id as received, followed by its status history from STATUS_PAYBATCH,
    ''' newest STATUS_DATE first, with no paging.
    ''' </summary>
    Public Function ImplHstViewList(ByVal p_strIdBatch As String) As String
        Dim l_strSB As StringBuilder
        Dim l_objBatchConnection As New ADODB.Connection
        Dim l_objBatchCommand As New ADODB.Command
        Dim l_objBatchRs As ADODB.Recordset = Nothing
        Dim l_objBatchSet As Array
        Dim i As Integer
        Dim strSql As StringBuilder
        Dim iCpt As Integer = 0

        l_strSB = New StringBuilder("", 4096)
        strSql = New StringBuilder("", 1024)

        ImplHstViewList = ""

        Try

            'initialisation de la commande
            InitCommand(l_objBatchCommand, True)

            l_objBatchConnection.CursorLocation = CursorLocationEnum.adUseClient
            'Cas MSSQL : READ UNCOMMITTED ne bloque pas
            If Dsn_FiType = 1 Then l_objBatchConnection.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            'ouverture de la connection avec le dsn de connection
            l_objBatchConnection.Open(Dsn_Fi)
            'initialisation de la session
            InitConnection(l_objBatchConnection)
            l_objBatchCommand.ActiveConnection = l_objBatchConnection

            ' The transaction is opened before any query runs and is always rolled back at the
            ' end.
            iCpt = l_objBatchConnection.BeginTrans()

            l_strSB.Append("<idbatch>")
            l_strSB.Append(p_strIdBatch)
            l_strSB.Append("</idbatch>")

            'activation de la commande
            strSql.Append("SELECT STATUS_PAYBATCH.STATUS,STATUS_PAYBATCH.STATUS_DATE,STATUS_PAYBATCH.STATUS_VUNAME,STATUS_PAYBATCH.STATUS_FULLVUNAME FROM STATUS_PAYBATCH WHERE STATUS_PAYBATCH.IDBATCH = ")
            ' CLng turns the id into a number before it enters the SQL text; a non-numeric id
            ' throws and ends in error 12002.
            strSql.Append(CLng(p_strIdBatch))
            strSql.Append(" ORDER BY STATUS_PAYBATCH.STATUS_DATE DESC ")


            l_objBatchCommand.CommandText = strSql.ToString()
            l_objBatchRs = l_objBatchCommand.Execute()
            ' With no history rows, the output is only the idbatch element.
            If Not l_objBatchRs.EOF Then
                l_strSB.Append("<hstviewbatch>")

                l_objBatchSet = (l_objBatchRs.GetRows())
                l_objBatchRs.Close()
                l_objBatchRs = Nothing

                For i = 0 To l_objBatchSet.GetLength(1) - 1
                    l_strSB.Append("<row>")
                    l_strSB.Append("<s>")
                    l_strSB.Append(l_objBatchSet.GetValue(0, i).ToString())
                    l_strSB.Append("</s>")

                    l_strSB.Append("<date>")
                    ' Thread locale 1033, US English, gets month-first dates, and any other locale
                    ' gets day-first dates, so the same timestamp can print as 03/05 or 05/03.
                    If GetThreadLocale() = 1033 Then
                        l_strSB.Append(CDate(l_objBatchSet.GetValue(1, i)).ToString("MM/dd/yyyy HH:mm:ss"))
                    Else
                        l_strSB.Append(CDate(l_objBatchSet.GetValue(1, i)).ToString("dd/MM/yyyy HH:mm:ss"))
                    End If
                    l_strSB.Append("</date>")

                    ' The user names are wrapped in CDATA, while the status and the date are
                    ' written as plain element text.
                    l_strSB.Append("<vuname><![CDATA[")
                    l_strSB.Append(l_objBatchSet.GetValue(2, i).ToString())
                    l_strSB.Append("]]></vuname>")
                    l_strSB.Append("<fullvuname><![CDATA[")
                    l_strSB.Append(l_objBatchSet.GetValue(3, i).ToString())
                    l_strSB.Append("]]></fullvuname>")
                    l_strSB.Append("</row>")
                Next
                l_strSB.Append("</hstviewbatch>")
            End If

            l_objBatchCommand = Nothing
            ' Only reads took place, so rollback simply closes the transaction before the
            ' connection is closed.
            l_objBatchConnection.RollbackTrans()
            l_objBatchConnection.Close()
            l_objBatchConnection = Nothing

            strSql = Nothing
            'envoi de la reponse et sortie de la fonction
            ImplHstViewList = l_strSB.ToString()

        Catch l_objException As Exception
            strSql = Nothing
            l_strSB = Nothing
            ' iCpt is 0 if the failure happened while opening or initialising the connection,
            ' before BeginTrans.
            FreeDbContext(l_objBatchRs, l_objBatchCommand, l_objBatchConnection, iCpt)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12002]" & l_objException.Message & "<!--" & l_objException.StackTrace & "-->")
            Else
                RaiseComException("[12002]" & l_objException.Message)
            End If
            Exit Function
        End Try
    End Function

End Class

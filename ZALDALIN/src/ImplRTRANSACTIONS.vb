' Lists, displays, creates, updates and deletes PAYTYPEINC rows, and lists and displays
' PAYREGLERET rows, each scoped by VPNAME = Entity_Name. Every public method opens its own ADO
' connection on Dsn_Fi with a client-side cursor, builds its SQL in a StringBuilder and runs it
' through one Command. Reads turn each record into XML through DbDataBinding. The view methods
' emit the paging values, a bank list from PROFIL_PAY joined to ENTITE, and for the MOD command
' one record loaded by a private helper that reuses the caller's open command. REQUESTDATA values
' reach the SQL only through m_SqlText and m_SqlNumber, and each method reports failure with its
' own bracketed code from 30500 to 30508.
Imports System.Globalization
Imports System.Text
Imports ADODB
Imports DTSCOMMONPAY

''' <summary>
''' Entity_Name, Dsn_Fi, Dsn_FiType, WriteStackTrace, InitCommand, InitConnection, GetPagination,
''' LimitSql, DbDataBinding, FreeDbContext, GetLstNotif and RaiseComException are used unqualified
''' here but are not declared in this class.
''' </summary>
Public Class ImplRTRANSACTIONS
	Inherits BASE

#Region "Public Methods"
    ''' <summary>
    ''' tous type incassos
    ''' </summary>
    ''' <param name="p_strCurrentPage">numero de page</param>
    ''' <param name="p_strPageSize">nombre element par page (pagination)</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function ImplListTypeInc(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
        ' Builds the PAYTYPEINC list as XML: first the text returned by GetPagination, then a
        ' lsttypeinc element holding one row element per record of the current entity, with the
        ' record's fields written by DbDataBinding.
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing
        Dim v_Xml As New System.Text.StringBuilder("", 4096)
        Dim v_SqlCount As New System.Text.StringBuilder("", 1024)

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        ' This empty string is what the function returns when the Try block does not reach its
        ' final assignment.
        ImplListTypeInc = ""

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            ' CursorLocation is set before Open so the connection, and the recordsets it returns,
            ' use a client-side cursor.
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            ' The command is bound to the open connection before GetPagination receives it, and
            ' the same command later runs the paged query.
            v_ObjCommand.ActiveConnection = v_ObjConnect

            'construction de la requete pour determiner le nombre d'element total
            v_SqlCount.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYTYPEINC WHERE PAYTYPEINC.VPNAME = '")
            ' The count query uses the same VPNAME filter as the main query, so the total it feeds
            ' to GetPagination covers the same set of rows that is listed.
            v_SqlCount.Append(Entity_Name)
            v_SqlCount.Append("'")

            'construction de la requete
            v_Sql.Append("SELECT ENTITE.NOM,PAYTYPEINC.BANK,PAYTYPEINC.MOTIFINC,PAYTYPEINC.DATEINC,PAYTYPEINC.TYPEINC FROM PAYTYPEINC LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYTYPEINC.BANK WHERE PAYTYPEINC.VPNAME = '")
            ' The LEFT OUTER JOIN keeps PAYTYPEINC rows whose BANK has no matching ENTITE.VPNAME;
            ' for those rows NOM comes back null.
            v_Sql.Append(Entity_Name)
            ' The ORDER BY on BANK fixes the row order of the query text that LimitSql turns into
            ' the paged command text.
            v_Sql.Append("' ORDER BY PAYTYPEINC.BANK ASC")

            'construction du xml : gestion de la pagination
            v_Xml.Append(GetPagination(p_strCurrentPage, p_strPageSize, v_SqlCount.ToString(), v_ObjCommand, ""))

            'calcul du nombre d'element à remonter
            v_ObjCommand.CommandText = LimitSql(v_Sql.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            ' Clearing the builder is harmless here because ToString has already copied its text
            ' into CommandText.
            v_Sql.Remove(0, v_Sql.Length)

            'execution de la requete principale
            v_Xml.Append("<" & "lsttypeinc" & ">")
            'construit les lignes de resultats
            v_RcSet = v_ObjCommand.Execute
            ' Each record gets its own row element; an empty result still yields an empty
            ' lsttypeinc element.
            If Not v_RcSet.EOF Then
                Do While Not v_RcSet.EOF
                    v_Xml.Append("<row>")
                    DbDataBinding(v_Xml, v_RcSet, False, False)
                    v_Xml.Append("</row>")
                    v_RcSet.MoveNext()
                Loop
            End If
            ' The recordset is closed before the connection it came from, and each reference is
            ' set to Nothing once released.
            v_RcSet.Close()
            v_RcSet = Nothing
            v_Xml.Append("</" & "lsttypeinc" & ">")
            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing

            ImplListTypeInc = v_Xml.ToString()

        Catch v_Err As Exception
            ' FreeDbContext gets whichever objects are still set. If Execute fails, for example,
            ' the recordset is still Nothing while the command and connection are live.
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            ' Only while WriteStackTrace is False does the message carry the stack trace inside an
            ' XML comment. The flag is then set, so later failures that find it True report only
            ' the coded message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30500]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30500]" & v_Err.Message)
            End If
        Finally
            ' The builders are released on both the success path and the failure path.
            v_Sql = Nothing
            v_SqlCount = Nothing
        End Try
    End Function

    ''' <summary>
    ''' vue affichage pour nouvel element
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ImplViewTypeInc(ByVal p_strCmd As String, ByRef p_oValues As REQUESTDATA) As String
        ' Returns the XML for the PAYTYPEINC edit view. It writes pgcur and pgnb, then the bank
        ' list, then, only for MOD, the fields of the selected record, and finally a cmd element
        ' naming the mode.
        Dim v_Xml As New System.Text.StringBuilder("", 4096)
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        ImplViewTypeInc = ""

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            ' The paging values are echoed back XML-escaped through SecurityElement.Escape; when a
            ' key is absent its element is left out.
            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                v_Xml.Append("<pgcur>")
                v_Xml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_CUR").ToString()))
                v_Xml.Append("</pgcur>")
            End If
            If Not p_oValues.Item("PG_NB") Is Nothing Then
                v_Xml.Append("<pgnb>")
                v_Xml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_NB").ToString()))
                v_Xml.Append("</pgnb>")
            End If

            '----------------------------------- liste des bank ---------------------------------------
            v_Sql.Append("select distinct ENTITE.NOM,ENTITE.VPNAME from PROFIL_PAY,ENTITE WHERE {fn rtrim(PROFIL_PAY.CODEAGENCE)} = {fn rtrim(ENTITE.VPNAME)} AND PROFIL_PAY.VPNAME = '")
            ' The bank list is the distinct entities linked to this entity's PROFIL_PAY rows with
            ' TYPETRANS 6. The ODBC rtrim escape trims trailing spaces on both sides, so padded
            ' CODEAGENCE and VPNAME values still match, and DISTINCT folds several profiles that
            ' point to one bank into one entry.
            v_Sql.Append(Entity_Name)
            v_Sql.Append("' AND PROFIL_PAY.TYPETRANS = 6")
            v_ObjCommand.CommandText = v_Sql.ToString()

            v_Sql.Remove(0, v_Sql.Length)

            'construit les lignes de resultats
            v_RcSet = v_ObjCommand.Execute
            v_Xml.Append("<" & "bank" & ">")
            ' Every bank becomes a row inside the bank element, and an empty bank element is still
            ' written when there are none.
            If Not v_RcSet.EOF Then
                Do While Not v_RcSet.EOF
                    v_Xml.Append("<row>")
                    DbDataBinding(v_Xml, v_RcSet, False, False)
                    v_Xml.Append("</row>")
                    v_RcSet.MoveNext()
                Loop
            End If
            v_Xml.Append("</" & "bank" & ">")

            ' The bank recordset is closed here, before the MOD branch reuses the same command for
            ' its own query.
            v_RcSet.Close()
            v_RcSet = Nothing
            '-----------------------------------------------------------------------------------------

            If String.Compare(p_strCmd, "ADD") = 0 Then
                'ajout
                v_Xml.Append("<" & "cmd" & ">" & "ADD" & "</" & "cmd" & ">")
            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                ' String.Compare here is case-sensitive, so only "ADD" or "MOD" select a branch.
                ' Any other value, such as "mod", writes no cmd element and loads no record.
                m_ViewTypeIncMod(v_Xml, p_oValues, v_ObjCommand)
                v_Xml.Append("<" & "cmd" & ">" & "MOD" & "</" & "cmd" & ">")
            End If

            ' The connection is closed only after m_ViewTypeIncMod has used it through the shared
            ' command.
            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing

            ImplViewTypeInc = v_Xml.ToString()

        Catch v_Err As Exception
            ' Code 30501 identifies failures in this view. An exception raised inside
            ' m_ViewTypeIncMod has already been turned into code 30502 before it reaches this
            ' handler.
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30501]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30501]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Function
    ''' <summary>
    ''' charge html pour modif
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_ViewTypeIncMod(ByRef p_strXml As StringBuilder, ByRef p_oValues As REQUESTDATA, ByRef p_oCmd As Command)
        ' Loads the PAYTYPEINC row chosen by BANK, MOTIFINC, DATEINC and the current VPNAME, and
        ' appends its fields directly into the caller's XML with no row wrapper. When nothing
        ' matches, nothing is appended.
        Dim v_Sql As New StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing

        Try
            v_Sql.Append("SELECT ENTITE.NOM,PAYTYPEINC.BANK,PAYTYPEINC.MOTIFINC,PAYTYPEINC.DATEINC,PAYTYPEINC.TYPEINC FROM PAYTYPEINC LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYTYPEINC.BANK")
            v_Sql.Append(" WHERE ")
            ' Text keys use N'' literals, so BANK and MOTIFINC compare as Unicode strings; VPNAME
            ' is written as a plain literal.
            v_Sql.Append(" PAYTYPEINC.BANK = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("BANK")))
            v_Sql.Append("' AND PAYTYPEINC.MOTIFINC = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("MOTIFINC")))
            v_Sql.Append("' AND PAYTYPEINC.DATEINC = ")
            ' DATEINC is inserted as a bare number. Input that is missing or not numeric becomes
            ' the literal null through m_SqlNumber.
            v_Sql.Append(m_SqlNumber(p_oValues.Item("DATEINC")))
            v_Sql.Append(" AND PAYTYPEINC.VPNAME = '")
            v_Sql.Append(Entity_Name)
            v_Sql.Append("'")

            ' This replaces the CommandText of the caller's command, which the caller does not run
            ' again afterwards.
            p_oCmd.CommandText = v_Sql.ToString()
            v_Sql.Remove(0, v_Sql.Length)

            v_RcSet = p_oCmd.Execute
            ' Only the first matching record is bound, because the recordset is never advanced.
            If Not v_RcSet.EOF Then
                DbDataBinding(p_strXml, v_RcSet, False, False)
            End If
            v_RcSet.Close()
            v_RcSet = Nothing
        Catch v_Err As Exception
            ' The caller's command and connection are not passed to FreeDbContext; it receives
            ' only this helper's recordset, and Nothing for the other two.
            Dim v_ObjCommand As Command = Nothing
            Dim v_ObjConnect As Connection = Nothing
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30502]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30502]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' creation type incasso
    ''' </summary>
    ''' <param name="p_oValues"></param>
    ''' <remarks></remarks>
    Public Sub ImplCreaTypeInc(ByRef p_oValues As REQUESTDATA)
        ' Inserts one PAYTYPEINC row with VPNAME set to Entity_Name. Each of the other four
        ' columns is written as null when its key is missing from the request.
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command
        Dim v_Sql As New System.Text.StringBuilder("", 4096)

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            v_Sql.Append("INSERT INTO PAYTYPEINC (BANK, MOTIFINC, DATEINC, TYPEINC, VPNAME) values (")

            ' For example, BANK "B1", MOTIFINC missing, DATEINC "20" and TYPEINC "2" give the
            ' values (N'B1',null,20,2,'<entity>'). A present but non-numeric DATEINC or TYPEINC
            ' also becomes null, through m_SqlNumber.
            If p_oValues.Item("BANK") Is Nothing Then
                v_Sql.Append("null,")
            Else
                v_Sql.Append("N'")
                v_Sql.Append(m_SqlText(p_oValues.Item("BANK")))
                v_Sql.Append("',")
            End If
            If p_oValues.Item("MOTIFINC") Is Nothing Then
                v_Sql.Append("null,")
            Else
                v_Sql.Append("N'")
                v_Sql.Append(m_SqlText(p_oValues.Item("MOTIFINC")))
                v_Sql.Append("',")
            End If

            If p_oValues.Item("DATEINC") Is Nothing Then
                v_Sql.Append("null,")
            Else
                v_Sql.Append(m_SqlNumber(p_oValues.Item("DATEINC")))
                v_Sql.Append(",")
            End If

            If p_oValues.Item("TYPEINC") Is Nothing Then
                v_Sql.Append("null,")
            Else
                v_Sql.Append(m_SqlNumber(p_oValues.Item("TYPEINC")))
                v_Sql.Append(",")
            End If

            ' Each earlier value ends with its own comma, so Entity_Name goes last with no comma
            ' before the closing parenthesis.
            v_Sql.Append("'")
            v_Sql.Append(Entity_Name)
            v_Sql.Append("')")

            v_ObjCommand.CommandText = v_Sql.ToString()
            ' adExecuteNoRecords tells ADO that the statement returns no rows, so no recordset is
            ' built.
            v_ObjCommand.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            v_Sql.Remove(0, v_Sql.Length)

            v_ObjCommand = Nothing
            v_ObjConnect.Close()

            v_ObjConnect = Nothing

        Catch v_Err As Exception
            Dim v_ObjRcSet As Recordset = Nothing
            ' A recordset variable is declared only so FreeDbContext gets its usual three
            ' arguments; this method never opens one.
            FreeDbContext(v_ObjRcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30503]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30503]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' modif type incasso
    ''' </summary>
    ''' <param name="p_oValues"></param>
    ''' <remarks></remarks>
    Public Function ImplModTypeInc(ByRef p_oValues As REQUESTDATA) As Boolean
        ' Changes only TYPEINC, on the rows keyed by BANK, MOTIFINC, DATEINC and the current
        ' VPNAME. If no row matches, the update runs without error and changes nothing.
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        ' The result stays True unless the update executes; it becomes False only after Execute
        ' returns and the connection is closed.
        ImplModTypeInc = True

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            v_Sql.Append("UPDATE PAYTYPEINC SET TYPEINC = ")
            ' TYPEINC goes through m_SqlNumber, so a non-numeric or missing value is written as
            ' SET TYPEINC = null.
            v_Sql.Append(m_SqlNumber(p_oValues.Item("TYPEINC")))

            v_Sql.Append(" WHERE ")
            v_Sql.Append("PAYTYPEINC.BANK = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("BANK")))
            v_Sql.Append("'")
            v_Sql.Append(" AND PAYTYPEINC.MOTIFINC = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("MOTIFINC")))
            v_Sql.Append("'")
            v_Sql.Append(" AND PAYTYPEINC.DATEINC = ")
            v_Sql.Append(m_SqlNumber(p_oValues.Item("DATEINC")))
            v_Sql.Append(" AND PAYTYPEINC.VPNAME = '")
            v_Sql.Append(Entity_Name)
            v_Sql.Append("'")

            v_ObjCommand.CommandText = v_Sql.ToString()
            v_Sql.Remove(0, v_Sql.Length)
            ' The builder is cleared before Execute, which is harmless because CommandText already
            ' holds a copy of the statement.
            v_ObjCommand.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing

            ImplModTypeInc = False
        Catch v_Err As Exception
            Dim v_ObjRcSet As Recordset = Nothing
            FreeDbContext(v_ObjRcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30504]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30504]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' delete type incasso
    ''' </summary>
    ''' <param name="p_oValues"></param>
    ''' <remarks></remarks>
    Public Sub ImplDelTypeIncUnit(ByRef p_oValues As REQUESTDATA)
        ' Deletes every PAYTYPEINC row that matches BANK, MOTIFINC, DATEINC and the current
        ' VPNAME, using the same key as the update and the MOD view. When nothing matches, nothing
        ' is deleted and no error arises from this code.
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            v_Sql.Append("DELETE FROM PAYTYPEINC WHERE ")
            v_Sql.Append("PAYTYPEINC.BANK = N'")
            ' A missing BANK or MOTIFINC becomes an empty string through m_SqlText, so the
            ' condition compares against N''.
            v_Sql.Append(m_SqlText(p_oValues.Item("BANK")))
            v_Sql.Append("'")
            v_Sql.Append(" AND PAYTYPEINC.MOTIFINC = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("MOTIFINC")))
            v_Sql.Append("'")
            v_Sql.Append(" AND PAYTYPEINC.DATEINC = ")
            v_Sql.Append(m_SqlNumber(p_oValues.Item("DATEINC")))
            v_Sql.Append(" AND PAYTYPEINC.VPNAME = '")
            v_Sql.Append(Entity_Name)
            v_Sql.Append("'")

            v_ObjCommand.CommandText = v_Sql.ToString()
            v_Sql.Remove(0, v_Sql.Length)
            v_ObjCommand.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing
        Catch v_Err As Exception
            Dim v_ObjRcSet As Recordset = Nothing
            FreeDbContext(v_ObjRcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30505]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30505]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' tous les reglement retrait
    ''' </summary>
    ''' <param name="p_strCurrentPage">numero de page</param>
    ''' <param name="p_strPageSize">nombre element par page (pagination)</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function ImplListRegRetrait(ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
        ' Same flow as ImplListTypeInc, but for PAYREGLERET, wrapped in lstregretrait and reading
        ' FLAG_MODE_RET in place of DATEINC. It reports failures with code 30506.
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing
        Dim v_Xml As New System.Text.StringBuilder("", 4096)
        Dim v_SqlCount As New System.Text.StringBuilder("", 1024)

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        ImplListRegRetrait = ""

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            'construction de la requete pour determiner le nombre d'element total
            v_SqlCount.Append("SELECT COUNT(*) AS NUMELMNT FROM PAYREGLERET WHERE PAYREGLERET.VPNAME = '")
            ' The count carries the same VPNAME filter as the list query, so the paging total
            ' matches the listed rows.
            v_SqlCount.Append(Entity_Name)
            v_SqlCount.Append("'")

            'construction de la requete
            v_Sql.Append("SELECT ENTITE.NOM,PAYREGLERET.BANK,PAYREGLERET.MOTIFINC,PAYREGLERET.TYPEINC,PAYREGLERET.FLAG_MODE_RET FROM PAYREGLERET LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYREGLERET.BANK WHERE PAYREGLERET.VPNAME = '")
            ' As in the other list, unmatched banks keep their row with a null NOM, and BANK order
            ' fixes the sequence that is paged.
            v_Sql.Append(Entity_Name)
            v_Sql.Append("' ORDER BY PAYREGLERET.BANK ASC")

            'construction du xml : gestion de la pagination
            v_Xml.Append(GetPagination(p_strCurrentPage, p_strPageSize, v_SqlCount.ToString(), v_ObjCommand, ""))

            'calcul du nombre d'element à remonter
            v_ObjCommand.CommandText = LimitSql(v_Sql.ToString(), p_strPageSize, p_strCurrentPage, Dsn_FiType)

            v_Sql.Remove(0, v_Sql.Length)

            'execution de la requete principale
            v_Xml.Append("<" & "lstregretrait" & ">")
            'construit les lignes de resultats
            v_RcSet = v_ObjCommand.Execute
            If Not v_RcSet.EOF Then
                Do While Not v_RcSet.EOF
                    v_Xml.Append("<row>")
                    DbDataBinding(v_Xml, v_RcSet, False, False)
                    v_Xml.Append("</row>")
                    v_RcSet.MoveNext()
                Loop
            End If
            v_RcSet.Close()
            v_RcSet = Nothing
            v_Xml.Append("</" & "lstregretrait" & ">")
            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing

            ImplListRegRetrait = v_Xml.ToString()

        Catch v_Err As Exception
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30506]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30506]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
            v_SqlCount = Nothing
        End Try
    End Function

    ''' <summary>
    ''' vue affichage pour nouvel element
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ImplViewRegRetrait(ByVal p_strCmd As String, ByRef p_oValues As REQUESTDATA) As String
        ' Same structure as ImplViewTypeInc, but GetLstNotif writes into the XML after the paging
        ' values and before the bank list. For MOD, the record comes from PAYREGLERET through
        ' m_ViewRegRetraitMod.
        Dim v_Xml As New System.Text.StringBuilder("", 4096)
        Dim v_ObjConnect As Connection
        Dim v_ObjCommand As Command
        Dim v_Sql As New System.Text.StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing

        v_ObjConnect = New Connection
        v_ObjCommand = New Command

        ImplViewRegRetrait = ""

        Try
            'Initialisation de la command
            InitCommand(v_ObjCommand, True)
            v_ObjConnect.CursorLocation = CursorLocationEnum.adUseClient
            v_ObjConnect.Open(Dsn_Fi)
            InitConnection(v_ObjConnect)
            v_ObjCommand.ActiveConnection = v_ObjConnect

            If Not p_oValues.Item("PG_CUR") Is Nothing Then
                v_Xml.Append("<pgcur>")
                v_Xml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_CUR").ToString()))
                v_Xml.Append("</pgcur>")
            End If
            If Not p_oValues.Item("PG_NB") Is Nothing Then
                v_Xml.Append("<pgnb>")
                v_Xml.Append(System.Security.SecurityElement.Escape(p_oValues.Item("PG_NB").ToString()))
                v_Xml.Append("</pgnb>")
            End If

            'remonter les notifications par module
            GetLstNotif(v_ObjCommand, v_Xml, Entity_Name)

            '----------------------------------- liste des bank ---------------------------------------
            v_Sql.Append("select distinct ENTITE.NOM,ENTITE.VPNAME from PROFIL_PAY,ENTITE WHERE {fn rtrim(PROFIL_PAY.CODEAGENCE)} = {fn rtrim(ENTITE.VPNAME)} AND PROFIL_PAY.VPNAME = '")
            ' This bank list query is identical to the one in ImplViewTypeInc, including the rtrim
            ' matching and the TYPETRANS 6 filter.
            v_Sql.Append(Entity_Name)
            v_Sql.Append("' AND PROFIL_PAY.TYPETRANS = 6")
            v_ObjCommand.CommandText = v_Sql.ToString()

            v_Sql.Remove(0, v_Sql.Length)

            'construit les lignes de resultats
            v_RcSet = v_ObjCommand.Execute
            v_Xml.Append("<" & "bank" & ">")
            If Not v_RcSet.EOF Then
                Do While Not v_RcSet.EOF
                    v_Xml.Append("<row>")
                    DbDataBinding(v_Xml, v_RcSet, False, False)
                    v_Xml.Append("</row>")
                    v_RcSet.MoveNext()
                Loop
            End If
            v_Xml.Append("</" & "bank" & ">")

            ' The recordset is closed before m_ViewRegRetraitMod reuses the same command.
            v_RcSet.Close()
            v_RcSet = Nothing
            '-----------------------------------------------------------------------------------------

            If String.Compare(p_strCmd, "ADD") = 0 Then
                'ajout
                v_Xml.Append("<" & "cmd" & ">" & "ADD" & "</" & "cmd" & ">")
            ElseIf String.Compare(p_strCmd, "MOD") = 0 Then
                ' As in the other view, the comparison is case-sensitive, and a command other than
                ' ADD or MOD produces no cmd element.
                m_ViewRegRetraitMod(v_Xml, p_oValues, v_ObjCommand)
                v_Xml.Append("<" & "cmd" & ">" & "MOD" & "</" & "cmd" & ">")
            End If

            v_ObjCommand = Nothing
            v_ObjConnect.Close()
            v_ObjConnect = Nothing

            ImplViewRegRetrait = v_Xml.ToString()

        Catch v_Err As Exception
            ' Code 30507 marks failures in this view; exceptions from the MOD helper arrive
            ' already coded 30508.
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30507]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30507]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Function
    ''' <summary>
    ''' charge html pour modif
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub m_ViewRegRetraitMod(ByRef p_strXml As StringBuilder, ByRef p_oValues As REQUESTDATA, ByRef p_oCmd As Command)
        ' Loads one PAYREGLERET row keyed by BANK, MOTIFINC and TYPEINC rather than DATEINC, and
        ' also reads the mode option and alert columns. Only the first match is appended, directly
        ' into the caller's XML.
        Dim v_Sql As New StringBuilder("", 1024)
        Dim v_RcSet As Recordset = Nothing

        Try
            v_Sql.Append("SELECT ENTITE.NOM,PAYREGLERET.BANK,PAYREGLERET.MOTIFINC,PAYREGLERET.TYPEINC,PAYREGLERET.FLAG_MODE_RET,PAYREGLERET.OPTION_MODE_RET,PAYREGLERET.ALERTFLAG,PAYREGLERET.ALERTDEST,PAYREGLERET.ALERTOBJ,PAYREGLERET.ALERTMESS FROM PAYREGLERET LEFT OUTER JOIN ENTITE ON ENTITE.VPNAME = PAYREGLERET.BANK")
            v_Sql.Append(" WHERE ")
            v_Sql.Append(" PAYREGLERET.BANK = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("BANK")))
            v_Sql.Append("' AND PAYREGLERET.MOTIFINC = N'")
            v_Sql.Append(m_SqlText(p_oValues.Item("MOTIFINC")))
            v_Sql.Append("' AND PAYREGLERET.TYPEINC = ")
            ' TYPEINC is part of the key here and goes through m_SqlNumber, so non-numeric input
            ' yields TYPEINC = null.
            v_Sql.Append(m_SqlNumber(p_oValues.Item("TYPEINC")))
            v_Sql.Append(" AND PAYREGLERET.VPNAME = '")
            v_Sql.Append(Entity_Name)
            v_Sql.Append("'")

            p_oCmd.CommandText = v_Sql.ToString()
            v_Sql.Remove(0, v_Sql.Length)

            v_RcSet = p_oCmd.Execute
            If Not v_RcSet.EOF Then
                DbDataBinding(p_strXml, v_RcSet, False, False)
            End If
            v_RcSet.Close()
            v_RcSet = Nothing
        Catch v_Err As Exception
            ' As in the other helper, only this method's recordset is handed to FreeDbContext; the
            ' caller's command and connection are left to the caller.
            Dim v_ObjCommand As Command = Nothing
            Dim v_ObjConnect As Connection = Nothing
            FreeDbContext(v_RcSet, v_ObjCommand, v_ObjConnect, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[30508]" & v_Err.Message & "<!--" & v_Err.StackTrace & "-->")
            Else
                RaiseComException("[30508]" & v_Err.Message)
            End If
        Finally
            v_Sql = Nothing
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' valeur texte pour une requete (apostrophes doublees)
    ''' </summary>
    Private Shared Function m_SqlText(ByVal p_oValue As Object) As String
        ' Nothing gives an empty string. Otherwise the text has each apostrophe doubled, so
        ' O'Brien becomes O''Brien and stays inside the surrounding quotes.
        If p_oValue Is Nothing Then Return ""
        Return p_oValue.ToString().Replace("'", "''")
    End Function

    ''' <summary>
    ''' valeur numerique pour une requete (null si non numerique)
    ''' </summary>
    Private Shared Function m_SqlNumber(ByVal p_oValue As Object) As String
        Dim v_Number As Double
        ' Nothing gives the SQL literal null. ImplCreaTypeInc tests for Nothing before
        ' calling, so only the WHERE-clause callers can receive it.
        If p_oValue Is Nothing Then Return "null"
        ' NumberStyles.Float with the invariant culture accepts leading and trailing spaces, a
        ' sign, a period decimal point and an exponent, but no thousands separator. So " 42 "
        ' passes, "-3.5e1" passes, and "1,5" and "" both give null.
        If Double.TryParse(p_oValue.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, v_Number) Then
            ' The original text is returned trimmed rather than reformatted from v_Number, so "
            ' 007 " becomes "007" and "1.5e2" stays "1.5e2".
            Return p_oValue.ToString().Trim()
        End If
        Return "null"
    End Function

End Class
'*** ImplRTRANSACTIONS

' Dispatches the pending transfers of one payment batch through repartition schemas, either as a
' dry run for several schemas or for real with one schema, and reports the results as XML text
' appended to a ByRef string. Both public entry points open their own ADODB connection and check
' that VIR_TMP holds status-12 rows for the batch under an accepted PAYBATCH status. They then
' copy the batch rows into the VT_TEMP work table and hand each schema to _ApplySchema after
' resetting that table. _ApplySchema loads and runs a MyRPSchema and summarizes the rows left at
' status 666; in apply mode it promotes statuses and writes them back to VIR_TMP through
' _UpdateTables, under a semaphore and a transaction. Because the work table is temporary on SQL
' Server and MySQL, every step must use the one connection that created it.
Option Strict Off
Option Explicit On

Imports ADODB

Public Class ImplRPSchema
    Inherits BASE

    ''' <summary>
    ''' Gives the work-table name embedded in every SQL string of this class. On SQL Server the
    ''' leading # makes it a local temporary table visible only to the creating connection, so
    ''' creating, filling, reading and emptying it must all share one connection.
    ''' </summary>
    Public Function VT_TEMP() As String
        If MyBase.Dsn_FiType = SYNCHRO_TYPE.SQL_SERVER Then
            VT_TEMP = "#VT_TEMP"
        Else
            VT_TEMP = "VT_TEMP"
        End If
    End Function


    ''' <summary>
    ''' Runs every schema id in the comma-separated p_sIDSCH against the batch with p_bApply False,
    ''' so VIR_TMP is never written back. Each result goes into &lt;details&gt; inside a
    ''' &lt;simulations&gt; element. A failed batch check still returns True and shows only as an
    ''' &lt;error&gt; element.
    ''' </summary>
    Public Function ImpRunSimulations(ByRef p_sIDSCH As String, ByRef p_IDBATCH As Integer, ByRef p_sXMLReturn As String) As Boolean
        Dim db As ADODB.Connection = New ADODB.Connection
        Dim Cmd As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim vtDate As Date = Now
        Dim sSQL As String
        Dim sID As String

        Try

            ' Text is appended to whatever the caller passed in, so an empty string yields a
            ' standalone fragment.
            p_sXMLReturn = p_sXMLReturn & "<simulations>"
            p_sXMLReturn = p_sXMLReturn & "<date>" & System.DateTime.Now.ToString & "</date>"
            p_sXMLReturn = p_sXMLReturn & "<batchid>" & p_IDBATCH & "</batchid>"

            Call InitCommand(Cmd, True)

            db.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Client-side cursors let the recordsets below be read after Execute with EOF checks
            ' and field access.
            db.Open(MyBase.Dsn_Fi, "", "")
            Call InitConnection(db)
            Cmd.ActiveConnection = db

            ' Counts the batch's status-12 rows grouped by PAYBATCH status. The outer join gives a
            ' NULL status when no PAYBATCH row exists. When no status-12 rows exist at all, the
            ' grouping returns no row, and the EOF branch handles that.
            sSQL = "select count(VIR_TMP.IDTRSVIR) as cnt,PAYBATCH.status from VIR_TMP " & " left outer join PAYBATCH on PAYBATCH.IDBATCH=" & p_IDBATCH & " where VIR_TMP.STATUS=12 and VIR_TMP.IDBATCH=" & p_IDBATCH & " group by PAYBATCH.status"
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                ' Simulation accepts only PAYBATCH status 6. AndAlso short-circuits, so CInt never
                ' sees the DBNull status that a missing PAYBATCH row produces.
                If CInt(rs.Fields("cnt").Value) <> 0 AndAlso Not IsDBNull(rs.Fields("STATUS").Value) AndAlso CInt(rs.Fields("STATUS").Value) = 6 Then
                    'ok
                Else
                    ' Closes the root element before the early return so the fragment stays well
                    ' formed, and releases the recordset and connection that the normal path would
                    ' release later.
                    p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21002 ] No batch (n°" & p_IDBATCH & ") or payment to dispatch" & "</error>"
                    p_sXMLReturn = p_sXMLReturn & "</simulations>"
                    rs.Close()
                    rs = Nothing
                    db.Close()
                    Cmd = Nothing
                    db = Nothing
                    ImpRunSimulations = True
                    Exit Function

                End If
            Else
                p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21002 ] No batch (n°" & p_IDBATCH & ") or payment to dispatch" & "</error>"
                p_sXMLReturn = p_sXMLReturn & "</simulations>"
                rs.Close()
                rs = Nothing
                db.Close()
                Cmd = Nothing
                db = Nothing
                ImpRunSimulations = True
                Exit Function
            End If
            rs.Close()
            rs = Nothing


            'récupération du nombre de virement à traités
            Me._CreateTempTables(db, p_IDBATCH)
            ' The work table now holds every VIR_TMP row of the batch, whatever its status, so
            ' <vir> counts the whole batch and <vir_arep> below counts only the status-12 rows.
            sSQL = "select count(IDTRSVIR) as cnt from " & Me.VT_TEMP & ""
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                p_sXMLReturn = p_sXMLReturn & "<vir>" & CInt(rs.Fields("cnt").Value) & "</vir>"
            End If
            rs.Close()
            rs = Nothing

            sSQL = "select count(IDTRSVIR) as cnt from " & Me.VT_TEMP & " where STATUS=12"
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                p_sXMLReturn = p_sXMLReturn & "<vir_arep>" & CInt(rs.Fields("cnt").Value) & "</vir_arep>"
            End If
            rs.Close()
            rs = Nothing

            p_sXMLReturn = p_sXMLReturn & "<details>"
            ' Empty or blank entries are skipped; for "3, ,7" schemas 3 and 7 run in that order. A
            ' non-numeric entry makes CInt throw and ends in the catch block.
            For Each sID In p_sIDSCH.Split(","c)
                If sID.Trim <> "" Then
                    ' The reset restores STATUS, ACCT_FROM, BANKEMET and REPARTI from VIR_TMP.
                    ' Each simulated schema therefore starts from the stored batch instead of the
                    ' previous schema's results.
                    Call _ReInitTempTables(db, p_IDBATCH)
                    Call _ApplySchema(db, CInt(sID), p_IDBATCH, False, p_sXMLReturn)
                End If
            Next
            p_sXMLReturn = p_sXMLReturn & "</details>"
            p_sXMLReturn = p_sXMLReturn & "<date_endjob>" & System.DateTime.Now.ToString & "</date_endjob>"
            p_sXMLReturn = p_sXMLReturn & "</simulations>"

            ' Only empties the work table; on SQL Server the #table itself disappears when the
            ' connection closes just below.
            Call _DeleteTempTables(db)

            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            db.Close()
            If Not db Is Nothing Then
                db = Nothing
            End If

            ImpRunSimulations = True
        Catch ex As Exception
            ' The partial XML is closed with an error element so the caller still receives
            ' parsable text, and then the temp table and ADODB objects are released.
            p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21001 ] " & ex.Message & "</error>"
            p_sXMLReturn = p_sXMLReturn & "</simulations>"

            ' The inner Try keeps a failure while emptying the work table from masking the
            ' original exception message.
            Try
                Call _DeleteTempTables(db)
            Catch
            End Try

            If Not rs Is Nothing Then
                If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
                rs = Nothing
            End If
            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            If Not db Is Nothing Then
                If db.State <> ADODB.ObjectStateEnum.adStateClosed Then db.Close()
                db = Nothing
            End If

            Call RaiseComException("" & " [ 21001 ] " & ex.Message)
            Exit Function
        End Try
    End Function


    'Execute a payment batch with a given repartition schema
    Public Function ImplRunSchema(ByRef p_IDSCH As Integer, ByRef p_IDBATCH As Integer, ByRef p_sXMLReturn As String) As Boolean
        ' Unlike the simulation, this accepts PAYBATCH status 6 or 1 and runs a single schema with
        ' p_bApply True, so its outcome is written to VIR_TMP and may close the batch.
        Dim db As ADODB.Connection = New ADODB.Connection
        Dim Cmd As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim vtDate As Date = Now
        Dim sSQL As String

        Try

            p_sXMLReturn = p_sXMLReturn & "<repartition>"
            p_sXMLReturn = p_sXMLReturn & "<date>" & System.DateTime.Now.ToString & "</date>"
            p_sXMLReturn = p_sXMLReturn & "<batchid>" & p_IDBATCH & "</batchid>"

            Call InitCommand(Cmd, True)

            db.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            db.Open(MyBase.Dsn_Fi, "", "")
            Call InitConnection(db)
            Cmd.ActiveConnection = db

            ' Same pre-check query as the simulation; only the accepted PAYBATCH statuses differ,
            ' in the test below.
            sSQL = "select count(VIR_TMP.IDTRSVIR) as cnt,PAYBATCH.status from VIR_TMP " & " left outer join PAYBATCH on PAYBATCH.IDBATCH=" & p_IDBATCH & " where VIR_TMP.STATUS=12 and VIR_TMP.IDBATCH=" & p_IDBATCH & " group by PAYBATCH.status"
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                If CInt(rs.Fields("cnt").Value) <> 0 And (CInt(rs.Fields("STATUS").Value) = 6 Or CInt(rs.Fields("STATUS").Value) = 1) Then
                    'ok
                Else
                    ' A business refusal returns True with an <error> element, and the caller must
                    ' inspect the XML to tell it from success.
                    p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21002 ] No batch or payment to dispatch" & "</error>"
                    p_sXMLReturn = p_sXMLReturn & "</repartition>"
                    rs.Close()
                    rs = Nothing
                    db.Close()
                    Cmd = Nothing
                    db = Nothing
                    ImplRunSchema = True
                    Exit Function

                End If
            Else
                p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21002 ] No batch or payment to dispatch" & "</error>"
                p_sXMLReturn = p_sXMLReturn & "</repartition>"
                rs.Close()
                rs = Nothing
                db.Close()
                Cmd = Nothing
                db = Nothing
                ImplRunSchema = True
                Exit Function
            End If
            rs.Close()
            rs = Nothing


            'récupération du nombre de virement à traités
            Me._CreateTempTables(db, p_IDBATCH)
            sSQL = "select count(IDTRSVIR) as cnt from " & Me.VT_TEMP & ""
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                p_sXMLReturn = p_sXMLReturn & "<vir>" & CInt(rs.Fields("cnt").Value) & "</vir>"
            End If
            rs.Close()
            rs = Nothing

            sSQL = "select count(IDTRSVIR) as cnt from " & Me.VT_TEMP & " where STATUS=12"
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            If Not rs.EOF Then
                p_sXMLReturn = p_sXMLReturn & "<vir_arep>" & CInt(rs.Fields("cnt").Value) & "</vir_arep>"
            End If
            rs.Close()
            rs = Nothing


            ' One reset before the single schema brings the work table back in line with VIR_TMP,
            ' which it already matches right after creation.
            Call _ReInitTempTables(db, p_IDBATCH)
            Call _ApplySchema(db, p_IDSCH, p_IDBATCH, True, p_sXMLReturn)

            p_sXMLReturn = p_sXMLReturn & "<date_endjob>" & System.DateTime.Now.ToString & "</date_endjob>"
            p_sXMLReturn = p_sXMLReturn & "</repartition>"

            Call _DeleteTempTables(db)

            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            db.Close()
            If Not db Is Nothing Then
                db = Nothing
            End If

            ImplRunSchema = True
        Catch ex As Exception
            ' The catch reuses code 21002, the same code as the refusal message, so only the text
            ' after it distinguishes a database failure.
            p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21002 ] " & ex.Message & "</error>"
            p_sXMLReturn = p_sXMLReturn & "</repartition>"

            Try
                Call _DeleteTempTables(db)
            Catch
            End Try

            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            If Not rs Is Nothing Then
                If rs.State <> ADODB.ObjectStateEnum.adStateClosed Then rs.Close()
                rs = Nothing
            End If
            If Not db Is Nothing Then
                If db.State <> ADODB.ObjectStateEnum.adStateClosed Then db.Close()
                db = Nothing
            End If

            Call RaiseComException("" & " [ 21002 ] " & ex.Message)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Appends one &lt;schema&gt; element for p_IDSCH. It returns False only when the schema cannot
    ''' be loaded. A DoIt failure returns True with the schema's error text inside the element.
    ''' Every early exit writes &lt;/schema&gt; itself, because the closing tag at the end is
    ''' reached only on the normal path.
    ''' </summary>
    Public Function _ApplySchema(ByRef p_Connection As Connection, ByVal p_IDSCH As Integer, ByVal p_IDBATCH As Integer, ByVal p_bApply As Boolean, ByRef p_sXMLReturn As String) As Boolean
        Dim Cmd As New Command
        Dim Schema As New MyRPSchema
        Dim rs As Recordset = Nothing
        Dim rs2 As Recordset = Nothing
        Dim sSQL As String
        Dim vtDate As Date = Now
        p_sXMLReturn = p_sXMLReturn & "<schema>"
        p_sXMLReturn = p_sXMLReturn & "<id>" & p_IDSCH & "</id>"
        p_sXMLReturn = p_sXMLReturn & "<date>" & System.DateTime.Now.ToString & "</date>"

        Try

            Cmd.ActiveConnection = p_Connection

            ' The database type is passed so the schema can issue SQL suited to SQL Server or
            ' MySQL.
            If Not Schema.LoadFromDatabase(p_Connection, p_IDSCH, MyBase.Dsn_FiType) Then
                p_sXMLReturn = p_sXMLReturn & "<error>" & Schema.m_strError & "</error>"
                p_sXMLReturn = p_sXMLReturn & "</schema>"
                Schema = Nothing
                _ApplySchema = False
                Exit Function
            End If
            p_sXMLReturn = p_sXMLReturn & "<libelle>" & Schema.m_SchemaLibelle & "</libelle>"

            ' The schema works on the shared connection, where the batch's rows sit in VT_TEMP.
            ' The summaries below rely only on the rows it leaves with STATUS 666.
            If Not Schema.DoIt(p_Connection, p_IDBATCH, MyBase.Entity_Name) Then
                p_sXMLReturn = p_sXMLReturn & "<error>" & Schema.m_strError & "</error>"
                p_sXMLReturn = p_sXMLReturn & "</schema>"
                Schema = Nothing
                _ApplySchema = True
                Exit Function
            End If

            ' Summarizes rows at status 666: distinct source accounts, row count, and amount in
            ' the reference currency of each row's VPNAME. With no rate row, an amount already in
            ' the reference currency counts as is and any other counts 0; otherwise AMOUNT is
            ' divided by COURS, so 100 at rate 1.25 adds 80.
            sSQL = "select count(distinct acct_from) as cpt_rep,count(*) as vir_rep,sum(Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & Me.VT_TEMP & ".CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & Me.VT_TEMP & ".AMOUNT WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & Me.VT_TEMP & ".CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 ELSE " & Me.VT_TEMP & ".AMOUNT / COURS_DEVISE_WEB.COURS END) as mnt_rep,DEVISE_REF_WEB.DEVISE from " & Me.VT_TEMP & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & Me.VT_TEMP & ".VPNAME left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & ".VPNAME where STATUS=666 group by DEVISE_REF_WEB.DEVISE"
            Cmd.CommandText = sSQL
            rs = Cmd.Execute
            ' Only the first result row is reported, so when rows fall under several reference
            ' currencies the others do not appear in the summary.
            If Not rs.EOF Then
                p_sXMLReturn = p_sXMLReturn & "<vir_rep>" & CInt(rs.Fields("vir_rep").Value) & "</vir_rep>"
                p_sXMLReturn = p_sXMLReturn & "<cpt_rep>" & CInt(rs.Fields("cpt_rep").Value) & "</cpt_rep>"
                p_sXMLReturn = p_sXMLReturn & "<mnt_rep>" & CDbl(rs.Fields("mnt_rep").Value) & "</mnt_rep>"
                p_sXMLReturn = p_sXMLReturn & "<mntdev_rep>" & CStr(rs.Fields("devise").Value) & "</mntdev_rep>"
            End If
            rs.Close()
            rs = Nothing

            p_sXMLReturn = p_sXMLReturn & "<details>"

            ' The detail query groups the same converted sums by issuing bank, source account and
            ' counterparty.
            sSQL = "select BANKEMET as bank,acct_from as cpte,"
            ' Transfer type 6 reports the payee column, every other type the payer. The same
            ' choice is repeated in the GROUP BY below, because the selected column must also be
            ' grouped.
            If Schema.m_VirType = 6 Then
                sSQL = sSQL & "paye as pay,"
            Else
                sSQL = sSQL & "payeur as pay,"
            End If
            sSQL = sSQL & "count(*) as vir_rep,sum(Case WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & Me.VT_TEMP & ".CURRENCY_AMOUNT = DEVISE_REF_WEB.DEVISE THEN " & Me.VT_TEMP & ".AMOUNT WHEN COURS_DEVISE_WEB.COURS IS NULL AND " & Me.VT_TEMP & ".CURRENCY_AMOUNT <> DEVISE_REF_WEB.DEVISE THEN 0 ELSE " & Me.VT_TEMP & ".AMOUNT / COURS_DEVISE_WEB.COURS END) as mnt_rep,DEVISE_REF_WEB.DEVISE from " & Me.VT_TEMP & " LEFT OUTER JOIN COURS_DEVISE_WEB ON COURS_DEVISE_WEB.DEVISE = CURRENCY_AMOUNT AND COURS_DEVISE_WEB.VPNAME = " & Me.VT_TEMP & ".VPNAME left outer join DEVISE_REF_WEB on DEVISE_REF_WEB.VPNAME = " & VT_TEMP() & ".VPNAME where STATUS=666 group by DEVISE_REF_WEB.DEVISE,"
            If Schema.m_VirType = 6 Then
                sSQL = sSQL & "paye,"
            Else
                sSQL = sSQL & "payeur,"
            End If
            sSQL = sSQL & "BANKEMET,acct_from"

            Cmd.CommandText = sSQL
            rs2 = Cmd.Execute
            While Not rs2.EOF
                ' Values go into single-quoted attributes, so each is escaped; a NULL field
                ' becomes an empty attribute.
                p_sXMLReturn = p_sXMLReturn & "<detail bank='" & _XmlAttr(rs2.Fields("bank").Value) & "' pay='" & _XmlAttr(rs2.Fields("pay").Value) & "' cpte='" & _XmlAttr(rs2.Fields("cpte").Value) & "'>"
                p_sXMLReturn = p_sXMLReturn & "<vir_rep>" & CInt(rs2.Fields("vir_rep").Value) & "</vir_rep>"
                p_sXMLReturn = p_sXMLReturn & "<mnt_rep>" & CDbl(rs2.Fields("mnt_rep").Value) & "</mnt_rep>"
                p_sXMLReturn = p_sXMLReturn & "<mntdev_rep>" & CStr(rs2.Fields("devise").Value) & "</mntdev_rep>"
                p_sXMLReturn = p_sXMLReturn & "</detail>"
                rs2.MoveNext()
            End While
            rs2.Close()
            rs2 = Nothing
            p_sXMLReturn = p_sXMLReturn & "</details>"

            ' Only in apply mode are statuses promoted and copied to VIR_TMP; simulation leaves
            ' the work table for the next reset.
            If p_bApply Then 'We are in mode apply schema
                ' Rows the schema dispatched, marked 666, become status 1.
                sSQL = "update " & Me.VT_TEMP & " set STATUS=1 where STATUS=666"
                Cmd.CommandText = sSQL
                Cmd.Execute()

                ' Rows still pending at 12 become 11, and _UpdateTables counts these to decide
                ' whether the batch can be closed.
                sSQL = "update " & Me.VT_TEMP & " set STATUS=11 where STATUS=12"
                Cmd.CommandText = sSQL
                Cmd.Execute()

                ' Writes the work table back to VIR_TMP and may close the batch when nothing is
                ' left at status 11.
                Call _UpdateTables(p_Connection, p_IDBATCH)
            End If
            p_sXMLReturn = p_sXMLReturn & "<date_endjob>" & System.DateTime.Now.ToString & "</date_endjob>"
            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            If Not rs Is Nothing Then
                rs = Nothing
            End If
        Catch ex As Exception
            Schema = Nothing
            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            If Not rs Is Nothing Then
                rs = Nothing
            End If
            p_sXMLReturn = p_sXMLReturn & "<error>" & "[ 21050 ]" & ex.Message & "</error>"
            p_sXMLReturn = p_sXMLReturn & "</schema>"
            Call RaiseComException("" & " [ 21050 ] " & ex.Message)
        End Try
        ' Reached after the Try completes normally; closes the element opened at the start of the
        ' method.
        Schema = Nothing
        p_sXMLReturn = p_sXMLReturn & "</schema>"
        _ApplySchema = True
    End Function

    'Create temp table VT_TEMP and fill it with the batch operations
    Public Function _CreateTempTables(ByRef p_Connection As Connection, ByVal p_IDBATCH As Integer) As Boolean
        Dim cmd As New Command
        Dim sSQL As String
        Dim sDB As String = ""
        Dim sCollation As String = ""
        ' Builds the work table for the current database type, then copies the batch's VIR_TMP
        ' rows into it with their stored statuses. Any failure, including the insert, is reported
        ' with code 21051.
        Try
            cmd.ActiveConnection = p_Connection

            ' Text columns of the #table take the current database's default collation, so
            ' comparisons with permanent-table columns such as VIR_TMP or the rate tables avoid
            ' collation conflicts with tempdb.
            If Dsn_FiType = SYNCHRO_TYPE.SQL_SERVER Then
                sDB = p_Connection.DefaultDatabase
                cmd.CommandText = "SELECT convert(varchar(100),DATABASEPROPERTYEX('" & sDB & "','collation' )) AS COLLATION"
                sCollation = cmd.Execute().Fields(0).Value.ToString()

                'Create a temporary table "#VT_TEMP"
                Try
                    ' Errors from CREATE TABLE and the indexes are swallowed by the inner Try.
                    ' When #VT_TEMP already exists on this connection, execution therefore
                    ' continues to the insert.
                    sSQL = "CREATE TABLE " & Me.VT_TEMP & " ( IDTRSVIR numeric(16) not null, IDBATCH numeric(16) null, VPNAME char(8) COLLATE " & sCollation & " null, STATUS smallint null, REPARTI smallint null, OP_DATE datetime null, VIR_TYPE smallint null, AMOUNT numeric(19,5) null, CURRENCY_AMOUNT char(3) COLLATE " & sCollation & " null, IDCAT NUMERIC(16) null, BANKEMET VARCHAR(8) COLLATE " & sCollation & " null, PAYEUR CHAR(8) COLLATE " & sCollation & " null, ACCT_FROM VARCHAR(50) COLLATE " & sCollation & " null, PAYE VARCHAR(35) COLLATE " & sCollation & " null, BENEF_NAME VARCHAR(35) COLLATE " & sCollation & " null )"

                    cmd.CommandText = sSQL
                    cmd.Execute()

                    ' The indexes follow the lookups used elsewhere: grouping by payer or payee
                    ' and account, the currency join, and the per-IDTRSVIR subqueries.
                    sSQL = "create index FT_VTT_PAYEUR_ACCT on " & Me.VT_TEMP & " (PAYEUR,ACCT_FROM)"
                    cmd.CommandText = sSQL
                    cmd.Execute()

                    sSQL = "create index FT_VTT_PAYE_ACCT on " & Me.VT_TEMP & " (PAYE,ACCT_FROM)"
                    cmd.CommandText = sSQL
                    cmd.Execute()

                    sSQL = "create index FT_VTT_CURRENCY on " & Me.VT_TEMP & " (VPNAME,CURRENCY_AMOUNT)"
                    cmd.CommandText = sSQL
                    cmd.Execute()

                    sSQL = "create index FT_VTT_IDTRSVIR_STATUS on " & Me.VT_TEMP & " (IDTRSVIR,STATUS)"
                    cmd.CommandText = sSQL
                    cmd.Execute()

                    sSQL = "create index FT_VTT_IDBATCH_IDTRSVIR on " & Me.VT_TEMP & " (IDBATCH,IDTRSVIR)"
                    cmd.CommandText = sSQL
                    cmd.Execute()
                Catch ex As Exception
                End Try
            End If
            'MySql db 
            If Dsn_FiType = SYNCHRO_TYPE.MY_SQL Then
                ' IF NOT EXISTS lets a second call on the same connection reuse the table instead
                ' of failing.
                sSQL = "CREATE TEMPORARY TABLE IF NOT EXISTS VT_TEMP" & _
                         " (IDTRSVIR BIGINT UNSIGNED not null," & _
                         "IDBATCH BIGINT UNSIGNED not null," & _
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
                         "BENEF_NAME VARCHAR(35) null" & _
                         ")"
                cmd.CommandText = sSQL
                cmd.Execute()

            End If

            'Fill temp table with operations

            sSQL = "insert into " & Me.VT_TEMP & " (IDTRSVIR,IDBATCH,VPNAME,STATUS,REPARTI,OP_DATE,VIR_TYPE,AMOUNT,CURRENCY_AMOUNT,IDCAT,BANKEMET,PAYEUR,ACCT_FROM,PAYE,BENEF_NAME) " & _
                   "SELECT IDTRSVIR,IDBATCH,VPNAME,STATUS,REPARTI,OP_DATE,VIR_TYPE,AMOUNT,CURRENCY_AMOUNT,IDCAT,BANKEMET,PAYEUR,ACCT_FROM,PAYE,BENEF_NAME " & _
                   " FROM VIR_TMP " & _
                   " WHERE IDBATCH=" & p_IDBATCH
            ' Rows keep their VIR_TMP STATUS, so statuses other than 12 are copied too and count
            ' in <vir>.
            cmd.CommandText = sSQL
            cmd.Execute()

        Catch ex As Exception
            If Not cmd Is Nothing Then
                cmd = Nothing
            End If
            Call RaiseComException("" & " [ 21051 ] " & ex.Message)
        End Try
        Return True
    End Function

    'Reinitialisation des tables temp
    Public Function _ReInitTempTables(ByRef p_Connection As Connection, ByRef p_IDBATCH As Integer) As Boolean
        ' Restores REPARTI to 0 and STATUS, ACCT_FROM and BANKEMET to their VIR_TMP values, which
        ' are the same four columns _UpdateTables copies back. This is the step that undoes one
        ' schema's effect before the next one runs.
        Dim cmd As New Command
        Dim sSQL As String
        Try
            cmd.ActiveConnection = p_Connection

            ' Correlated subqueries look up each work-table row's source row by IDTRSVIR. Only the
            ' STATUS lookup also filters on IDBATCH.
            sSQL = "update " & Me.VT_TEMP & " set REPARTI=0,STATUS=(select VIR_TMP.STATUS from VIR_TMP where VIR_TMP.IDTRSVIR=" & Me.VT_TEMP & ".IDTRSVIR and VIR_TMP.IDBATCH=" & p_IDBATCH & "),ACCT_FROM=(select VIR_TMP.ACCT_FROM from VIR_TMP where VIR_TMP.IDTRSVIR=" & Me.VT_TEMP & ".IDTRSVIR),BANKEMET=(select VIR_TMP.BANKEMET from VIR_TMP where VIR_TMP.IDTRSVIR=" & Me.VT_TEMP & ".IDTRSVIR) where IDBATCH=" & p_IDBATCH
            cmd.CommandText = sSQL
            cmd.Execute()
        Catch ex As Exception
            If Not cmd Is Nothing Then
                cmd = Nothing
            End If
            Call RaiseComException("" & " [ 21052 ] " & ex.Message)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Copies STATUS, REPARTI, ACCT_FROM and BANKEMET from the work table into VIR_TMP for the
    ''' batch, inside one transaction. When no row is left at status 11, it records status 0 for the
    ''' batch in STATUS_PAYBATCH and PAYBATCH.
    ''' </summary>
    Public Function _UpdateTables(ByRef p_Connection As Connection, ByVal p_IDBATCH As Integer) As Boolean
        Dim Cmd As New Command
        Dim sSQL As String
        Dim rs As Recordset = Nothing
        Dim nCountPB As Integer

        Try
            Cmd.ActiveConnection = p_Connection

            ' WaitOne returns False when TIMEOUT expires, and the update still proceeds in that
            ' case. bLocked records whether the semaphore was obtained, so Release is called only
            ' for an acquired slot.
            Dim bLocked As Boolean = g_Semaphore.WaitOne(TIMEOUT, False)
            Dim bInTrans As Boolean = False
            Try 'try for releasing mutext
                p_Connection.BeginTrans()
                bInTrans = True
                ' The MySQL branch runs one subquery per statement, because MySQL does not allow a
                ' TEMPORARY table to be referenced more than once in the same query. Other
                ' databases do all four columns in one UPDATE.
                If Dsn_FiType = SYNCHRO_TYPE.MY_SQL Then
                    sSQL = "update VIR_TMP set STATUS=(select " & Me.VT_TEMP & ".STATUS from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR) " & _
                           "WHERE VIR_TMP.IDBATCH=" & p_IDBATCH
                    Cmd.CommandText = sSQL
                    Cmd.Execute()

                    sSQL = "update VIR_TMP set REPARTI=(select " & Me.VT_TEMP & ".REPARTI from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR) " & _
                           "WHERE VIR_TMP.IDBATCH=" & p_IDBATCH
                    Cmd.CommandText = sSQL
                    Cmd.Execute()

                    sSQL = "update VIR_TMP set ACCT_FROM=(select " & Me.VT_TEMP & ".ACCT_FROM from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR) " & _
                           "WHERE VIR_TMP.IDBATCH=" & p_IDBATCH
                    Cmd.CommandText = sSQL
                    Cmd.Execute()

                    sSQL = "update VIR_TMP set BANKEMET=(select " & Me.VT_TEMP & ".BANKEMET from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR) " & _
                           "WHERE VIR_TMP.IDBATCH=" & p_IDBATCH
                    Cmd.CommandText = sSQL
                    Cmd.Execute()
                Else
                    sSQL = "update VIR_TMP set STATUS=(select " & Me.VT_TEMP & ".STATUS from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR), " & _
                       "REPARTI=(select " & Me.VT_TEMP & ".REPARTI from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR), " & _
                       " ACCT_FROM=(select " & Me.VT_TEMP & ".ACCT_FROM from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR), " & _
                       " BANKEMET=(select " & Me.VT_TEMP & ".BANKEMET from " & Me.VT_TEMP & " where " & Me.VT_TEMP & ".IDTRSVIR=VIR_TMP.IDTRSVIR) " & _
                       " WHERE VIR_TMP.IDBATCH=" & p_IDBATCH
                    Cmd.CommandText = sSQL
                    Cmd.Execute()

                End If
                ' check if nothing is left to pay, and then close the batch in STATUS_PAYBATCH and PAYBATCH
                sSQL = "select count(IDTRSVIR) as cnt from VIR_TMP where STATUS=11 and IDBATCH=" & p_IDBATCH
                Cmd.CommandText = sSQL
                rs = Cmd.Execute
                If Not rs.EOF Then
                    nCountPB = CInt(rs.Fields("cnt").Value)
                Else
                    nCountPB = 0
                End If
                rs.Close()
                rs = Nothing

                ' Zero pending rows closes the batch: a history row with status 0 stamped by the
                ' ODBC {fn now()} escape, then PAYBATCH set to 0. User names have quotes doubled
                ' so they stay inside their SQL literals.
                If nCountPB = 0 Then
                    sSQL = "insert into STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) " & _
                    "values (" & p_IDBATCH & ",0,{fn now()},'" & Replace(User_Name, "'", "''") & "','" & FullUser_Name.Replace("'", "''") & "')"

                    Cmd.CommandText = sSQL
                    Cmd.Execute()

                    sSQL = "update PAYBATCH set STATUS=0 where IDBATCH=" & p_IDBATCH

                    Cmd.CommandText = sSQL
                    Cmd.Execute()
                End If

                ' The commit comes before the semaphore release, so other holders of the semaphore
                ' never see this batch half written.
                p_Connection.CommitTrans()
                bInTrans = False

                If bLocked Then
                    g_Semaphore.Release()
                End If
            Catch ex As Exception
                ' Rollback is attempted only when BeginTrans succeeded; its own failure is ignored
                ' so the original message is the one raised.
                If bInTrans Then
                    Try
                        p_Connection.RollbackTrans()
                    Catch
                    End Try
                End If
                If bLocked Then
                    g_Semaphore.Release()
                End If
                Call RaiseComException(ex.Message)
            End Try


        Catch ex As Exception
            If Not Cmd Is Nothing Then
                Cmd = Nothing
            End If
            Call RaiseComException("" & " [ 21053 ] " & ex.Message)
        End Try
        Return True
    End Function

    'Empty the temp table VT_TEMP
    Public Function _DeleteTempTables(ByRef p_Connection As Connection) As Boolean
        ' Deletes the rows but keeps the table, so a later _CreateTempTables on the same
        ' connection finds it empty. The SQL Server #table itself ends with the connection.
        Dim cmd As New Command
        Dim sSQL As String
        Try
            cmd.ActiveConnection = p_Connection

            sSQL = "delete from " & Me.VT_TEMP
            cmd.CommandText = sSQL
            cmd.Execute()
        Catch ex As Exception
            If Not cmd Is Nothing Then
                cmd = Nothing
            End If
            Call RaiseComException("" & " [ 21054 ] " & ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Convert.ToString turns DBNull into an empty string, and SecurityElement.Escape replaces the
    ''' XML special characters with entities, for example "A&amp;B" becomes "A&amp;amp;B".
    ''' </summary>
    Private Function _XmlAttr(ByVal p_Value As Object) As String
        Return System.Security.SecurityElement.Escape(Convert.ToString(p_Value))
    End Function

End Class

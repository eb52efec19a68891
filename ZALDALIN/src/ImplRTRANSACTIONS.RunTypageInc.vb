Public Class ImplRTRANSACTIONS
    Inherits BASE

    Public Function ImplRunTypageInc() As String
        Dim oRs As ADODB.Recordset = New ADODB.Recordset
        Dim Request As New Text.StringBuilder("", 1024)
        Dim SQLCnx As ADODB.Connection = New ADODB.Connection
        Dim SQLCmd As ADODB.Command = New ADODB.Command
        Dim aRS As Array
        Dim i As Integer
        Dim ListIdTrsVir As New Text.StringBuilder("", 2048)
        Dim Profile As String = ""
        ' Keys are "reason-type" and values are the accepted flag values as a comma list.
        ' Hashtable.Add throws on a duplicate key, which would abort the whole run through the
        ' outer Catch, so each pair must appear only once.
        Dim htTypAgeInc As New Hashtable(200)
        Dim bDoUpdate As Boolean = False
        Dim iTransaction As Integer = 0

        ImplRunTypageInc = ""

        Try
            InitCommand(SQLCmd, True)
            ' This is set before Open so recordsets from this connection use client-side cursors.
            SQLCnx.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            'open a connection to the database
            SQLCnx.Open(Dsn_Fi)
            InitConnection(SQLCnx)
            SQLCmd.ActiveConnection = SQLCnx

            'Initialisation du hashtable htTypAgeInc

            'AC01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC01-20003", "0,1")

            'AC01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC01-20004", "0,1")

            'AC01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC01-20006", "0,1")

            'AC04-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC04-20003", "0,1")

            'AC04-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC04-20004", "0,1")

            'AC04-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC04-20006", "0,1")

            'AC06-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC06-20003", "0,1")

            'AC06-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC06-20004", "0,1")

            'AC06-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AC06-20006", "0,1")

            'AC13-20003 FacsimileSgntr = '1'
            htTypAgeInc.Add("AC13-20003", "1")

            'AC13-20004 FacsimileSgntr = '1'
            htTypAgeInc.Add("AC13-20004", "1")

            'AC13-20006 FacsimileSgntr = '1'
            htTypAgeInc.Add("AC13-20006", "1")

            'AG01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG01-20003", "0,1")

            'AG01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG01-20004", "0,1")

            'AG01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG01-20006", "0,1")

            'AG02-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG02-20003", "0,1")

            'AG02-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG02-20004", "0,1")

            'AG02-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AG02-20006", "0,1")

            'AM04-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM04-20003", "0,1")

            'AM04-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM04-20004", "0,1")

            'AM04-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM04-20006", "0,1")

            'AM05-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM05-20003", "0,1")

            'AM05-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM05-20004", "0,1")

            'AM05-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM05-20006", "0,1")

            'AM05-20005 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("AM05-20005", "0,1")

            'BE05-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("BE05-20003", "0,1")

            'BE05-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("BE05-20004", "0,1")

            'BE05-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("BE05-20006", "0,1")

            'FF01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("FF01-20003", "0,1")

            'FF01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("FF01-20004", "0,1")

            'FF05-20003 FacsimileSgntr = '0' 
            htTypAgeInc.Add("FF05-20003", "0")

            'FF05-20004 FacsimileSgntr = '0' 
            htTypAgeInc.Add("FF05-20004", "0")

            'MD01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MD01-20003", "0,1")

            'MD01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MD01-20004", "0,1")

            'MD01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MD01-20006", "0,1")

            'MD01-20007 FacsimileSgntr = '0' 
            htTypAgeInc.Add("MD01-20007", "0")

            'MD02-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MD02-20003", "0,1")

            'MD02-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MD02-20004", "0,1")

            'MD06-20007 FacsimileSgntr = '0' 
            htTypAgeInc.Add("MD06-20007", "0")

            'MD07-20003 FacsimileSgntr = '0' 
            htTypAgeInc.Add("MD07-20003", "0")

            'MD07-20004 FacsimileSgntr = '0' 
            htTypAgeInc.Add("MD07-20004", "0")

            'MS02-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS02-20003", "0,1")

            'MS02-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS02-20004", "0,1")

            'MS02-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS02-20006", "0,1")

            'MS02-20005 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS02-20005", "0,1")

            'MS03-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS03-20003", "0,1")

            'MS03-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS03-20004", "0,1")

            'MS03-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS03-20006", "0,1")

            'MS03-20005 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("MS03-20005", "0,1")

            'RC01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RC01-20003", "0,1")

            'RC01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RC01-20004", "0,1")

            'RC01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RC01-20006", "0,1")

            'RR01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR01-20003", "0,1")

            'RR01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR01-20004", "0,1")

            'RR01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR01-20006", "0,1")

            'RR02-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR02-20003", "0,1")

            'RR02-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR02-20004", "0,1")

            'RR02-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR02-20006", "0,1")

            'RR03-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR03-20003", "0,1")

            'RR03-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR03-20004", "0,1")

            'RR03-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR03-20006", "0,1")

            'RR04-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR04-20003", "0,1")

            'RR04-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR04-20004", "0,1")

            'RR04-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("RR04-20006", "0,1")

            'SL01-20003 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("SL01-20003", "0,1")

            'SL01-20004 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("SL01-20004", "0,1")

            'SL01-20006 => si SCHEMASDD = '0' alors CFONB = '1' else if '1' alors FacsimileSgntr = '1'
            htTypAgeInc.Add("SL01-20006", "0,1")

            Request.Append("SELECT VIR.IDTRSVIR,TYPAGEINC.PROFORMNAME,TYPAGEINC.TYPEINC,VIR.RTRN_MOTIFINC,VIR.IDMANDAT ")
            Request.Append("FROM VIR LEFT OUTER JOIN TYPAGEINC ON VIR.IDTRSVIR = TYPAGEINC.IDTRSVIR AND VIR.VPNAME = TYPAGEINC.VPNAME ")
            ' Only pending rejects at status 20000 are read. Updated rows take their reject type
            ' as status and leave this set. Listed rows stay at 20000 and are picked up again on
            ' the next run.
            Request.Append("WHERE(VIR.STATUS = 20000 And VIR.VIR_TYPE = 6)")
            SQLCmd.CommandText = Request.ToString
            ' The builder is shared by every statement, so it is emptied as soon as each
            ' CommandText is set.
            Request.Remove(0, Request.Length)


            ' execute all queries needed
            oRs = SQLCmd.Execute

            ' after each execute, we check if a recordset is built
            If Not oRs.EOF Then
                aRS = oRs.GetRows
                ' The recordset is closed here because oRs is reused for the SCHEMASDD lookup
                ' inside the loop.
                oRs.Close()
                oRs = Nothing

                ' GetRows returns the array as (field, row), so dimension 1 is the row count.
                ' Field indexes follow the SELECT order: 0 IDTRSVIR, 1 PROFORMNAME, 2 TYPEINC, 3
                ' RTRN_MOTIFINC, 4 IDMANDAT.
                For i = 0 To aRS.GetLength(1) - 1
                    Try
                        ' A null TYPEINC means the left join found no TYPAGEINC row. Such a row is
                        ' never updated and always ends up in the returned list.
                        If Not aRS.GetValue(2, i) Is System.DBNull.Value Then
                            If htTypAgeInc.ContainsKey(aRS.GetValue(3, i).ToString & "-" & aRS.GetValue(2, i).ToString) Then

                                Profile = GetValueProfilEx(Service_Name, Dsn_App, aRS.GetValue(1, i).ToString, "prformatregime", "")
                                ' Profile 790 needs a "0" in the allowed list and 791 needs a "1".
                                ' 792 checks the mandate's SCHEMASDD against the list. Any other
                                ' profile leaves bDoUpdate False, so the row is listed. Example:
                                ' "AC13-20003" holds "1", so it passes under 791 and is listed
                                ' under 790.
                                If String.Compare(Profile, "790") = 0 Then
                                    If htTypAgeInc(aRS.GetValue(3, i).ToString & "-" & aRS.GetValue(2, i).ToString).ToString.Contains("0") Then
                                        bDoUpdate = True
                                    End If
                                ElseIf String.Compare(Profile, "791") = 0 Then
                                    If htTypAgeInc(aRS.GetValue(3, i).ToString & "-" & aRS.GetValue(2, i).ToString).ToString.Contains("1") Then
                                        bDoUpdate = True
                                    End If
                                ElseIf String.Compare(Profile, "792") = 0 Then
                                    'Recherche du SCHEMASDD
                                    Request.Append("SELECT SCHEMASDD FROM MDTMASTER WHERE IDMANDAT IN (SELECT IDMANDATORI FROM MANDAT WHERE IDMANDAT =")
                                    Request.Append(aRS.GetValue(4, i).ToString)
                                    Request.Append(")")
                                    SQLCmd.CommandText = Request.ToString
                                    Request.Remove(0, Request.Length)
                                    ' execute all queries needed
                                    oRs = SQLCmd.Execute

                                    ' The match is a substring test on the list, so "0,1" accepts
                                    ' SCHEMASDD 0 or 1 and "1" accepts only 1. When no mandate row
                                    ' is found, EOF stops the check and the row is listed.
                                    If Not oRs.EOF AndAlso oRs.Fields("SCHEMASDD").Value.ToString <> "" AndAlso htTypAgeInc(aRS.GetValue(3, i).ToString & "-" & aRS.GetValue(2, i).ToString).ToString.Contains(oRs.Fields("SCHEMASDD").Value.ToString) Then
                                        bDoUpdate = True
                                    End If

                                    oRs.Close()
                                    oRs = Nothing
                                End If
                            Else
                                ' A reason-type pair absent from the table is accepted with no
                                ' profile check. So is a null reason, since DBNull becomes an
                                ' empty string and a key such as "-20003" is never in the table.
                                ' Only the listed pairs are restricted.
                                bDoUpdate = True
                            End If
                        End If
                        If bDoUpdate Then
                            ' transaction begin
                            iTransaction = SQLCnx.BeginTrans

                            Request.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (") 'IMPL46
                            Request.Append(aRS.GetValue(0, i))
                            Request.Append(",")
                            Request.Append(aRS.GetValue(2, i))
                            Request.Append(",{fn now()},'")
                            ' Single quotes are doubled because the names are spliced into SQL
                            ' string literals. The N prefix keeps the full name as Unicode.
                            Request.Append(Replace(User_Name, "'", "''"))
                            Request.Append("',N'")
                            Request.Append(FullUser_Name.Replace("'", "''"))
                            Request.Append("')")
                            SQLCmd.CommandText = Request.ToString
                            Request.Remove(0, Request.Length)

                            ' execute request
                            SQLCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            Request.Append("UPDATE VIR SET STATUS = ")
                            ' The new status is the reject type value itself, e.g. 20003.
                            Request.Append(aRS.GetValue(2, i))
                            Request.Append(", STATUS_VUNAME = '")
                            Request.Append(Replace(User_Name, "'", "''"))
                            Request.Append("',STATUS_FULLVUNAME = N'")
                            Request.Append(FullUser_Name.Replace("'", "''"))
                            Request.Append("' WHERE IDTRSVIR = ")
                            Request.Append(aRS.GetValue(0, i))

                            SQLCmd.CommandText = Request.ToString
                            Request.Remove(0, Request.Length)

                            SQLCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                            ' commit transaction
                            SQLCnx.CommitTrans()
                        Else
                            ' Ids are joined by "-" with no leading or trailing dash, e.g.
                            ' "101-205-310". An empty result means no row was pending, or every
                            ' row was updated or failed.
                            If ListIdTrsVir.Length = 0 Then
                                ListIdTrsVir.Append(aRS.GetValue(0, i))
                            Else
                                ListIdTrsVir.Append("-")
                                ListIdTrsVir.Append(aRS.GetValue(0, i))
                            End If
                        End If
                    Catch e As Exception
                        'rollback if we are in a transaction
                        If iTransaction Then SQLCnx.RollbackTrans()

                        Call WriteEventLog("PAYMENT", e.Message, 2)
                    End Try
                    ' Both flags are reset after every row, including one that threw. The next row
                    ' therefore neither inherits an approval nor tries to roll back a transaction
                    ' it never opened.
                    bDoUpdate = False
                    iTransaction = 0
                Next
            Else
                oRs = Nothing
            End If

            SQLCmd = Nothing

            'close the connection
            SQLCnx.Close()

            'free object reference
            SQLCnx = Nothing

            ImplRunTypageInc = ListIdTrsVir.ToString

            ' Exit Function skips the Catch, but the Finally block still runs.
            Exit Function
        Catch e As Exception
            ' free all allocated resources
            Call FreeDbContext(oRs, SQLCmd, SQLCnx, iTransaction)

            ' Only the first raised error carries the stack trace, inside an HTML comment. While
            ' the flag stays set, later errors carry just the code and message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[30518]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                Call RaiseComException("[30518]" & e.Message)
            End If
        Finally
            Request = Nothing
            ListIdTrsVir = Nothing
            htTypAgeInc = Nothing
            Profile = Nothing
        End Try
    End Function
End Class

' Creates the UNI model and migrates data from the SYS schema into the UNI schema for one product,
' using a single ADODB connection. ImplRunMigrData first runs the model script through
' m_InitUnipayModel. It then runs the product's data script through m_InitUnipayData and calls
' m_UpdateUnipayModel, giving each of these two its own transaction. Next it reads the mapping
' tables, writes one insert procedure per eligible SYS table into a temporary script, and replays
' that script one batch at a time, splitting at each GO line. For some product names it then fills
' the domain and device tables from a registry value, and every method reports failures through
' RaiseComException with a numeric code prefix.
Imports ADODB
Imports DTSCOMMONPAY
Imports System.Xml.XPath
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32

Imports DTSSYNCDATA
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class ImplAPRUN
    Inherits BASE
#Region "TOOLS"
    ''' <summary>
    ''' p_strFilePath must end with a path separator because each file name is appended to it
    ''' directly. For example, "C:\mig\" with product "P" opens "C:\mig\insteadofmap[P].xml" here,
    ''' and the helpers open "C:\mig\xrtsolutionmodel.sql" and "C:\mig\xrtsolutiondata[P].sql".
    ''' </summary>
    Public Sub ImplRunMigrData(ByVal p_strProductName As String, _
                                ByVal p_strSysSchema As String, _
                                ByVal p_strSysGrantUser As String, _
                                ByVal p_strUniSchema As String, _
                                ByVal p_strUniGrantUser As String, _
                                ByVal p_strFilePath As String)

        Dim oConnSys As New ADODB.Connection
        Dim oCmd As New ADODB.Command
        ' Holds the value returned by BeginTrans and is set back to 0 after each commit, so the
        ' catch block hands FreeDbContext zero whenever no transaction is pending.
        Dim nTransID As Int32 = 0
        ' Every statement in this method is built in this one buffer. Each use ends with Remove(0,
        ' Length), so the buffer is empty before the next statement and before the script replay
        ' starts collecting lines.
        Dim strQuery As New Text.StringBuilder("", 512)
        Dim oRs As ADODB.Recordset = Nothing
        Dim strCmd As String = ""
        Dim strRunFileName As String = ""
        Dim fs As System.IO.FileStream = Nothing
        Dim rtReader As StreamReader = Nothing
        Dim rtWriter As StreamWriter = Nothing

        Dim oArr As System.Array
        Dim j As Integer
        Dim oSQLServer As DTSSYNCDATA.SqlServer = Nothing
        Dim oOracle As DTSSYNCDATA.Oracle = Nothing
        ' Set to True when a SYS table that has a parent also has children of its own; that table
        ' then gets no procedure.
        Dim bContinue As Boolean = False
        Dim oXPdSchema As XPathNavigator = Nothing

        Try
            InitCommand(oCmd, True)

            oConnSys.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oConnSys.Open(Dsn_Fi)
            InitConnection(oConnSys)
            oCmd.ActiveConnection = oConnSys

            ' This navigator is read only by the SQL Server branch, and only for rows whose nature
            ' names a replacement template in column 5.
            Dim tDoc As New XPathDocument(p_strFilePath & "insteadofmap" & "[" & p_strProductName & "]" & ".xml")
            oXPdSchema = tDoc.CreateNavigator()

            ' Runs before the first BeginTrans, so the model script is part of neither transaction
            ' below.
            m_InitUnipayModel(oCmd, p_strSysSchema, p_strUniSchema, p_strFilePath)

            ' The data load and the model update commit separately. If m_UpdateUnipayModel fails,
            ' the data load that was already committed stays in place.
            nTransID = oConnSys.BeginTrans
            m_InitUnipayData(p_strProductName, oCmd, p_strSysSchema, p_strUniSchema, p_strFilePath)
            oConnSys.CommitTrans()
            nTransID = 0

            nTransID = oConnSys.BeginTrans
            m_UpdateUnipayModel(oCmd, p_strSysSchema, p_strUniSchema)
            oConnSys.CommitTrans()
            nTransID = 0




            ' The file is opened with FileMode.Open, so Get_TempFileName must already have created
            ' it. FileShare.None blocks any other open while the script is being written.
            strRunFileName = Get_TempFileName(System.IO.Path.GetTempPath, "migrdata", "sql")
            fs = System.IO.File.Open(strRunFileName, System.IO.FileMode.Open, System.IO.FileAccess.Write, System.IO.FileShare.None)
            rtWriter = New System.IO.StreamWriter(fs)

            ' A Dsn_FiType of 2 selects the Oracle writer; any other value selects the SQL Server
            ' writer.
            If Dsn_FiType = 2 Then
                oOracle = New DTSSYNCDATA.Oracle
            Else
                oSQLServer = New DTSSYNCDATA.SqlServer
            End If

            If Dsn_FiType <> 2 Then
                ' Takes the database part before the first dot, for example "PAYDB.dbo" gives "USE
                ' PAYDB". If the schema has no dot, IndexOf returns -1 and Substring throws.
                rtWriter.WriteLine("USE " + p_strSysSchema.Substring(0, p_strSysSchema.IndexOf(".")))
                rtWriter.WriteLine("GO")
            End If

            ' Lists the SYS tables whose nature is flagged for migration, in MIGRSYSTOUNIORDER
            ' order, so procedures are written and later created in that order. Columns 0 to 5 are
            ' read below by index.
            strQuery.Append("SELECT UP_TCO_SYS_TAB.IDSTAB,UP_TCO_SYS_TAB.NAME,UP_TCO_SYS_TAB.IDNAT,UP_TCO_SYS_TAB.CHILDOF,UP_TCO_SYS_TAB.ALIAS,UP_TCO_NAT.MIGRSYSTOUNI_INSTEADOFMAP " _
            & "FROM UP_TCO_SYS_TAB, UP_TCO_NAT WHERE UP_TCO_SYS_TAB.IDNAT = UP_TCO_NAT.IDNAT AND UP_TCO_NAT.MIGRSYSTOUNI = 1 " _
            & "ORDER BY UP_TCO_NAT.MIGRSYSTOUNIORDER ASC")
            oCmd.CommandText = strQuery.ToString
            strQuery.Remove(0, strQuery.Length)
            oRs = oCmd.Execute
            If Not oRs.EOF Then
                ' GetRows returns a two-dimensional array indexed as (field, row), so GetLength(1)
                ' is the row count and GetValue(0, j) is the IDSTAB of row j.
                oArr = oRs.GetRows
                oRs.Close()
                oRs = Nothing

                For j = 0 To oArr.GetLength(1) - 1
                    ' Tables with no parent always get a procedure. A child table gets one only
                    ' when no other SYS table names it as CHILDOF, so only the leaves of a parent
                    ' chain are migrated.
                    Dim nStabParent As Object = oArr.GetValue(3, j)
                    bContinue = False
                    If nStabParent IsNot DBNull.Value Then
                        bContinue = False
                        strQuery.Append("SELECT IDSTAB FROM UP_TCO_SYS_TAB WHERE CHILDOF =")
                        strQuery.Append(oArr.GetValue(0, j).ToString)
                        oCmd.CommandText = strQuery.ToString
                        strQuery.Remove(0, strQuery.Length)
                        oRs = oCmd.Execute
                        If Not oRs.EOF Then
                            bContinue = True
                        End If
                        oRs.Close()
                        oRs = Nothing

                        If bContinue = True Then Continue For

                    End If

                    ' The first half of the UNION returns each UNI element mapped from an element
                    ' of this SYS table, paired with its SYS source. The second half returns the
                    ' remaining elements of the same UNI tables that have no such mapping, with
                    ' NULL source columns. Rows are ordered by UNI parent and then by UNI table
                    ' name.
                    strQuery.Append(" select UP_TCO_UNI_TAB.NAME,UP_TCO_UNI_TAB.CHILDOF,UP_TCO_UNI_TAB.FORMULITE,UP_TCO_UNI_TAB.WINSERTED,ELMTAB.ELM_INSERTED_IDTAB,ELMTAB.ELM_INSERTED,ELMTAB.ELM_INSERTED_NAT,ELMTAB.ELM_INSERTED_LNG,ELMTAB.ELM_TO_INSERT,ELMTAB.ELM_TO_INSERT_LNG,ELMTAB.ELM_TO_INSERT_PK,ELMTAB.ELM_TO_INSERT_CANINSERT,ELMTAB.ELMRULES from UP_TCO_UNI_TAB, ")
                    strQuery.Append("(select UP_TCO_SYS_ELM.IDSTAB AS ELM_INSERTED_IDTAB, UP_TCO_SYS_ELM.LNG AS ELM_INSERTED_LNG,UP_TCO_SYS_ELM.NATURE AS ELM_INSERTED_NAT,UP_TCO_SYS_ELM.NAME AS ELM_INSERTED, UP_TCO_UNI_ELM.NAME AS ELM_TO_INSERT,UP_TCO_UNI_ELM.LNG AS ELM_TO_INSERT_LNG,UP_TCO_UNI_ELM.USETOPK AS ELM_TO_INSERT_PK,UP_TCO_UNI_ELM.CANINSERT AS ELM_TO_INSERT_CANINSERT, UP_TCO_UNI_ELM.FORMULE AS ELMRULES, UP_TCO_UNI_ELM.IDUTAB  from UP_TCO_SYS_ELM,UP_TCO_MAP,UP_TCO_UNI_ELM where UP_TCO_SYS_ELM.IDSTAB = ")
                    strQuery.Append(oArr.GetValue(0, j).ToString)
                    strQuery.Append(" AND UP_TCO_SYS_ELM.IDSELM =UP_TCO_MAP.IDSELM AND UP_TCO_UNI_ELM.IDUELM = UP_TCO_MAP.IDUELM) ELMTAB ")
                    strQuery.Append("where ELMTAB.IDUTAB = UP_TCO_UNI_TAB.IDUTAB ")

                    strQuery.Append(" UNION ")

                    strQuery.Append(" select UP_TCO_UNI_TAB.NAME,UP_TCO_UNI_TAB.CHILDOF,UP_TCO_UNI_TAB.FORMULITE,UP_TCO_UNI_TAB.WINSERTED,NULL,NULL,NULL,NULL,UP_TCO_UNI_ELM.NAME AS ELM_TO_INSERT,UP_TCO_UNI_ELM.LNG AS ELM_TO_INSERT_LNG,UP_TCO_UNI_ELM.USETOPK AS ELM_TO_INSERT_PK,UP_TCO_UNI_ELM.CANINSERT AS ELM_TO_INSERT_CANINSERT,UP_TCO_UNI_ELM.FORMULE AS ELMRULES from UP_TCO_UNI_ELM,UP_TCO_UNI_TAB WHERE UP_TCO_UNI_TAB.IDUTAB = UP_TCO_UNI_ELM.IDUTAB AND UP_TCO_UNI_TAB.IDUTAB IN (select UP_TCO_UNI_ELM.IDUTAB from UP_TCO_SYS_ELM,UP_TCO_MAP,UP_TCO_UNI_ELM where UP_TCO_SYS_ELM.IDSTAB = ")
                    strQuery.Append(oArr.GetValue(0, j).ToString)
                    strQuery.Append(" AND UP_TCO_SYS_ELM.IDSELM =UP_TCO_MAP.IDSELM AND UP_TCO_UNI_ELM.IDUELM = UP_TCO_MAP.IDUELM ")
                    strQuery.Append(" GROUP BY UP_TCO_UNI_ELM.IDUTAB) AND UP_TCO_UNI_ELM.IDUELM NOT IN (select UP_TCO_UNI_ELM.IDUELM from UP_TCO_SYS_ELM,UP_TCO_MAP,UP_TCO_UNI_ELM where UP_TCO_SYS_ELM.IDSTAB = ")
                    strQuery.Append(oArr.GetValue(0, j).ToString)
                    strQuery.Append(" AND UP_TCO_SYS_ELM.IDSELM =UP_TCO_MAP.IDSELM AND UP_TCO_UNI_ELM.IDUELM = UP_TCO_MAP.IDUELM) ")

                    strQuery.Append(" order by UP_TCO_UNI_TAB.CHILDOF ASC, UP_TCO_UNI_TAB.NAME ASC ")

                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oRs = oCmd.Execute

                    ' bContinue is always False at this point, because a True value has already
                    ' left the iteration through Continue For.
                    If Dsn_FiType = 2 Then
                        If bContinue = False Then
                            ' The Oracle branch always builds the procedure body from the mapping
                            ' recordset, using the table name (column 1) and alias (column 4).
                            oOracle.ProcHeader(oArr.GetValue(1, j).ToString, "INSERT", rtWriter, "0x01010102", oArr.GetValue(4, j).ToString)
                            oOracle.ProcBodyMigr(oArr.GetValue(1, j).ToString, oRs, rtWriter, p_strUniSchema, p_strUniSchema)
                            oOracle.ProcFooter(rtWriter, oArr.GetValue(4, j).ToString, p_strSysGrantUser)
                        End If
                    Else
                        If bContinue = False Then
                            oSQLServer.ProcHeader(oArr.GetValue(1, j).ToString, "INSERT", rtWriter, "0x01010102", oArr.GetValue(4, j).ToString)
                            ' A NULL in column 5 converts to an empty string through ToString.
                            ' When the column holds a name, the body comes from the trt node with
                            ' that n attribute in the XML file instead of from the recordset.
                            If Not String.IsNullOrEmpty(oArr.GetValue(5, j).ToString) Then oSQLServer.ProcBodyMigr("/lsttrt/sqlserver/migrsystouni/trt[@n=""" & oArr.GetValue(5, j).ToString & """]", oXPdSchema, rtWriter, p_strUniSchema) Else oSQLServer.ProcBodyMigr(oArr.GetValue(1, j).ToString, oRs, rtWriter, p_strUniSchema, p_strUniSchema)
                            oSQLServer.ProcFooter(rtWriter, oArr.GetValue(4, j).ToString, p_strSysGrantUser)
                        End If
                    End If

                Next
            End If


            ' The writer and the stream must be closed before the file is reopened for reading;
            ' otherwise the text may not be flushed and FileShare.None would refuse the second
            ' open.
            rtWriter.Close()
            rtWriter.Dispose()
            rtWriter = Nothing
            fs.Close()
            fs.Dispose()
            fs = Nothing


            ' Replays the script in batches. Lines are collected until a line that reads GO,
            ' ignoring case and trailing spaces, and the collected text is then executed as one
            ' command. Text after the last GO line is never sent.
            If System.IO.File.Exists(strRunFileName) Then
                fs = System.IO.File.Open(strRunFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
                rtReader = New StreamReader(fs)
                While rtReader.Peek >= 0
                    strCmd = rtReader.ReadLine.TrimEnd()
                    If String.Compare(strCmd, "GO", True) = 0 Then
                        oCmd.CommandText = strQuery.ToString
                        strQuery.Remove(0, strQuery.Length)
                        oCmd.Execute(, , CommandTypeEnum.adCmdText)
                    Else
                        strQuery.Append(strCmd)
                        strQuery.Append(Environment.NewLine)
                    End If
                End While
                rtReader.Close()
                rtReader.Dispose()
                rtReader = Nothing
                fs.Close()
                fs.Dispose()
                fs = Nothing
                ' In debug mode the generated script is left in the temp folder so it can be
                ' inspected.
                If Debug = False Then
                    System.IO.File.Delete(strRunFileName)
                End If
            End If


            ' The first connection is closed here, and the product-specific step below opens a
            ' fresh one.
            oCmd = Nothing
            oConnSys.Close()
            oConnSys = Nothing


            ' Runs only when the product name contains this marker. The statements below run
            ' without a transaction.
            If p_strProductName.Contains("SBECOM") Then
                oConnSys = New ADODB.Connection
                oCmd = New ADODB.Command
                InitCommand(oCmd, True)

                oConnSys.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                oConnSys.Open(Dsn_Fi)
                InitConnection(oConnSys)
                oCmd.ActiveConnection = oConnSys

                Dim sDomain As String = ""
                Dim oRegKeyDomain As RegistryKey
                ' If the key or the DOMAINE value is missing, sDomain stays empty and the whole
                ' domain and device step is skipped.
                oRegKeyDomain = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\BCP\Setting")
                If Not oRegKeyDomain Is Nothing Then
                    sDomain = oRegKeyDomain.GetValue("DOMAINE", "").ToString
                    oRegKeyDomain.Close()
                End If

                If Not String.IsNullOrEmpty(sDomain) Then
                    ' Quotes are doubled for SQL literals, so a domain ab'c is written as 'ab''c'.
                    Dim sDomainSql As String = sDomain.Replace("'", "''")
                    strQuery.Append("SELECT COUNT(*) AS CNT FROM DIS_DOMAIN WHERE DOMAIN = '" & sDomainSql & "'")
                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oRs = oCmd.Execute
                    ' COUNT(*) always returns exactly one row, so the field can be read without an
                    ' EOF check.
                    Dim nCntDomain As Int64 = oRs.Fields("CNT").Value
                    oRs.Close()
                    oRs = Nothing
                    If nCntDomain = 0 Then
                        strQuery.Append("INSERT INTO DIS_DOMAIN (DOMAIN) VALUES ('" & sDomainSql & "')")
                        oCmd.CommandText = strQuery.ToString
                        strQuery.Remove(0, strQuery.Length)
                        oCmd.Execute()
                    End If
                    ' Removes every device row, whatever its domain, before the lists are rebuilt
                    ' from VPS_LIAISON.
                    strQuery.Append("DELETE FROM DIS_DEVICE")
                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oCmd.Execute()

                    ' Adds one category 1 row for each distinct network type and name, with
                    ' protocol -1.
                    strQuery.Append("SELECT TYPENETPR,DEV_NTW_NAME_PR FROM VPS_LIAISON WHERE DEV_NTW_NAME_PR IS NOT NULL GROUP BY TYPENETPR,DEV_NTW_NAME_PR")
                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oRs = oCmd.Execute
                    While Not oRs.EOF
                        strQuery.Append("INSERT INTO DIS_DEVICE (DOMAIN,CATEGORIE,PROTOCOLE,DISPOSITIF,TYPE) VALUES ('" & sDomainSql & "',1,-1,'" & oRs.Fields("DEV_NTW_NAME_PR").Value.ToString.Replace("'", "''") & "'," & oRs.Fields("TYPENETPR").Value.ToString & ")")
                        oCmd.CommandText = strQuery.ToString
                        strQuery.Remove(0, strQuery.Length)
                        oCmd.Execute()
                        oRs.MoveNext()
                    End While
                    oRs.Close()
                    oRs = Nothing

                    ' Adds one category 4 row for each distinct protocol code and name, using the
                    ' protocol code for both PROTOCOLE and TYPE.
                    strQuery.Append("SELECT CODPROTOCOLE,DEV_PTC_NAME_PR FROM VPS_LIAISON GROUP BY CODPROTOCOLE,DEV_PTC_NAME_PR")
                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oRs = oCmd.Execute
                    While Not oRs.EOF
                        strQuery.Append("INSERT INTO DIS_DEVICE (DOMAIN,CATEGORIE,PROTOCOLE,DISPOSITIF,TYPE) VALUES ('" & sDomainSql & "',4," & oRs.Fields("CODPROTOCOLE").Value.ToString & ",'" & oRs.Fields("DEV_PTC_NAME_PR").Value.ToString.Replace("'", "''") & "'," & oRs.Fields("CODPROTOCOLE").Value.ToString & ")")
                        oCmd.CommandText = strQuery.ToString
                        strQuery.Remove(0, strQuery.Length)
                        oCmd.Execute()
                        oRs.MoveNext()
                    End While
                    oRs.Close()
                    oRs = Nothing

                    ' Assigns the domain to every VPS_LIAISON row, since the statement has no
                    ' WHERE clause.
                    strQuery.Append("UPDATE VPS_LIAISON SET DOMAINEPR = '" & sDomainSql & "'")
                    oCmd.CommandText = strQuery.ToString
                    strQuery.Remove(0, strQuery.Length)
                    oCmd.Execute()

                End If

                oCmd = Nothing

                oConnSys.Close()
                oConnSys = Nothing
            End If


        Catch ex As Exception
            ' Receives whichever recordset, command, connection and transaction value are current
            ' when the failure occurs.
            FreeDbContext(oRs, oCmd, oConnSys, nTransID)
            ' Only the first failure reported through this object carries the stack trace, wrapped
            ' in an HTML comment; later failures send only the code and the message.
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[" & 12017 & "]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[" & 12017 & "]" & ex.Message)
            End If
        Finally
            strQuery = Nothing
            strCmd = Nothing
            strRunFileName = Nothing
            oXPdSchema = Nothing
            ' These objects are still set only when an exception left a file open; the normal path
            ' has already closed them and set them to Nothing.
            If Not rtWriter Is Nothing Then
                rtWriter.Dispose()
                rtWriter = Nothing
            End If
            If Not rtReader Is Nothing Then
                rtReader.Dispose()
                rtReader = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Dispose()
                fs = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Reads the model script, removes its GO lines, and sends the whole file as a single command
    ''' on the caller's connection. The caller runs it before opening any transaction.
    ''' </summary>
    Private Sub m_InitUnipayModel(ByRef p_oCmd As ADODB.Command, p_strSysSchema As String, p_strUniSchema As String, p_strFilePath As String)
        Dim strBuff As New Text.StringBuilder("", 512)
        Dim strLine As String = ""
        Dim fs As System.IO.FileStream = Nothing
        Dim rtReader As StreamReader = Nothing

        Try

            fs = System.IO.File.Open(p_strFilePath & "xrtsolutionmodel.sql", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            rtReader = New StreamReader(fs)
            While rtReader.Peek >= 0
                strLine = rtReader.ReadLine.TrimEnd()
                ' Because every GO line is dropped, the file becomes one batch, so the server must
                ' accept all of its statements together.
                If String.Compare(strLine, "GO", True) <> 0 Then
                    strBuff.Append(strLine)
                    strBuff.Append(Environment.NewLine)
                End If
            End While
            rtReader.Close()
            rtReader.Dispose()
            rtReader = Nothing
            fs.Close()
            fs.Dispose()
            fs = Nothing

            p_oCmd.CommandText = strBuff.ToString
            strBuff.Remove(0, strBuff.Length)
            ' adExecuteNoRecords tells ADO not to build a recordset for this batch.
            p_oCmd.Execute(, , CommandTypeEnum.adCmdText + ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[" & 12018 & "]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[" & 12018 & "]" & ex.Message)
            End If
        Finally
            strBuff = Nothing
            strLine = Nothing
            If Not rtReader Is Nothing Then
                rtReader.Dispose()
                rtReader = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Dispose()
                fs = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works like m_InitUnipayModel but reads the product-specific data file and fills in schema
    ''' placeholders. The caller runs it inside the first transaction.
    ''' </summary>
    Private Sub m_InitUnipayData(p_strProductName As String, ByRef p_oCmd As ADODB.Command, p_strSysSchema As String, p_strUniSchema As String, p_strFilePath As String)
        Dim strBuff As New Text.StringBuilder("", 512)
        Dim strLine As String = ""
        Dim fs As System.IO.FileStream = Nothing
        Dim rtReader As StreamReader = Nothing

        Try

            fs = System.IO.File.Open(p_strFilePath & "xrtsolutiondata" & "[" & p_strProductName & "]" & ".sql", System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            rtReader = New StreamReader(fs)
            While rtReader.Peek >= 0
                strLine = rtReader.ReadLine.TrimEnd()
                If String.Compare(strLine, "GO", True) <> 0 Then
                    ' Placeholders are replaced on each line, for example "INSERT INTO
                    ' $UNI_SCHEMA$.T" with "DB.dbo" becomes "INSERT INTO DB.dbo.T". A placeholder
                    ' split across two lines is not replaced.
                    strLine = strLine.Replace("$SYS_SCHEMA$", p_strSysSchema)
                    strLine = strLine.Replace("$UNI_SCHEMA$", p_strUniSchema)
                    strBuff.Append(strLine)
                    strBuff.Append(Environment.NewLine)
                End If
            End While
            rtReader.Close()
            rtReader.Dispose()
            rtReader = Nothing
            fs.Close()
            fs.Dispose()
            fs = Nothing

            p_oCmd.CommandText = strBuff.ToString
            strBuff.Remove(0, strBuff.Length)
            p_oCmd.Execute(, , CommandTypeEnum.adCmdText + ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            ' Uses the same first-error stack trace rule as the other methods, with code 12019.
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[" & 12019 & "]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[" & 12019 & "]" & ex.Message)
            End If
        Finally
            strBuff = Nothing
            strLine = Nothing
            If Not rtReader Is Nothing Then
                rtReader.Dispose()
                rtReader = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Dispose()
                fs = Nothing
            End If
        End Try

    End Sub
#End Region


End Class

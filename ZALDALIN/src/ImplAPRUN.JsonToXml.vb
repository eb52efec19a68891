' Converts a JSON file to XML and maintains extra database columns and triggers, as a class built
' on BASE that relies on its members Dsn_Fi, Dsn_FiType, WriteStackTrace and RaiseComException.
' The two private schema routines read their work lists from the metadata tables UP_TCO_SYS_PK and
' UP_TCO_UNI_PK, then send one SQL batch at a time through the caller's ADODB.Command.
' m_UpdateUnipayModel adds a UP_<FIELDNAME> column and an AFTER INSERT trigger named UP_<table>_PK
' to each listed table, and m_CleanUnipayModel drops that trigger and then the column.
' ImplRunJsonToXml opens a connection from Dsn_Fi, runs the JSONPYSXA_TO_XMLPYDTS work of a
' CFFmtRun engine on the JSON file, and returns the path of an XML file written to the temp
' folder. Every routine turns errors into RaiseComException messages with its own code, 12024,
' 12025 or 12026, and shares the WriteStackTrace flag.
Imports Microsoft.VisualBasic
Imports System

Public Class ImplAPRUN
    Inherits BASE

    ''' <summary>
    ''' Uses one metadata row per column. GetRows indexes the array by (field, record), so
    ''' rows.GetValue(c, i) is column c of record i: 0 table, 1 field, 2 NATURE type, 3 LNG, 4 key
    ''' column, 5 key type, 6 key length. For example, the row (TCO_DRN_CSTMR, TCO_CSTMR_ID,
    ''' NUMERIC, "10,0", CSTMR_ID, NUMERIC, "10,0") gives column UP_TCO_CSTMR_ID NUMERIC(10,0) and
    ''' the trigger shown in the sample further down.
    ''' </summary>
    Private Sub m_UpdateUnipayModel(ByRef p_oCmd As ADODB.Command, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)

        ' One builder is reused for every statement. Each statement is copied into CommandText and
        ' the builder is emptied with Remove(0, Length) straight away, so the next statement never
        ' starts with leftover SQL.
        Dim sbSql As New System.Text.StringBuilder("", 512)
        Dim rows As Array
        Dim iElement As Integer
        Dim rs As ADODB.Recordset = Nothing

        Try

            ' Read from UP_TCO_SYS_PK, we save a nested loope from doing select on the database for each field
            sbSql.Append("SELECT STABNAME,FIELDNAME,NATURE,LNG,PKNAME,PKNATURE,PKLNG FROM UP_TCO_SYS_PK")
            p_oCmd.CommandText = sbSql.ToString
            sbSql.Remove(0, sbSql.Length)

            rs = p_oCmd.Execute
            ' GetRows is called only when the metadata query returned at least one record, so an
            ' empty table just skips this section.
            If Not rs.EOF Then
                ' The loop works only from the array, so the recordset can be closed before the
                ' same command runs the DDL statements.
                rows = rs.GetRows
                'Dispose of the recorset
                rs.Close()

                rs = Nothing

                ' GetLength(1) is the record count, because records are the second dimension of
                ' the GetRows array.
                For iElement = 0 To rows.GetLength(1) - 1
                    ' The check runs for each row, so when Dsn_FiType is 2 the metadata is still
                    ' read but no statement is sent.
                    If Dsn_FiType <> 2 Then
                        ' The syscolumns guard makes reruns harmless: a table that already has
                        ' UP_<FIELDNAME> is skipped. The column is always written with a
                        ' parenthesised length, so NATURE VARCHAR with LNG 20 gives "ADD UP_F
                        ' VARCHAR(20) NULL", and NATURE must be a type that accepts a length.
                        sbSql.Append(" IF NOT EXISTS(select 1 from syscolumns where OBJECT_NAME(syscolumns.id)= '")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append("' and syscolumns.name= 'UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append("') ")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" ALTER TABLE ")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append(" ADD UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append(" ")
                        sbSql.Append(rows.GetValue(2, iElement).ToString) ' NATURE
                        sbSql.Append("(")
                        sbSql.Append(rows.GetValue(3, iElement).ToString) ' LNG
                        sbSql.Append(") NULL ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        ' adExecuteNoRecords is used because these batches return no rowset.
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        'Check and delete trigger first
                        sbSql.Append("IF EXISTS (select 1 from sysobjects where id = object_id('UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK') and type = 'TR')")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" DROP TRIGGER UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        'Add Trigger
                        'Example:
                        'CREATE TRIGGER UP_TCO_DRN_CSTMR_PK ON TCO_DRN_CSTMR AFTER INSERT
                        'AS
                        'DECLARE @NUMROWS INT
                        'SELECT @NUMROWS=@@ROWCOUNT
                        'IF @NUMROWS > 0
                        'BEGIN
                        '	SET NOCOUNT ON
                        '	DECLARE @NEW_CSTMR_ID NUMERIC(10,0)
                        '	DECLARE curDataTCO_DRN_CSTMR CURSOR FOR SELECT NEW.CSTMR_ID FROM inserted NEW WHERE NEW.UP_TCO_CSTMR_ID IS NULL
                        '	OPEN curDataTCO_DRN_CSTMR
                        '	FETCH curDataTCO_DRN_CSTMR INTO @NEW_CSTMR_ID
                        '	WHILE (@@FETCH_STATUS = 0)
                        '	BEGIN
                        '	UPDATE TCO_DRN_CSTMR SET UP_TCO_CSTMR_ID = @NEW_CSTMR_ID WHERE CSTMR_ID = @NEW_CSTMR_ID
                        '	FETCH curDataTCO_DRN_CSTMR INTO @NEW_CSTMR_ID
                        '	END
                        '	CLOSE curDataTCO_DRN_CSTMR
                        '	DEALLOCATE curDataTCO_DRN_CSTMR
                        'END

                        sbSql.AppendLine("CREATE TRIGGER UP_" & rows.GetValue(0, iElement).ToString & "_PK ON " & rows.GetValue(0, iElement).ToString & " AFTER INSERT ")
                        sbSql.AppendLine("AS")
                        sbSql.AppendLine("DECLARE @NUMROWS INT")
                        ' @@ROWCOUNT is read in the trigger's first statement, before any other
                        ' statement resets it, and an insert of zero rows skips the whole body.
                        sbSql.AppendLine("SELECT @NUMROWS=@@ROWCOUNT")
                        sbSql.AppendLine("IF @NUMROWS >  0")
                        sbSql.AppendLine("BEGIN")
                        sbSql.AppendLine("SET NOCOUNT ON")
                        ' The trigger variable takes the key's own type, so PKNATURE NUMERIC with
                        ' PKLNG "10,0" declares NUMERIC(10,0) and can hold any fetched key.
                        sbSql.AppendLine("DECLARE @NEW_" & rows.GetValue(4, iElement).ToString & " " & rows.GetValue(5, iElement).ToString & "(" & rows.GetValue(6, iElement).ToString & ")")
                        ' The cursor selects only inserted rows whose UP_ column is still NULL, so
                        ' a value given explicitly in the INSERT is kept.
                        sbSql.AppendLine("DECLARE curData" & rows.GetValue(0, iElement).ToString & " CURSOR FOR SELECT NEW." & rows.GetValue(4, iElement).ToString & " FROM inserted NEW WHERE NEW.UP_" & rows.GetValue(1, iElement).ToString & " IS NULL")
                        sbSql.AppendLine("OPEN curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("FETCH curData" & rows.GetValue(0, iElement).ToString & " INTO @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("WHILE (@@FETCH_STATUS = 0)")
                        sbSql.AppendLine("BEGIN")
                        ' Each row is matched by its key value, so the row's own key is copied
                        ' into its UP_ column. The UP_ column's type therefore has to accept the
                        ' key values.
                        sbSql.AppendLine("   UPDATE " & rows.GetValue(0, iElement).ToString & " SET UP_" & rows.GetValue(1, iElement).ToString & " = @NEW_" & rows.GetValue(4, iElement).ToString & " WHERE " & rows.GetValue(4, iElement).ToString & " = @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("   FETCH curData" & rows.GetValue(0, iElement).ToString & " INTO @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("END")
                        sbSql.AppendLine("CLOSE curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("DEALLOCATE curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("END")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Next
            End If

            ' Read from UP_TCO_UNI_PK, we save a nested loope from doing select on the database  for each field
            sbSql.Append("SELECT UTABNAME,FIELDNAME,NATURE,LNG,PKNAME,PKNATURE,PKLNG FROM UP_TCO_UNI_PK")
            p_oCmd.CommandText = sbSql.ToString
            sbSql.Remove(0, sbSql.Length)

            rs = p_oCmd.Execute
            If Not rs.EOF Then
                rows = rs.GetRows
                'Dispose of the recorset
                rs.Close()
                rs = Nothing

                For iElement = 0 To rows.GetLength(1) - 1
                    ' The same Dsn_FiType check applies here, row by row.
                    If Dsn_FiType <> 2 Then
                        sbSql.Append(" IF NOT EXISTS(select 1 from syscolumns where OBJECT_NAME(syscolumns.id)= '")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append("' and syscolumns.name= 'UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append("') ")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" ALTER TABLE ")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append(" ADD UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append(" ")
                        sbSql.Append(rows.GetValue(2, iElement).ToString) ' NATURE
                        sbSql.Append("(")
                        sbSql.Append(rows.GetValue(3, iElement).ToString) ' LNG
                        sbSql.Append(") NULL ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        'Check and delete trigger first
                        sbSql.Append("IF EXISTS (select 1 from sysobjects where id = object_id('UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK') and type = 'TR')")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" DROP TRIGGER UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                        'Add Trigger (same layout as above)

                        sbSql.AppendLine("CREATE TRIGGER UP_" & rows.GetValue(0, iElement).ToString & "_PK ON " & rows.GetValue(0, iElement).ToString & " AFTER INSERT ")
                        sbSql.AppendLine("AS")
                        sbSql.AppendLine("DECLARE @NUMROWS INT")
                        sbSql.AppendLine("SELECT @NUMROWS=@@ROWCOUNT")
                        sbSql.AppendLine("IF @NUMROWS >  0")
                        sbSql.AppendLine("BEGIN")
                        sbSql.AppendLine("SET NOCOUNT ON")
                        sbSql.AppendLine("DECLARE @NEW_" & rows.GetValue(4, iElement).ToString & " " & rows.GetValue(5, iElement).ToString & "(" & rows.GetValue(6, iElement).ToString & ")")
                        sbSql.AppendLine("DECLARE curData" & rows.GetValue(0, iElement).ToString & " CURSOR FOR SELECT NEW." & rows.GetValue(4, iElement).ToString & " FROM inserted NEW WHERE NEW.UP_" & rows.GetValue(1, iElement).ToString & " IS NULL")
                        sbSql.AppendLine("OPEN curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("FETCH curData" & rows.GetValue(0, iElement).ToString & " INTO @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("WHILE (@@FETCH_STATUS = 0)")
                        sbSql.AppendLine("BEGIN")
                        sbSql.AppendLine("   UPDATE " & rows.GetValue(0, iElement).ToString & " SET UP_" & rows.GetValue(1, iElement).ToString & " = @NEW_" & rows.GetValue(4, iElement).ToString & " WHERE " & rows.GetValue(4, iElement).ToString & " = @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("   FETCH curData" & rows.GetValue(0, iElement).ToString & " INTO @NEW_" & rows.GetValue(4, iElement).ToString)
                        sbSql.AppendLine("END")
                        sbSql.AppendLine("CLOSE curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("DEALLOCATE curData" & rows.GetValue(0, iElement).ToString)
                        sbSql.AppendLine("END")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Next
            End If

        Catch ex As Exception

            ' WriteStackTrace is shared object state. Only the first error raised while it is
            ' False carries the stack trace inside <!-- -->, and later errors carry the message
            ' alone. The [12024] prefix marks this routine.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12024]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12024]" & ex.Message)
            End If
        Finally
            sbSql = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reverses m_UpdateUnipayModel for the same metadata rows. It reads four columns but uses only
    ''' the table (0) and field (1). For each row it drops the trigger before the column, so no
    ''' trigger is left that refers to a removed column.
    ''' </summary>
    Private Sub m_CleanUnipayModel(ByRef p_oCmd As ADODB.Command, ByVal p_strSysSchema As String, ByVal p_strUniSchema As String)

        Dim sbSql As New System.Text.StringBuilder("", 512)
        Dim rows As Array
        Dim iElement As Integer
        Dim rs As ADODB.Recordset = Nothing

        Try

            ' Read from UP_TCO_SYS_PK, we save a nested loope from doing select on the database for each field
            sbSql.Append("SELECT STABNAME,FIELDNAME,NATURE,LNG FROM UP_TCO_SYS_PK")
            p_oCmd.CommandText = sbSql.ToString
            sbSql.Remove(0, sbSql.Length)

            rs = p_oCmd.Execute
            If Not rs.EOF Then
                rows = rs.GetRows
                'Dispose of the recorset
                rs.Close()
                rs = Nothing

                For iElement = 0 To rows.GetLength(1) - 1
                    ' When Dsn_FiType is 2, nothing is dropped for any row.
                    If Dsn_FiType <> 2 Then
                        sbSql.Append("IF EXISTS (select 1 from sysobjects where id = object_id('UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK') and type = 'TR')")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" DROP TRIGGER UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        ' The IF EXISTS guard makes the drop repeatable: a table that lacks
                        ' UP_<FIELDNAME> is left unchanged.
                        sbSql.Append(" IF EXISTS(select 1 from syscolumns where OBJECT_NAME(syscolumns.id)= '")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append("' and syscolumns.name= 'UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append("') ")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" ALTER TABLE ")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append(" DROP COLUMN UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        ' The trigger name depends only on the table. For a table with several
                        ' rows, the first row drops the trigger and later rows find nothing to
                        ' drop.
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Next
            End If


            ' Read from UP_TCO_UNI_PK, we save a nested loope from doing select on the database  for each field
            sbSql.Append("SELECT UTABNAME,FIELDNAME,NATURE,LNG FROM UP_TCO_UNI_PK")
            p_oCmd.CommandText = sbSql.ToString
            sbSql.Remove(0, sbSql.Length)

            rs = p_oCmd.Execute
            If Not rs.EOF Then
                rows = rs.GetRows
                'Dispose of the recorset
                rs.Close()
                rs = Nothing

                For iElement = 0 To rows.GetLength(1) - 1
                    If Dsn_FiType <> 2 Then
                        sbSql.Append("IF EXISTS (select 1 from sysobjects where id = object_id('UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK') and type = 'TR')")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" DROP TRIGGER UP_")
                        sbSql.Append(rows.GetValue(0, iElement).ToString)
                        sbSql.Append("_PK ")
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        sbSql.Append(" IF EXISTS(select 1 from syscolumns where OBJECT_NAME(syscolumns.id)= '")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append("' and syscolumns.name= 'UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append("') ")
                        sbSql.Append(" BEGIN ")
                        sbSql.Append(" ALTER TABLE ")
                        sbSql.Append(rows.GetValue(0, iElement).ToString) ' Table value
                        sbSql.Append(" DROP COLUMN UP_")
                        sbSql.Append(rows.GetValue(1, iElement).ToString) ' FIELDNAME
                        sbSql.Append(" END ")

                        p_oCmd.CommandText = sbSql.ToString
                        sbSql.Remove(0, sbSql.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    End If
                Next
            End If

        Catch ex As Exception

            ' Uses the same once-only stack trace rule as the update routine, with code [12025].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12025]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12025]" & ex.Message)
            End If
        Finally
            sbSql = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Both ByRef outputs are set before the transformation runs, so they hold the paths even when
    ''' an error is raised later. The caller reads the XML from p_strXmlFile.
    ''' </summary>
    Public Sub ImplRunJsonToXml(ByVal p_strIdJob As String, p_strJsonFile As String, ByRef p_strXmlFilePath As String, ByRef p_strXmlFile As String)
        Dim oFmt As CFFMTMODLib.CFFmtRun = New CFFMTMODLib.CFFmtRun()
        Dim strError As String = ""
        Dim strTraza As String = ""
        ' This connection is the only ADO object the method opens, and the Finally block hands it
        ' to FreeDbContext.
        Dim oFiCon As ADODB.Connection = New ADODB.Connection()
        Try
            ' Open the connection used by the transformation engine
            oFiCon.Open(Dsn_Fi)
            oFmt.ActiveConnection = oFiCon

            ' GetTempPath ends with a directory separator, so plain concatenation works: job "J42"
            ' gives <temp>\J42_file.xml.
            p_strXmlFilePath = System.IO.Path.GetTempPath()
            p_strXmlFile = System.IO.Path.GetTempPath() & p_strIdJob & "_file.xml"

            ' Any file left from an earlier run with the same job id is deleted, so the
            ' File.Exists test later passes only if this run wrote the XML.
            If System.IO.File.Exists(p_strXmlFile) Then
                System.IO.File.Delete(p_strXmlFile)
            End If

            'Realizamos el procesamiento mediante DataTransformation
            Dim idCon As Integer = oFmt.FMTConnect("RALMEDEX")
            Dim cmd As String
            ' Parameters to DT Execute:
            cmd = """" & p_strJsonFile & """ """ & p_strXmlFile & """ " & "-transcoconnection:" & """" & Dsn_Fi.Replace("""", "\""") & """"

            Dim iThr As Integer = 10
            Dim iFlags As Integer = 0
            ' UpdateWorkType is called with False for ERROROUT and TRACE on a mask that starts at
            ' zero, and the resulting iFlags goes to FMTWorkExecute.
            UpdateWorkType(iFlags, WorkType.ERROROUT, False)
            UpdateWorkType(iFlags, WorkType.TRACE, False)
            Dim iRet As Integer = oFmt.FMTWorkExecute("RALMEDEX", "DTSPAY", "JSONPYSXA_TO_XMLPYDTS", cmd, "", False, iThr, iFlags)

            ' A nonzero return fills strError with the engine's message. The numeric code in
            ' lngError is not used after this.
            If iRet <> 0 Then
                Dim lngError As Integer
                oFmt.FMTGetErrorString(strError, lngError)
            End If

            ' The trace is read and the engine disconnected before the outcome is checked, so the
            ' error message can include the trace whether the run succeeded or failed.
            strTraza = oFmt.FMTReadTraceEx()
            oFmt.FMTDisconnect(idCon)

            ' A run fails if there is error text or if the output file is missing. A missing file
            ' counts as failure even when FMTWorkExecute returned 0.
            If Not String.IsNullOrEmpty(strError) OrElse Not System.IO.File.Exists(p_strXmlFile) Then
                RaiseComException("Error [" & strError & "] Trace [" & strTraza & "]")
            End If

        Catch ex As Exception
            ' Follows the same once-only stack trace rule as the other routines, with code
            ' [12026]; it also catches the RaiseComException raised just above.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[12026]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[12026]" & ex.Message)
            End If
        Finally
            oFmt = Nothing

            ' The recordset and command passed here are local and Nothing. The connection, which
            ' was opened in this method, is passed along with them, and this cleanup runs even
            ' when opening the connection failed.
            Dim rs As ADODB.Recordset = Nothing
            Dim ocmd As ADODB.Command = Nothing
            FreeDbContext(rs, ocmd, oFiCon, 0)

        End Try
    End Sub


End Class

' Relaunches a payment job and lists one page of a job's transactions, each in its own ADO
' connection opened from Dsn_Fi. ImplRelaunchPayJob reads the job's status and dates, decides
' whether a relaunch is allowed, then copies the job row into history, deletes the job's derived
' rows from leaf tables upward and resets the job, all inside one transaction that is committed at
' the end. ImplPayTrnListByJob builds one filter clause and uses it twice: first in a count query,
' then in a ROW_NUMBER page query, and finally rolls back its read-only transaction. Both methods
' share the same setup (InitCommand, Open, InitConnection, optional read-uncommitted isolation,
' BeginTrans) and the same failure path (FreeDbContext, then RaiseComException with a numbered
' prefix). CheckSqlToken validates the values that are placed directly into SQL text rather than
' bound as parameters.
Imports ADODB
Imports System
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports SevenZip

Public Class ImplHISTORY
    Inherits BASE

    ''' <summary>
    ''' A p_strPayidfic of "0" means no generated-file filter. p_dateDatetimeServiceStarted splits
    ''' jobs into those created before the service started and those created or relaunched after it,
    ''' and the two groups follow different relaunch rules.
    ''' </summary>
    Public Sub ImplRelaunchPayJob(ByVal p_strPayidjob As String, _
                                     ByVal p_strPayidfic As String, ByVal p_dateDatetimeServiceStarted As Date)

        Dim o_Conn As ADODB.Connection = New ADODB.Connection
        Dim o_Command As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        ' Holds the level returned by BeginTrans so the Catch block can tell FreeDbContext whether
        ' a transaction is still open; it goes back to 0 once the commit succeeds.
        Dim iTransLevel As Integer = 0
        Dim lngJobStatus As Integer = 0
        Dim dateRelaunch As Date
        Dim dateJobCreation As Date
        Dim strPayMode As String = ""
        Dim iFileStatus As Integer = 0
        Dim FileData() As Byte = Nothing
        Dim lngIdFic As Long = 0
        Dim diffInSeconds As Long
        Dim bRelaunch As Boolean

        Try
            InitCommand(o_Command, True)
            o_Conn.CursorLocation = CursorLocationEnum.adUseClient
            o_Conn.Open(Dsn_Fi)
            InitConnection(o_Conn)
            o_Command.ActiveConnection = o_Conn
            ' ADO applies IsolationLevel when the next BeginTrans runs, so it must be set before
            ' the transaction starts.
            If (Dsn_FiType = 1) Then
                o_Conn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            iTransLevel = o_Conn.BeginTrans
            ' The LEFT OUTER JOIN keeps the job row even when it has no generated file; in that
            ' case FILEDATA and FILESTATUS come back null and IDFIC is forced to 0. The optional
            ' IDFIC test sits in the ON clause rather than WHERE, so a file id that doesn't match
            ' still returns the job row, with nulls for the file columns. JOBSTATUS takes the
            ' file's status instead of the job's when the file status is 50008 or 50009.
            o_Command.CommandText = "SELECT DTSPAYGENFILE.FILEDATA," & _
                                    "DTSPAYJOB.PAYMODE," & _
                                    "DTSPAYGENFILE.FILESTATUS," & _
                                    "CASE WHEN DTSPAYGENFILE.FILESTATUS = 50008 OR DTSPAYGENFILE.FILESTATUS = 50009 THEN DTSPAYGENFILE.FILESTATUS ELSE DTSPAYJOB.JOBSTATUS END " & _
                                    " AS JOBSTATUS," & _
                                    "CASE WHEN DTSPAYGENFILE.IDFIC IS NULL THEN 0 ELSE DTSPAYGENFILE.IDFIC END AS IDFIC," & _
                                    "DTSPAYJOB.DATECREA," & _
                                    "DTSPAYJOB.DATE_RELANCE " & _
                                    "FROM DTSPAYJOB LEFT OUTER JOIN DTSPAYGENFILE ON DTSPAYJOB.IDJOB = DTSPAYGENFILE.IDJOB " & _
                                    If(p_strPayidfic = "0", "", " AND DTSPAYGENFILE.IDFIC = ?") & _
                                    " WHERE DTSPAYJOB.IDJOB = ?"

            ' ADO binds ? markers by position, and the IDFIC marker appears in the ON clause
            ' before the IDJOB marker in WHERE, so IDFIC must be appended first.
            If p_strPayidfic <> "0" Then
                o_Command.Parameters.Append(o_Command.CreateParameter("IDFIC", ADODB.DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 50, If(p_strPayidfic, "")))
            End If
            o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
            rs = o_Command.Execute

            ' The command object is reused for every statement below, so each one removes its
            ' parameters after running to leave the collection empty for the next statement.
            If p_strPayidfic <> "0" Then
                o_Command.Parameters.Delete("IDFIC")
            End If
            o_Command.Parameters.Delete("IDJOB")

            ' Only the first returned row is read. When no row comes back, the locals keep their
            ' defaults (status 0, file id 0, both dates at Date's minimum value), and the
            ' eligibility test below runs on those defaults.
            If Not rs.EOF Then
                lngJobStatus = CInt(rs.Fields("JOBSTATUS").Value)
                lngIdFic = CLng(rs.Fields("IDFIC").Value)
                strPayMode = If(rs.Fields("PAYMODE").Value Is DBNull.Value, "", rs.Fields("PAYMODE").Value.ToString())
                iFileStatus = If(rs.Fields("FILESTATUS").Value Is DBNull.Value, 0, CInt(rs.Fields("FILESTATUS").Value))
                ' A null DATE_RELANCE becomes one day before the service start. That makes it
                ' count as earlier than the service start in the test at the ElseIf below.
                dateRelaunch = If(rs.Fields("DATE_RELANCE").Value Is DBNull.Value, p_dateDatetimeServiceStarted.AddDays(-1), CDate(rs.Fields("DATE_RELANCE").Value))
                dateJobCreation = CDate(rs.Fields("DATECREA").Value)
                ' A non-null FILEDATA blob is written as Base64 text to a temp file whose name
                ' includes the job id. The byte array is then zeroed.
                If rs.Fields("FILEDATA").Value Is DBNull.Value = False Then
                    Dim strLocalFile As String = Get_TempFileName(System.IO.Path.GetTempPath(), "relaunch[" + p_strPayidjob + "]", "data")
                    FileData = CType(rs.Fields("FILEDATA").Value, Byte())
                    System.IO.File.WriteAllText(strLocalFile, Convert.ToBase64String(FileData))
                    Array.Clear(FileData, 0, FileData.Length)
                End If
            End If
            rs.Close()
            rs = Nothing

            Dim dateNow As Date = Date.Now
            ' The wait check only fires when now and the last relaunch fall in the same calendar
            ' minute. For example, a last relaunch at 10:15:05 and now at 10:15:20 gives a
            ' difference of 15, which raises 17015. A last relaunch at 10:14:55 and now at
            ' 10:15:05 are in different minutes, so no check is made.
            If dateNow.Day = dateRelaunch.Day AndAlso _
                dateNow.Month = dateRelaunch.Month AndAlso _
                dateNow.Year = dateRelaunch.Year AndAlso _
                dateNow.Hour = dateRelaunch.Hour AndAlso _
                dateNow.Minute = dateRelaunch.Minute Then
                diffInSeconds = dateNow.Second - dateRelaunch.Second
                If diffInSeconds <= 20 Then
                    RaiseComException("[17015] Please wait 20 seconds between two retries.")
                End If
            End If

            ' Relaunch is allowed unless one of the two branches below refuses it. A job created
            ' before the service start, with no qualifying status and no relaunch since the start,
            ' stays allowed.
            bRelaunch = True
            ' Jobs created no later than the service start that have a file id and status 20 or
            ' 50008 are allowed only when the status is 20 and the file status (0 when null) is 0.
            ' A status of 50008 coming from the file override is therefore always refused here.
            If dateJobCreation <= p_dateDatetimeServiceStarted AndAlso _
                (lngJobStatus = 20 OrElse _
                 lngJobStatus = 50008) AndAlso _
                lngIdFic <> 0 Then

                If iFileStatus = 0 AndAlso lngJobStatus = 20 Then
                    bRelaunch = True
                Else
                    bRelaunch = False
                End If
            ElseIf dateJobCreation > p_dateDatetimeServiceStarted OrElse dateRelaunch > p_dateDatetimeServiceStarted Then
                Select Case lngJobStatus
                    Case 3, 13, 50009
                    Case Else
                        bRelaunch = False
                End Select
            End If
            If bRelaunch Then
                ' Archives the current job row with a RELANCE number one above the highest in
                ' history. The join produces one candidate per existing history row, and the WHERE
                ' clause keeps only the candidate whose RELANCE+1 exceeds the current maximum. For
                ' example, history rows 1 and 2 give candidates 2 and 3 against a maximum of 2, so
                ' 3 is inserted. With no history, the null join gives 1 > 0, so 1 is inserted.
                o_Command.CommandText = "INSERT INTO DTSPAYJOBHST " & _
                                        "(" & _
                                            "IDJOB," & _
                                            "RELANCE," & _
                                            "JOBSTATUS," & _
                                            "JOBERROR," & _
                                            "DATECREA," & _
                                            "WORKGROUP," & _
                                            "NBRTRN," & _
                                            "VPNAME," & _
                                            "PAYMODE," & _
                                            "USEENRICHMENT," & _
                                            "REQUEST," & _
                                            "USER_CODE_RELANCE," & _
                                            "DATE_RELANCE" & _
                                            ") " & _
                                            "SELECT " & _
                                            "DTSPAYJOB.IDJOB," & _
                                            "CASE WHEN DTSPAYJOBHST.RELANCE IS NULL THEN 1 ELSE DTSPAYJOBHST.RELANCE + 1 END," & _
                                            "DTSPAYJOB.JOBSTATUS," & _
                                            "DTSPAYJOB.JOBERROR," & _
                                            "DTSPAYJOB.DATECREA," & _
                                            "DTSPAYJOB.WORKGROUP," & _
                                            "DTSPAYJOB.NBRTRN," & _
                                            "DTSPAYJOB.VPNAME," & _
                                            "DTSPAYJOB.PAYMODE," & _
                                            "DTSPAYJOB.USEENRICHMENT," & _
                                            "DTSPAYJOB.REQUEST," & _
                                            "DTSPAYJOB.USER_CODE_RELANCE," & _
                                            "DTSPAYJOB.DATE_RELANCE " & _
                                        "FROM DTSPAYJOB LEFT OUTER JOIN DTSPAYJOBHST ON DTSPAYJOB.IDJOB = DTSPAYJOBHST.IDJOB " & _
                                        "WHERE DTSPAYJOB.IDJOB = ? AND CASE WHEN DTSPAYJOBHST.RELANCE IS NULL THEN 1 ELSE DTSPAYJOBHST.RELANCE + 1 END > " & _
                                        "(SELECT CASE WHEN MAX(DTSPAYJOBHST.RELANCE) IS NULL THEN 0 ELSE MAX(DTSPAYJOBHST.RELANCE) END " & _
                                        "FROM DTSPAYJOBHST WHERE DTSPAYJOBHST.IDJOB = DTSPAYJOB.IDJOB) " & _
                                        "ORDER BY DTSPAYJOBHST.RELANCE DESC"

                ' Only one ? marker appears in the insert, so only IDJOB is bound.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                ' on efface toutes les données lies a un besoin de suppression due entre autre a l'erreur 
                o_Command.CommandText = "DELETE FROM " & _
                                          "DTSPAYBENEF_TMP " & _
                                        "WHERE IDTRSVIR IN " & _
                                            "(SELECT " & _
                                                "IDTRSVIR " & _
                                            "FROM DTSPAYVIR_TMP WHERE IDBATCH IN " & _
                                            "(SELECT IDBATCH FROM DTSPAYBATCH WHERE IDFILE IN " & _
                                            "(SELECT " & _
                                                "IDFILE " & _
                                            "FROM DTSPAYORIFILE WHERE IDJOB = ?)))"

                ' This first delete reaches DTSPAYBENEF_TMP through the chain DTSPAYVIR_TMP,
                ' DTSPAYBATCH, DTSPAYORIFILE. The nested IN subqueries need those parent rows to
                ' still exist, so the deletes below must keep this leaf-first order. Deleting a
                ' parent table earlier would leave its children unmatched and not deleted.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE FROM " & _
                                          "DTSPAYVIR_TMP WHERE IDBATCH IN " & _
                                            "(SELECT IDBATCH FROM DTSPAYBATCH WHERE IDFILE IN " & _
                                                "(SELECT " & _
                                                    "IDFILE " & _
                                                    "FROM DTSPAYORIFILE WHERE IDJOB = ?))"

                ' DTSPAYVIR_TMP rows are deleted only after the beneficiary rows found through
                ' them are gone. DTSPAYBATCH and DTSPAYORIFILE must still be present for this
                ' lookup.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE FROM " & _
                                         "DTSPAYREMISE WHERE IDREMISE IN " & _
                                            "(SELECT " & _
                                                "IDREMISE FROM DTSPAYVIR WHERE IDBATCH IN " & _
                                                    "(SELECT IDBATCH FROM DTSPAYBATCH WHERE IDFILE IN " & _
                                                    "(SELECT IDFILE FROM DTSPAYORIFILE WHERE IDJOB = ?)))"

                ' DTSPAYREMISE is located through DTSPAYVIR.IDREMISE, so this delete has to run
                ' before DTSPAYVIR is emptied by the next statement.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE FROM " & _
                                          "DTSPAYVIR WHERE IDBATCH IN " & _
                                            "(SELECT IDBATCH FROM DTSPAYBATCH WHERE IDFILE IN " & _
                                                "(SELECT IDFILE FROM DTSPAYORIFILE WHERE IDJOB = ?))"

                ' DTSPAYVIR is deleted after the DTSPAYREMISE rows it pointed to, and before the
                ' batches its IDBATCH lookup depends on.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE FROM " & _
                                          "DTSPAYBATCH WHERE IDFILE IN " & _
                                            "(SELECT IDFILE FROM DTSPAYORIFILE WHERE IDJOB = ?)"

                ' Batches go once every row found through them has been deleted. DTSPAYORIFILE
                ' must still exist for the IDFILE subquery.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE From " & _
                                          "DTSPAYORIFILE " & _
                                         "WHERE IDJOB = ?"


                ' DTSPAYORIFILE is keyed directly by IDJOB, so it can go last in the chain once
                ' nothing else needs it for a lookup.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                o_Command.CommandText = "DELETE From " & _
                                          "DTSPAYGENFILE " & _
                                        "WHERE IDJOB = ?"

                ' Generated files are keyed directly by IDJOB, which is the same table the status
                ' and FILEDATA were read from at the start.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                o_Command.Parameters.Delete("IDJOB")

                ' Resets the job to status 0 with no error and stamps the database server's
                ' current time through the ODBC {fn now()} escape. That DATE_RELANCE is what the
                ' 20-second wait check and the post-start rule read on the next call.
                o_Command.CommandText = "UPDATE DTSPAYJOB SET JOBERROR = NULL, JOBSTATUS = 0," & _
                                        "USER_CODE_RELANCE = ?, " & _
                                        "DATE_RELANCE = {fn now()} " & _
                                        " WHERE IDJOB = ? "

                Dim strUserName As String = If(User_Name, "")
                ' The declared size is kept at least 1 so that an empty or Nothing user name still
                ' gives a valid variable-length ADO parameter.
                o_Command.Parameters.Append(o_Command.CreateParameter("USERCODE", ADODB.DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, strUserName.Length), strUserName))
                ' USERCODE is appended before IDJOB to match the order of the two ? markers in the
                ' UPDATE.
                o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strPayidjob))
                o_Command.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                o_Command.Parameters.Delete("USERCODE")
                o_Command.Parameters.Delete("IDJOB")
            Else
                ' The refusal message formats the service start with the invariant culture, so the
                ' text doesn't depend on the machine's locale.
                RaiseComException("[17014] IMPOSSIBLE ACTION WITH JOB IN STATUS [" + CStr(lngJobStatus) + "] AND SERVICE DATE STARTED [" + p_dateDatetimeServiceStarted.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + "]")
            End If
            o_Command = Nothing
            ' The history insert, all deletes and the reset become permanent together here. An
            ' exception at any earlier step reaches the Catch block with iTransLevel still set.
            o_Conn.CommitTrans()
            ' iTransLevel is cleared after the commit so that a failure past this point does not hand
            ' an open-transaction level to FreeDbContext.
            iTransLevel = 0
            o_Conn.Close()
            o_Conn = Nothing

        Catch ex As Exception
            ' The first failure, while WriteStackTrace is False, sends the stack trace inside an
            ' HTML comment marker and sets the flag. Later failures carry only the message.
            FreeDbContext(rs, o_Command, o_Conn, iTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17013]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[17013]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns one page of a job's transfers in the list and writes the total matching count to
    ''' p_itotalRecords. Both queries use the same filter text, so the count and the page agree.
    ''' </summary>
    Public Function ImplPayTrnListByJob(ByVal p_strIdJob As String, _
                                        ByVal p_oPayJobListParams As PayJobListParams, _
                                        ByRef p_itotalRecords As Integer) As List(Of PayTrn)

        Dim sb As New System.Text.StringBuilder("", 1024)
        Dim o_Conn As ADODB.Connection = New ADODB.Connection
        Dim o_Command As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim iTransLevel As Integer = 0
        Dim oLst As List(Of PayTrn) = New List(Of PayTrn)

        Try
            InitCommand(o_Command, True)
            o_Conn.CursorLocation = CursorLocationEnum.adUseClient
            o_Conn.Open(Dsn_Fi)
            InitConnection(o_Conn)
            o_Command.ActiveConnection = o_Conn
            If (Dsn_FiType = 1) Then
                o_Conn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            ' The transaction only wraps reads; it is rolled back after the page has been read.
            iTransLevel = o_Conn.BeginTrans
            ' Filters apply only when a filter object exists and trntype is non-blank; otherwise
            ' every other filter field is ignored. A trntype of "1" selects VIR_TYPE 6, and any
            ' other non-blank value selects types 1, 2 and 3.
            If Not p_oPayJobListParams.filter Is Nothing AndAlso _
                Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trntype) Then

                sb.Append(" AND DTSPAYVIR.VIR_TYPE ")
                sb.Append(If(p_oPayJobListParams.filter.trntype = "1", _
                            " = 6 ", _
                            " IN (1,2,3) "))

                ' Text filters are embedded as literals with single quotes doubled, so O'Neil
                ' becomes O''Neil inside the quotes. For trntype "1" the payor is matched by
                ' beneficiary label through DTSPAYBENEF; for the other types it is matched on the
                ' PAYEUR column.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payor) Then
                    ' according trn type
                    If p_oPayJobListParams.filter.trntype = "1" Then ' payor informed
                        sb.Append(String.Format( _
                            " AND DTSPAYVIR.BENEF_NAME IN " & _
                            "(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF " & _
                            "WHERE DTSPAYBENEF.VPNAME = DTSPAYVIR.VPNAME " & _
                                "AND DTSPAYBENEF.BENEF_LABEL LIKE '%{0}%')", _
                            p_oPayJobListParams.filter.payor.Replace("'", "''")))
                    Else
                        sb.Append(String.Format( _
                            " AND DTSPAYVIR.PAYEUR LIKE N'%{0}%'", _
                            p_oPayJobListParams.filter.payor.Replace("'", "''")))
                    End If
                End If

                ' The paye filter is the mirror image: a direct PAYE match for trntype "1", and a
                ' beneficiary-label lookup for the other types.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.paye) Then
                    ' according trn type
                    If p_oPayJobListParams.filter.trntype = "1" Then ' paye informed
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.PAYE LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.paye.Replace("'", "''")))
                    Else
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.PAYE IN " & _
                            "(SELECT DTSPAYBENEF.BENEF_NAME FROM DTSPAYBENEF " & _
                            "WHERE DTSPAYBENEF.VPNAME = DTSPAYVIR.VPNAME " & _
                                "AND DTSPAYBENEF.BENEF_LABEL LIKE '%{0}%')", _
                             p_oPayJobListParams.filter.paye.Replace("'", "''")))
                    End If
                End If

                ' The account columns swap with the type: for trntype "1" the payor account is
                ' matched on ACCT_TO, and for the other types on ACCT_FROM. The payee account
                ' below does the reverse.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payoraccount) Then
                    ' according trn type
                    If p_oPayJobListParams.filter.trntype = "1" Then
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.ACCT_TO LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.payoraccount.Replace("'", "''")))
                    Else
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.ACCT_FROM LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.payoraccount.Replace("'", "''")))
                    End If
                End If

                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.payeaccount) Then
                    ' according trn type
                    If p_oPayJobListParams.filter.trntype = "1" Then
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.ACCT_FROM LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.payeaccount.Replace("'", "''")))
                    Else
                        sb.Append(String.Format( _
                             " AND DTSPAYVIR.ACCT_TO LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.payeaccount.Replace("'", "''")))
                    End If
                End If

                ' The value is placed in an ODBC {ts} escape with midnight appended, so it is
                ' expected to be a date with no time part, such as yyyy-MM-dd. Because the upper
                ' bound is also midnight, OP_DATE values later that day that carry a time part
                ' fall outside the range.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.execdatefrom) Then
                    sb.Append(" AND DTSPAYVIR.OP_DATE >= {ts '" & _
                                p_oPayJobListParams.filter.execdatefrom.Replace("'", "''") & _
                                " 00:00:00'}")
                End If
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.execdateto) Then
                    sb.Append(" AND DTSPAYVIR.OP_DATE <= {ts '" & _
                                p_oPayJobListParams.filter.execdateto.Replace("'", "''") & _
                                " 00:00:00'}")
                End If

                ' The operator must be one of = <> <= >= < > and the amount must be an optional
                ' minus sign followed by digits and an optional decimal part. For example, ">="
                ' and "100.50" append " AND DTSPAYVIR.AMOUNT >= 100.50". Any other value throws
                ' ArgumentException, which surfaces as 17011. A second amount condition follows,
                ' so two bounds can form a range.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamount1type) Then
                    sb.Append(" AND DTSPAYVIR.AMOUNT " & _
                                CheckSqlToken(p_oPayJobListParams.filter.trnamount1type, "^\s*(=|<>|<=|>=|<|>)\s*$") & " " & _
                                CheckSqlToken(p_oPayJobListParams.filter.trnamount1, "^\s*-?\d+(\.\d+)?\s*$"))
                End If

                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamount2type) Then
                    sb.Append(" AND DTSPAYVIR.AMOUNT " & _
                                CheckSqlToken(p_oPayJobListParams.filter.trnamount2type, "^\s*(=|<>|<=|>=|<|>)\s*$") & " " & _
                                CheckSqlToken(p_oPayJobListParams.filter.trnamount2, "^\s*-?\d+(\.\d+)?\s*$"))
                End If

                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.debbic) Then
                    sb.Append(String.Format( _
                             " AND DTSPAYVIR.BANKEMET like N'%{0}%'", _
                             p_oPayJobListParams.filter.debbic.Replace("'", "''")))
                End If

                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnref) Then
                    sb.Append(String.Format( _
                             " AND DTSPAYVIR.REFERENCE like N'%{0}%'", _
                             p_oPayJobListParams.filter.trnref.Replace("'", "''")))
                End If

                ' Currency is an exact match, not a LIKE match like the other text filters.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.trnamountcurr) Then
                    sb.Append(String.Format( _
                             " AND DTSPAYVIR.CURRENCY_AMOUNT = N'{0}'", _
                             p_oPayJobListParams.filter.trnamountcurr.Replace("'", "''")))
                End If

                ' Priority must be digits only and is compared as an unquoted number.
                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.urgent) Then
                    sb.Append(String.Format( _
                             " AND DTSPAYVIR.EXECPRIORIT = {0}", _
                             CheckSqlToken(p_oPayJobListParams.filter.urgent, "^\s*\d+\s*$")))
                End If

                If Not String.IsNullOrWhiteSpace(p_oPayJobListParams.filter.motif) Then
                    sb.Append(String.Format( _
                             " AND DTSPAYVIR.MOTIF LIKE N'%{0}%'", _
                             p_oPayJobListParams.filter.motif.Replace("'", "''")))
                End If
            End If
            ' get total count 
            o_Command.CommandText = "SELECT COUNT(*) AS CNT FROM DTSPAYVIR,DTSPAYBATCH,DTSPAYORIFILE " & _
                                    "WHERE DTSPAYVIR.IDBATCH = DTSPAYBATCH.IDBATCH AND " & _
                                    "DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE " & _
                                    "AND DTSPAYORIFILE.IDJOB = ? " & _
                                    sb.ToString
            ' The IDJOB parameter stays appended for both executes and is removed only after the
            ' page query has run.
            o_Command.Parameters.Append(o_Command.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
            rs = o_Command.Execute()
            ' COUNT(*) returns one row even when nothing matches, so p_itotalRecords is set to 0
            ' in that case.
            If Not rs.EOF Then
                p_itotalRecords = CInt(rs.Fields("CNT").Value)
            End If
            rs.Close()
            rs = Nothing

            ' execute query
            o_Command.CommandText = "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY T." & _
                                        CheckSqlToken(p_oPayJobListParams.sortedcolumn, "^\w+$").ToUpper & " " & _
                                        If(p_oPayJobListParams.sortorder IsNot Nothing AndAlso p_oPayJobListParams.sortorder.Trim.ToUpper = "DESC", "DESC", "ASC") & _
                                        ") SQLROWNUM, T.* from (" & _
                                        "SELECT DTSPAYVIR.IDTRSVIR" & _
                                        ", DTSPAYVIR.VIR_TYPE" & _
                                        ", DTSPAYVIR.REFERENCE" & _
                                        ", DTSPAYVIR.ACCT_FROM" & _
                                        ", DTSPAYVIR.ACCT_TO" & _
                                        ", DTSPAYVIR.OP_DATE" & _
                                        ", DTSPAYVIR.AMOUNT" & _
                                        ", DTSPAYVIR.BANKEMET" & _
                                        ", DTSPAYVIR.CURRENCY_AMOUNT" & _
                                        ", DTSPAYVIR.EXECPRIORIT" & _
                                        ", DTSPAYVIR.MOTIF" & _
                                        " FROM DTSPAYVIR,DTSPAYBATCH,DTSPAYORIFILE" & _
                                        " WHERE DTSPAYVIR.IDBATCH = DTSPAYBATCH.IDBATCH" & _
                                        " AND DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE" & _
                                        " AND DTSPAYORIFILE.IDJOB = ? " & _
                                        sb.ToString & _
                                        ") T ) TAB " & _
                                        " WHERE TAB.SQLROWNUM BETWEEN " & _
                                        (CInt(p_oPayJobListParams.currentpage - 1) * _
                                         CInt(p_oPayJobListParams.pagesize) + 1).ToString & _
                                        " AND " & (CInt(p_oPayJobListParams.currentpage) * _
                                                   CInt(p_oPayJobListParams.pagesize)).ToString
            ' The sort column must be word characters only; it is uppercased and taken from the
            ' inner alias T, and a Nothing value throws. Sorting is DESC only when sortorder trims
            ' and uppercases to "DESC", otherwise ASC. Rows are numbered and the range runs from
            ' (page-1)*size+1 to page*size. For example, page 3 with size 20 keeps rows 41 to 60,
            ' and page 0 gives an empty range.
            rs = o_Command.Execute()
            o_Command.Parameters.Delete("IDJOB")

            ' Nullable text columns become "", and OP_DATE becomes an invariant "yyyy-MM-dd
            ' HH:mm:ss" string. IDTRSVIR, VIR_TYPE, AMOUNT and EXECPRIORIT are converted directly,
            ' so they are expected to be non-null.
            While Not rs.EOF
                Dim oPayTrn As PayTrn = New PayTrn

                oPayTrn.idtrs = CLng(rs.Fields("IDTRSVIR").Value)

                oPayTrn.typetrs = CInt(rs.Fields("VIR_TYPE").Value)

                oPayTrn.ref = If(rs.Fields("REFERENCE").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("REFERENCE").Value.ToString())

                oPayTrn.bicbank = If(rs.Fields("BANKEMET").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("BANKEMET").Value.ToString())

                oPayTrn.cptepayor = If(rs.Fields("ACCT_FROM").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("ACCT_FROM").Value.ToString())

                oPayTrn.cptepaye = If(rs.Fields("ACCT_TO").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("ACCT_TO").Value.ToString())

                oPayTrn.dateexec = If(rs.Fields("OP_DATE").Value Is DBNull.Value, _
                                  "", _
                                  CDate(rs.Fields("OP_DATE").Value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))

                oPayTrn.currency = If(rs.Fields("CURRENCY_AMOUNT").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("CURRENCY_AMOUNT").Value.ToString())

                oPayTrn.amount = CDec(rs.Fields("AMOUNT").Value)

                oPayTrn.urgt = CInt(rs.Fields("EXECPRIORIT").Value)

                oPayTrn.motif = If(rs.Fields("MOTIF").Value Is DBNull.Value, _
                                  "", _
                                  rs.Fields("MOTIF").Value.ToString())

                oLst.Add(oPayTrn)

                rs.MoveNext()
            End While

            rs.Close()
            rs = Nothing

            o_Command = Nothing
            ' Nothing was written, so the read transaction is simply rolled back before the
            ' connection closes.
            o_Conn.RollbackTrans()
            o_Conn.Close()
            o_Conn = Nothing

        Catch ex As Exception
            ' This is the same failure path as the relaunch method, with the 17011 prefix and the
            ' same single-stack-trace rule.
            FreeDbContext(rs, o_Command, o_Conn, iTransLevel)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[17011]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[17011]" + ex.Message)
            End If
        Finally
            sb = Nothing
        End Try

        Return oLst

    End Function

    ''' <summary>
    ''' Returns the value unchanged when it matches the pattern. A Nothing value or a non-match
    ''' throws ArgumentException with the offending value in the message, which the caller's Catch
    ''' reports under its own code.
    ''' </summary>
    Private Shared Function CheckSqlToken(ByVal p_strValue As String, ByVal p_strPattern As String) As String
        If p_strValue Is Nothing OrElse Not Regex.IsMatch(p_strValue, p_strPattern) Then
            Throw New ArgumentException("INVALID FILTER OR SORT VALUE [" & p_strValue & "]")
        End If
        Return p_strValue
    End Function

End Class

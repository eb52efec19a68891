' Moves payment transfers through file generation by way of a shared random marker. m_SetStatus
' (or m_SetStatusById for a single remittance) stamps the marker on the selected rows, and
' m_SetStatus also moves them to status 1008. m_IntermediateFileGeneration and
' m_FinalFileGeneration then run format works through CFFmtRun to produce the .int, .fin and .lin
' files on disk. m_UpdatePayment reads the .lin file, stores the zipped final file and one
' correlation row per line, and moves rows carrying status 1008 and the same marker to statuses 5
' and 8. Numeric values go through m_SqlNumber before being concatenated into SQL, and
' m_RunPowershellScript runs an external script and returns its output.
Imports ADODB
Imports System
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Diagnostics
Imports System.Globalization

Partial Public Class ImplCONSTITUTE
    Inherits ZALDALIN.BASE

    ''' <summary>
    ''' Builds one WHERE fragment over DTSPAYVIR and uses it in two updates. The first marks
    ''' remittances still at status 7 that contain a matching transfer. The second marks only the
    ''' matching transfers inside those remittances. The order is required: the second update finds
    ''' remittances by STATUS = 1008 and the marker, which only the first update sets.
    ''' </summary>
    Private Sub m_SetStatus(ByVal p_intType As Integer, ByRef p_oConnTrans As ADODB.Connection, ByVal p_strVpName As String, ByVal p_strProfilID As String, ByVal p_strBankEmet As String, ByVal p_strProfilName As String, ByVal p_strRandom As String, ByVal p_strBatchID As String, ByVal p_strIdJob As String, ByVal p_strParties As String, ByVal p_strPayMode As String)

        Dim strFilter As New StringBuilder(256)
        Dim oCmdTrans As New ADODB.Command

        Try
            InitCommand(oCmdTrans, True)
            ' Raises the timeout to at least 300 seconds but keeps a larger value from
            ' InitCommand: 120 becomes 300, while 600 stays 600.
            If oCmdTrans.CommandTimeout <= 300 Then oCmdTrans.CommandTimeout = 300
            oCmdTrans.ActiveConnection = p_oConnTrans

            If Debug Then
                Console.WriteLine("Preparing the transfers: (VpName, BankEmet, ProfilName, IdJob, Parties, Mode) = ({0},{1},{2},{3},{4},{5})", _
                p_strVpName, p_strBankEmet, p_strProfilName, p_strIdJob, p_strParties, p_strPayMode)
            End If

            ' The fragment starts at FROM so each update can put its own SELECT column in front of
            ' it. Only transfers at status 6 of the given type qualify.
            strFilter.Append(" FROM DTSPAYVIR WHERE VIR_TYPE=")
            strFilter.Append(p_intType)
            strFilter.Append(" AND STATUS=6 AND VPNAME=N'")
            ' A Nothing VpName is treated as an empty string, and single quotes are doubled so A'B
            ' becomes A''B. BankEmet has no such guard and must not be Nothing.
            strFilter.Append(If(p_strVpName, "").Replace("'", "''"))
            strFilter.Append("'")
            strFilter.Append(" AND IDPROFIL=")
            ' m_SqlNumber throws ArgumentException for a non-numeric profile ID; the Catch below
            ' reports it under code 11026.
            strFilter.Append(m_SqlNumber(p_strProfilID))
            strFilter.Append(" AND BANKEMET=N'")
            strFilter.Append(p_strBankEmet.Replace("'", "''"))
            strFilter.Append("'")

            ' Restricts transfers to batches whose original file belongs to the job. A blank or
            ' whitespace-only job ID skips this filter.
            If Not String.IsNullOrWhiteSpace(p_strIdJob) Then
                strFilter.Append(" AND IDBATCH IN (")
                strFilter.Append("SELECT DTSPAYBATCH.IDBATCH FROM DTSPAYBATCH, DTSPAYORIFILE WHERE DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE AND DTSPAYORIFILE.IDJOB = '")
                strFilter.Append(p_strIdJob.Replace("'", "''"))
                strFilter.Append("')")
            End If


            ' The batch filter is independent of the job filter, so when both are given a transfer
            ' must satisfy both.
            If Not String.IsNullOrWhiteSpace(p_strBatchID) Then
                strFilter.Append(" AND IDBATCH=")
                strFilter.Append(m_SqlNumber(p_strBatchID))
            End If

            ' The comparison is case-sensitive, so "payor" matches no branch. Any unmatched mode
            ' adds no party filter. When a mode does match, p_strParties must not be Nothing.
            If String.Compare(p_strPayMode, "PAYOR") = 0 Then
                strFilter.Append(" AND PAYEUR = N'")
                strFilter.Append(p_strParties.Replace("'", "''"))
                strFilter.Append("'")
            ElseIf String.Compare(p_strPayMode, "PAYEE") = 0 Then
                strFilter.Append(" AND PAYE = N'")
                strFilter.Append(p_strParties.Replace("'", "''"))
                strFilter.Append("'")
            ElseIf String.Compare(p_strPayMode, "APPLICANT") = 0 Then
                strFilter.Append(" AND DONORDRE = N'")
                strFilter.Append(p_strParties.Replace("'", "''"))
                strFilter.Append("'")
            End If

            ' 1008 is the status value for stage 'payment constitution'
            oCmdTrans.CommandText = " UPDATE DTSPAYREMISE SET STATUS = 1008, RANDOM = " + m_SqlNumber(p_strRandom) + " WHERE IDREMISE in ( " & _
                                    "SELECT IDREMISE " + strFilter.ToString & " ) AND STATUS = 7 "
            ' adExecuteNoRecords tells ADO not to build a recordset for these updates.
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            oCmdTrans.CommandText = " UPDATE DTSPAYVIR SET STATUS = 1008, RANDOM = " + m_SqlNumber(p_strRandom) + " WHERE IDREMISE in ( SELECT IDREMISE FROM DTSPAYREMISE WHERE STATUS = 1008 AND RANDOM = " + m_SqlNumber(p_strRandom) + " ) AND IDTRSVIR IN ( SELECT IDTRSVIR " + strFilter.ToString & ")"
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            ' The warning logs only the job ID and message, even when the failure came from
            ' another filter value.
            Me.WriteEventLog("DTSPAY", "[11026] Update Payment Status for idjob [" & p_strIdJob & "] : [" & ex.Message & "]", EventLogEntryType.Warning)
            ' The first failure to reach this point attaches the stack trace inside an HTML
            ' comment and sets WriteStackTrace. Nothing here resets the flag, so later failures
            ' carry only the message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11026]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11026]" + ex.Message)
            End If

        Finally
            ' Only the command reference is dropped; the connection belongs to the caller and
            ' stays open.
            If Not oCmdTrans Is Nothing Then oCmdTrans = Nothing
            strFilter = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Derives the .fin and .lin paths from the intermediate path and runs the caller's project and
    ''' work to create both. For example, C:\Temp\ab12.int gives C:\Temp\ab12.fin and
    ''' C:\Temp\ab12.lin. Both paths return through ByRef, and the method fails unless both files
    ''' exist afterwards.
    ''' </summary>
    Private Sub m_FinalFileGeneration(ByVal BankEmet As String,
                                      ByVal p_strProjetName As String,
                                      ByVal p_strWorkName As String,
                                      ByVal NameofProfil As String,
                                      ByVal IntermediaryFileName As String,
                                      ByRef FinalFileName As String,
                                      ByRef LinkFileName As String,
                                      ByVal p_strCSet As String,
                                      ByRef IFmtRun As CFFMTMODLib.CFFmtRun)

        Dim apiStr As String
        Dim strFMTErrorString As String = ""
        Dim strFMTeXTraceString As String = ""

        Try
            ' The last three characters are replaced whatever they are, so the name must be at
            ' least three characters long.
            FinalFileName = (IntermediaryFileName.Substring(0, IntermediaryFileName.Length - 3)) & "fin"
            LinkFileName = (IntermediaryFileName.Substring(0, IntermediaryFileName.Length - 3)) & "lin"

            ' Each argument is wrapped in quotes so paths containing spaces stay single arguments,
            ' for example "C:\Temp\ab12.int" "-outputfile:C:\Temp\ab12.fin".
            apiStr = " " & """" & (IntermediaryFileName) & """"
            apiStr = apiStr & " """ & "-outputfile:" & FinalFileName & """"
            apiStr = apiStr & " """ & "-linkfile:" & LinkFileName & """"
            apiStr = apiStr & " """ & "-cset:" & p_strCSet & """"
            apiStr = apiStr & " -transcoconnection:" & """" & Dsn_Fi.Replace("""", "\""") & """"

            If Debug Then
                ' Quotes inside the DSN are escaped as \" to keep it one argument; masks the
                ' Password=\"...\" values before the parameters reach the console.
                Console.WriteLine("ApiFmt Parameters :" + System.Text.RegularExpressions.Regex.Replace(apiStr, "(Password\s*=\\""[^"";]+\\"")", "Password=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
            End If

            '--- Run API format.
            Dim apiTimeOut As Integer
            ' A 10-second timeout and priority 0 are handed to FMTWorkExecute. The priority first
            ' goes through UpdateWorkType for both work types.
            apiTimeOut = 10
            Dim execPriority As Integer
            execPriority = 0

            Me.UpdateWorkType(execPriority, CFFMTMODLib.FMTWKWorkTypeConstant.FMTWorkAnyCustom, False)
            Me.UpdateWorkType(execPriority, CFFMTMODLib.FMTWKWorkTypeConstant.FMTWorkAnyProcess, False)

            ' A nonzero return signals failure and fills strFMTErrorString. The trace is read
            ' afterwards in every case so that any error report can include it.
            If IFmtRun.FMTWorkExecute("DTS", p_strProjetName, p_strWorkName, apiStr, "", False, apiTimeOut, execPriority) <> 0 Then
                Dim FmtRetCode As Integer
                IFmtRun.FMTGetErrorString(strFMTErrorString, FmtRetCode)
            End If
            strFMTeXTraceString = IFmtRun.FMTReadTraceEx()

            ' The file checks also catch a run that returns 0 but writes nothing. Messages are
            ' appended, so both missing files can show up in one error.
            If Not IO.File.Exists(FinalFileName) Then
                strFMTErrorString += "[Final file was not created.]"
            End If

            If Not IO.File.Exists(LinkFileName) Then
                strFMTErrorString += "[Link file was not created.]"
            End If

            ' Any collected text, whether from the format engine or from the file checks, becomes
            ' a single error carrying the trace.
            If Not String.IsNullOrEmpty(strFMTErrorString) Then
                RaiseComException("Error [" & strFMTErrorString & "] Trace [" & strFMTeXTraceString & "]")
            End If
        Catch ex As Exception
            ' Failures are reported under code 11028 using the same stack-trace flag rule as
            ' m_SetStatus.
            If Debug Then
                Console.WriteLine("[11028]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            End If
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11028]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11028]" + ex.Message)
            End If

        Finally
            apiStr = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Creates a temporary .int file in the system temp folder and has work p_strApiFmtWork of
    ''' project DTSPAY fill it. Returns the file's path. The function value starts empty, so any
    ''' exit without reaching the Return yields "".
    ''' </summary>
    Private Function m_IntermediateFileGeneration(
                              ByVal BankEmet As String,
                              ByVal Vpname As String,
                              ByVal Parties As String,
                              ByVal ProfilID As String,
                              ByVal Xxformatcode As String,
                              ByVal Xxformatregime As String,
                              ByVal Xxsameexecutiondate As String,
                              ByVal Xxsamecurrency As String,
                              ByVal RemiseID As String,
                              ByVal p_strApiFmtWork As String,
                              ByVal p_varDebittype As Integer,
                              ByVal p_strRandom As String,
                              ByVal p_strPrefix As String,
                              ByRef IFmtRun As CFFMTMODLib.CFFmtRun,
                              ByVal p_strPayMode As String) As String

        Dim TmpFileName As String = ""
        Dim apiStr As String = ""
        Dim strFMTErrorString As String = ""
        Dim strFMTeXTraceString As String = ""
        m_IntermediateFileGeneration = ""

        Try
            TmpFileName = Get_TempFileName(System.IO.Path.GetTempPath(), p_strPrefix, "int")
            ' The fifteen quoted arguments are positional: DSN, temp file, bank, VpName, parties,
            ' profile, three format flags, currency flag, remittance, debit type, marker, DSN
            ' type, pay mode. Reordering them changes their meaning to the work.
            apiStr = "" & """" & Dsn_Fi.Replace("""", "\""") & """" + " "
            apiStr = apiStr & """" & TmpFileName & """" + " "
            apiStr = apiStr & """" & BankEmet & """" + " "
            apiStr = apiStr & """" & Vpname & """" + " "
            apiStr = apiStr & """" & Parties & """" + " "
            apiStr = apiStr & """" & ProfilID & """" + " "
            apiStr = apiStr & """" & Xxformatcode & """" + " "
            apiStr = apiStr & """" & Xxformatregime & """" + " "
            apiStr = apiStr & """" & Xxsameexecutiondate & """" + " "
            apiStr = apiStr & """" & Xxsamecurrency & """" + " "
            apiStr = apiStr & """" & RemiseID & """" + " "
            ' The integer debit type is turned into text by concatenation and quoted like the
            ' other arguments.
            apiStr = apiStr & """" & p_varDebittype & """" + " "
            apiStr = apiStr & """" & p_strRandom & """" + " "
            apiStr = apiStr & """" & Dsn_FiType & """" + " "
            apiStr = apiStr & """" & p_strPayMode & """"

            If Debug Then
                Console.WriteLine("ApiFmt Parameters :" + System.Text.RegularExpressions.Regex.Replace(apiStr, "(Password\s*=\\""[^"";]+\\"")", "Password=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
            End If
            '--- Run API format.
            Dim apiTimeOut As Integer
            apiTimeOut = 10
            Dim execPriority As Integer
            execPriority = 0

            Me.UpdateWorkType(execPriority, CFFMTMODLib.FMTWKWorkTypeConstant.FMTWorkAnyCustom, False)
            Me.UpdateWorkType(execPriority, CFFMTMODLib.FMTWKWorkTypeConstant.FMTWorkAnyProcess, False)

            ' The project name is fixed to DTSPAY here, whereas m_FinalFileGeneration takes it
            ' from the caller.
            If IFmtRun.FMTWorkExecute("DTS", "DTSPAY", p_strApiFmtWork, apiStr, "", False, apiTimeOut, execPriority) <> 0 Then
                Dim FmtRetCode As Integer
                IFmtRun.FMTGetErrorString(strFMTErrorString, FmtRetCode)
            End If
            strFMTeXTraceString = IFmtRun.FMTReadTraceEx()

            ' Checks the file the work was asked to write, because a zero return alone does not
            ' prove the file was produced.
            If Not IO.File.Exists(TmpFileName) Then
                strFMTErrorString += "[Intermediate file was not created.]"
            End If

            If Not String.IsNullOrEmpty(strFMTErrorString) Then
                RaiseComException("Error [" & strFMTErrorString & "] Trace [" & strFMTeXTraceString & "]")
            End If

            ' Return captures the path before Finally runs, so clearing TmpFileName there does not
            ' change the returned value.
            Return TmpFileName

        Catch ex As Exception
            If Debug Then
                Console.WriteLine("[11027]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            End If
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11027]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11027]" + ex.Message)
            End If

        Finally
            TmpFileName = Nothing
            apiStr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads the .lin file line by line. On the first line it stores the zipped final file once in
    ''' DTSPAYGENFILE and writes a Base64 copy to disk. Every line adds a DTSPAYCORRID row. Finally,
    ''' rows marked with status 1008 and this marker move to status 5 for remittances and 8 for
    ''' transfers. An empty link file stores nothing but still advances the statuses.
    ''' </summary>
    Private Sub m_UpdatePayment(ByRef p_oConnTrans As ADODB.Connection,
                                ByVal p_strRandom As String,
                                ByVal p_strVpname As String,
                                ByVal p_strBankEmet As String,
                                ByVal p_strProfilName As String,
                                ByVal LinkFileName As String,
                                ByVal FinalFileName As String,
                                ByVal p_strIdJob As String,
                                ByRef p_strFinalFileBase64Zip As String,
                                ByRef p_strCorrFileID As String)

        Dim oCmdTrans As New ADODB.Command
        Dim oStream As New ADODB.Stream
        Dim strLine As String = ""
        Dim strSql As New StringBuilder(512)
        Dim LineCount As Integer = 0
        Dim binCntt() As Byte = Nothing

        Try
            p_strCorrFileID = ""
            ' The .data path is returned through ByRef. For example, C:\Temp\ab12.fin becomes
            ' C:\Temp\ab12.data; Replace acts on every ".fin" in the path.
            p_strFinalFileBase64Zip = FinalFileName.Replace(".fin", ".data")

            InitCommand(oCmdTrans, True)
            If oCmdTrans.CommandTimeout <= 300 Then oCmdTrans.CommandTimeout = 300
            oCmdTrans.ActiveConnection = p_oConnTrans

            ' The link file is read as UTF-8 with CRLF line ends; ReadText(-2) returns one line
            ' per call.
            oStream.Charset = "utf-8"
            oStream.LineSeparator = LineSeparatorEnum.adCRLF
            oStream.Open()
            oStream.LoadFromFile(LinkFileName)

            While Not oStream.EOS
                strLine = oStream.ReadText(-2)

                ' Lines are fixed-width. Columns 0-13 hold the file ID, 14-24 the transfer, 25-35
                ' the remittance, 36-49 the interchange, 50-65 the message, 66-81 the reference
                ' and 82-91 the position. A line shorter than 92 characters throws.
                p_strCorrFileID = strLine.Substring(0, 14).Trim
                ' Only the first line triggers storage of the file, so DTSPAYGENFILE gets the file
                ' ID read from that line.
                If LineCount = 0 Then
                    binCntt = Me.Zip(IO.File.ReadAllText(FinalFileName))

                    strSql.Append("INSERT INTO DTSPAYGENFILE (RECDATE,IDFIC,IDJOB,FILEDATA) VALUES ({fn now()},?,?,?)")
                    ' The file ID is parsed with the current culture and bound as numeric with
                    ' precision 16 and scale 0.
                    oCmdTrans.Parameters.Append(oCmdTrans.CreateParameter("IDFIC", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 0, Long.Parse(p_strCorrFileID)))
                    oCmdTrans.Parameters(0).NumericScale = 0
                    oCmdTrans.Parameters(0).Precision = 16
                    oCmdTrans.Parameters.Append(oCmdTrans.CreateParameter("IDJOB", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strIdJob))
                    oCmdTrans.Parameters.Append(oCmdTrans.CreateParameter("FILEDATA", ADODB.DataTypeEnum.adLongVarBinary, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, binCntt))

                    oCmdTrans.CommandText = strSql.ToString
                    ' Clearing the builder lets the correlation SQL below start from an empty
                    ' buffer.
                    strSql.Remove(0, strSql.Length)
                    oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

                    ' The bound parameters are removed so later executions of the same command,
                    ' which use plain SQL with no placeholders, do not carry them.
                    oCmdTrans.Parameters.Delete("IDFIC")
                    oCmdTrans.Parameters.Delete("IDJOB")
                    oCmdTrans.Parameters.Delete("FILEDATA")
                    ' The .data file holds Base64 of the zipped bytes, the same bytes stored in
                    ' FILEDATA.
                    File.WriteAllText(p_strFinalFileBase64Zip, System.Convert.ToBase64String(binCntt))
                    Array.Clear(binCntt, 0, binCntt.Length)
                    binCntt = Nothing
                End If

                ' Numeric fields go through m_SqlNumber and text fields have their quotes doubled
                ' before being built into the INSERT.
                strSql.Append("INSERT INTO DTSPAYCORRID (IDFIC,IDTRSVIR,IDREMISE,IDINTERCHANGE,IDMESSAGE,REFERENCE,IDTRSPOS) VALUES (")
                strSql.Append(m_SqlNumber(p_strCorrFileID))
                strSql.Append(",")
                strSql.Append(m_SqlNumber(strLine.Substring(14, 11).Trim))
                strSql.Append(",")
                strSql.Append(m_SqlNumber(strLine.Substring(25, 11).Trim))
                strSql.Append(",N'")
                strSql.Append(strLine.Substring(36, 14).Trim.Replace("'", "''"))
                strSql.Append("',N'")
                strSql.Append(strLine.Substring(50, 16).Trim.Replace("'", "''"))
                strSql.Append("',N'")
                strSql.Append(strLine.Substring(66, 16).Trim.Replace("'", "''"))
                strSql.Append("',")
                strSql.Append(m_SqlNumber(strLine.Substring(82, 10).Trim))
                strSql.Append(")")

                oCmdTrans.CommandText = strSql.ToString
                strSql.Remove(0, strSql.Length)
                oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                LineCount += 1

            End While
            oStream.Close()
            oStream = Nothing

            ' 5 is the status value for stage 'final file generated'
            oCmdTrans.CommandText = "INSERT INTO DTSPAYSTATUS_REMISE(IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,CAUSE) SELECT IDREMISE,5,{fn now()},'$SYSTEM$','$SYSTEM$',null FROM DTSPAYREMISE WHERE STATUS = 1008 AND RANDOM = " + m_SqlNumber(p_strRandom)
            ' The history row must be inserted before the update that follows, because both select
            ' on STATUS = 1008 and the marker. After the move to 5, this SELECT would find
            ' nothing.
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            oCmdTrans.CommandText = "UPDATE DTSPAYREMISE SET STATUS=5 WHERE STATUS = 1008 AND RANDOM = " + m_SqlNumber(p_strRandom)
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            oCmdTrans.CommandText = "INSERT INTO DTSPAYSTATUS_VIR(IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE,CAUSE,IDCAUSE) SELECT IDTRSVIR,8,{fn now()},'$SYSTEM$','$SYSTEM$',null,null,null,null,null,null FROM DTSPAYVIR WHERE STATUS = 1008 AND RANDOM = " + m_SqlNumber(p_strRandom)
            ' Same ordering for transfers: history at 8 is recorded while the rows still carry
            ' status 1008.
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            oCmdTrans.CommandText = "UPDATE DTSPAYVIR SET STATUS=8,STATUS_DATE={fn now()},STATUS_VUNAME='$SYSTEM$',STATUS_FULLVUNAME='$SYSTEM$' WHERE STATUS = 1008 AND RANDOM = " + m_SqlNumber(p_strRandom)
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

        Catch ex As Exception
            ' Failures are logged as warnings and reported under code 11029.
            Me.WriteEventLog("DTSPAY", "[11029] Update Payment Status for idjob [" & p_strIdJob & "] : [" & ex.Message & "]", EventLogEntryType.Warning)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11029]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11029]" + ex.Message)
            End If

        Finally
            If Not oCmdTrans Is Nothing Then oCmdTrans = Nothing
            ' If reading failed partway, the stream may still be open, so it is closed here.
            If Not oStream Is Nothing Then
                If oStream.State = ObjectStateEnum.adStateOpen Then
                    oStream.Close()
                End If
                oStream = Nothing
            End If
            strSql = Nothing
            strLine = Nothing
            ' Clears any zipped bytes left when a failure happened between zipping and the normal
            ' clear.
            If Not binCntt Is Nothing Then
                Array.Clear(binCntt, 0, binCntt.Length)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Stamps the marker on one remittance and all of its transfers inside its own transaction on
    ''' the caller's connection. Unlike m_SetStatus, it applies no status condition and changes no
    ''' status.
    ''' </summary>
    Private Sub m_SetStatusById(ByRef p_oConnTrans As ADODB.Connection,
                                ByVal p_strVpName As String,
                                ByVal p_strIdRemise As String,
                                ByVal p_strBankEmet As String,
                                ByVal p_strRandom As String,
                                ByVal p_strProfilName As String)

        Dim oCmdTrans As New ADODB.Command
        Dim intTransTmp As Integer = 0

        Try
            InitCommand(oCmdTrans, True)
            If oCmdTrans.CommandTimeout <= 300 Then oCmdTrans.CommandTimeout = 300
            oCmdTrans.ActiveConnection = p_oConnTrans

            Dim intTentative As Integer = 0
            'BeginTrans bloque pendant 30 secondes
            While intTentative < 3
                Try
                    ' BeginTrans returns the nesting level, so a nonzero value means a transaction
                    ' was started. The Catch relies on this to decide whether to roll back.
                    intTransTmp = p_oConnTrans.BeginTrans()
                    ' Setting the counter to 3 ends the loop on success.
                    intTentative = 3
                Catch ex As Exception
                    ' After three failures the loop exits with intTransTmp still 0, so the Catch
                    ' below skips the rollback.
                    intTentative += 1
                    If Debug Then
                        Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fffffff") + "m_UpdatePayment error: " + ex.Message)
                    End If
                    WriteEventLog("DTSPAY", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fffffff") + "m_UpdatePayment error: " + ex.Message, EventLogEntryType.Error)
                    ' Waits 5 seconds between attempts, adding up to 15 seconds of sleep over
                    ' three failures.
                    Thread.Sleep(5000)
                End Try
            End While

            If Debug Then
                Console.WriteLine("Preparing the transfers: (VpName, BankEmet, ProfilName, IdRemise) = ({0},{1},{2},{3})", _
                p_strVpName, p_strBankEmet, p_strProfilName, p_strIdRemise)
            End If

            oCmdTrans.CommandText = " UPDATE DTSPAYREMISE SET RANDOM = " + m_SqlNumber(p_strRandom) + " WHERE IDREMISE = " + m_SqlNumber(p_strIdRemise)
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            oCmdTrans.CommandText = " UPDATE DTSPAYVIR SET RANDOM = " + m_SqlNumber(p_strRandom) + " WHERE IDREMISE = " + m_SqlNumber(p_strIdRemise)
            oCmdTrans.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            p_oConnTrans.CommitTrans()

        Catch ex As Exception
            ' Rolls back only when the connection is open and BeginTrans succeeded.
            If Not p_oConnTrans Is Nothing AndAlso p_oConnTrans.State = ObjectStateEnum.adStateOpen AndAlso intTransTmp <> 0 Then p_oConnTrans.RollbackTrans()
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[11030]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[11030]" + ex.Message)
            End If

        Finally
            If Not oCmdTrans Is Nothing Then oCmdTrans = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Accepts optional surrounding whitespace, a sign and a decimal point in invariant culture,
    ''' and returns only digits, a sign and a point. For example, " 0012 " gives "12", "-3.50" keeps
    ''' its scale as "-3.50", and "1,000", "1e3" or Nothing throw ArgumentException.
    ''' </summary>
    Private Function m_SqlNumber(ByVal p_strValue As String) As String
        Dim decValue As Decimal
        If p_strValue Is Nothing OrElse Not Decimal.TryParse(p_strValue.Trim(), NumberStyles.Integer Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, decValue) Then
            Throw New ArgumentException("Invalid numeric value [" & p_strValue & "]")
        End If
        Return decValue.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs powershell.exe with -File and the quoted script path, appending p_strArgs verbatim.
    ''' Returns standard output only when the exit code is 0 and standard error is blank, so any
    ''' text on standard error, even a warning, counts as failure.
    ''' </summary>
    Private Function m_RunPowershellScript(ByVal p_strFile As String, ByVal p_strArgs As String) As String
        Dim script As Process
        Dim exitCode As Integer
        Dim Result As String = ""
        Dim strStderr As String = ""
        Dim ReturnValue As String = ""
        m_RunPowershellScript = ""

        Try
            If Debug Then
                ' Logged before the process starts, so the Output and Error placeholders are
                ' always empty here.
                Console.WriteLine("Run Script [{0}] Args [{1}] Output [{2}] Error[{3}]", p_strFile, p_strArgs, Result, strStderr)
            End If
            Trace.TraceInformation("Run Script [{0}] Args [{1}] Output [{2}] Error[{3}]", p_strFile, p_strArgs, Result, strStderr)

            script = Process.Start(New ProcessStartInfo("powershell.exe", String.Format("-File ""{0}"" {1}", p_strFile, p_strArgs)) With {.CreateNoWindow = True,
                                                                                                                                      .UseShellExecute = False,
                                                                                                                                      .RedirectStandardOutput = True,
                                                                                                                                      .RedirectStandardError = True})
            ' Standard error is drained asynchronously while standard output is read, so a full
            ' buffer on either pipe cannot stall the child process.
            Dim errTask = script.StandardError.ReadToEndAsync()
            Result = script.StandardOutput.ReadToEnd()
            strStderr = errTask.Result
            script.WaitForExit()
            exitCode = script.ExitCode
            script.Close()
            ' The error message includes the standard error text but not the exit code.
            If exitCode <> 0 Or Not String.IsNullOrWhiteSpace(strStderr) Then
                RaiseComException("Run script " & p_strFile & " Error [" & strStderr & "]")
            Else
                ReturnValue = Result
            End If
            Return ReturnValue

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[2036]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[2036]" & ex.Message)
            End If

        Finally
            ReturnValue = Nothing
            Result = Nothing
            strStderr = Nothing
        End Try
    End Function

End Class

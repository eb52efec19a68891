' Moves bank files through the end of their workflow and prepares split files for formatting.
' m_SplitFile reads a modification file and its matching error file in lockstep, routing each data
' row into numbered part files keyed by operation date and, optionally, urgency, and collects the
' part paths in a list. m_GenLinkFile takes such a list and runs one formatter work per entry
' against the parent file, passing the entry's .err file (the kind m_SplitFile writes) and
' expecting a .out link file back. DropOut and EndWorkFlow each open their own ADODB connection on
' Dsn_Fi and move a DTSAFBANKFILE row to a final status, raising a COM exception when no row was
' updated. EndWorkFlow also delivers the stored file content, either to a folder or as a JSON
' payload to a sender, inside the same transaction as its status update.
Imports ADODB
Imports ZALDALIN.COMMON
Imports ZALDALIN.LZMA
Imports System.IO
Imports System.Text
Imports System.Convert
Imports System.Security.Cryptography.X509Certificates

Partial Public Class ImplMANAGEFILE
    Inherits BASE


    ''' <summary>
    ''' For each path in p_lstModFile, runs work p_strWork of project p_strProject through one
    ''' CFFmtRun session and expects "&lt;path&gt;.out" as the link file; the first error or missing
    ''' output raises a COM exception and ends the loop.
    ''' </summary>
    Private Sub m_GenLinkFile(ByVal p_strSep As String, ByVal p_lstModFile As List(Of String), ByVal p_strParentFilePath As String, ByRef p_oConnClint As ADODB.Connection, ByVal p_strProject As String, ByVal p_strWork As String)
        Dim m_binUnicode = True ' because for new file, unicode is always used !
        ' m_binUnicode stays True only if the parent file starts with the UTF-8 byte order mark EF
        ' BB BF.
        Using oFileStream As New FileStream(p_strParentFilePath, FileMode.Open, FileAccess.Read)
            ' The buffer has five elements but four bytes are read; a file shorter than three
            ' bytes leaves zeros, which fail the mark test, so it counts as non-Unicode.
            Dim arrByte(4) As Byte
            oFileStream.Read(arrByte, 0, 4)
            If (arrByte(0) <> &HEF OrElse arrByte(1) <> &HBB OrElse arrByte(2) <> &HBF) Then
                m_binUnicode = False
            End If
        End Using

        Dim m_oCFFmtRun As New CFFMTMODLib.CFFmtRun
        Dim m_iFmtCnx As Integer
        ' Guards the Finally: if Open or FMTConnect throws, no disconnect is attempted on a handle
        ' that was never obtained.
        Dim m_blnFmtConnected As Boolean = False
        Try
        ' p_oConnClint is passed ByRef and opened here on Dsn_Fi; this method only disconnects the
        ' formatter session and does not close the connection.
        p_oConnClint.Open(Dsn_Fi)
        m_oCFFmtRun.ActiveConnection = p_oConnClint
        m_iFmtCnx = m_oCFFmtRun.FMTConnect("DTS")
        m_blnFmtConnected = True

        Dim m_iCharset = 10
        Dim m_iWorkType = 0
        For I As Int32 = 0 To p_lstModFile.Count - 1
            Dim m_strLinkFile As String = p_lstModFile(I) & ".out"
            ' Without a byte order mark, an empty link file is created (or an existing one
            ' truncated) before the run, so for such parents the existence test after the run is
            ' met by this file.
            If Not m_binUnicode Then
                Using m_oFileStream = File.Create(m_strLinkFile)

                End Using
            End If

            Dim m_strFMTErrorMsg As String = ""
            Dim m_strFMTTrace As String = ""

            ' Arguments are positional and space-separated: parent file, link file, error file, Y,
            ' the separator, PASDEVISU, then the named switches. Example for entry C:\w\m.0 with
            ' separator ; gives "parent" "C:\w\m.0.out" "C:\w\m.0.err" Y ; PASDEVISU
            ' /AFMODIF:"C:\w\m.0" followed by the connection switch.
            Dim m_strParam As String = " """ & p_strParentFilePath & """"
            m_strParam &= " """ & m_strLinkFile & """"
            m_strParam &= " """ & p_lstModFile(I) & ".err"""
            m_strParam &= " Y "
            m_strParam &= " " & p_strSep & " "
            m_strParam &= " PASDEVISU"
            m_strParam &= " /AFMODIF:""" & p_lstModFile(I) & """"
            ' Double quotes inside the DSN are escaped as \" so the connection string stays one
            ' quoted argument.
            m_strParam &= " -transcoconnection:""" & Dsn_Fi.Replace("""", "\""") & """"

            ' Both flags are set to False before each run; m_iWorkType is declared outside the
            ' loop and is not reset between entries.
            UpdateWorkType(m_iWorkType, WorkType.ERROROUT, False)
            UpdateWorkType(m_iWorkType, WorkType.TRACE, False)

            Dim m_iWorkNum = m_oCFFmtRun.FMTWorkExecute("DTS", p_strProject, p_strWork, m_strParam, "", False, m_iCharset, m_iWorkType)
            ' A nonzero return counts as failure and fills m_strFMTErrorMsg with the formatter's
            ' error text; the trace is read in every case so it can go with the error.
            If m_iWorkNum <> 0 Then
                Dim m_iCount As Int32
                m_oCFFmtRun.FMTGetErrorString(m_strFMTErrorMsg, m_iCount)
            End If

            m_strFMTTrace = m_oCFFmtRun.FMTReadTraceEx()

            ' A run that reported no error but left no link file still counts as an error.
            If Not File.Exists(m_strLinkFile) Then
                m_strFMTErrorMsg &= "[Link file was not created (split).]"
            End If

            ' Raising here skips the remaining entries; the Finally still disconnects.
            If (Not String.IsNullOrEmpty(m_strFMTErrorMsg)) Then
                RaiseComException("Error [" & m_strFMTErrorMsg & "] Trace [" & m_strFMTTrace & "] (split)")
            End If
        Next
        Finally
            If m_blnFmtConnected Then m_oCFFmtRun.FMTDisconnect(m_iFmtCnx)
        End Try
    End Sub ' ******************** END OF SUB m_GenLinkFile ***************************

    ''' <summary>
    ''' Splits a modification file and its parallel error file into parts, one per distinct key:
    ''' field 2 (DATEOPE) for split type DATEOP, fields 2 and 4 for DATEOP_AND_URGT. Each new part
    ''' path p_strModFilePath.N is appended to p_lstModFile, gets a matching .err file, and both
    ''' parts begin with their file's header line.
    ''' </summary>
    Private Sub m_SplitFile(ByVal p_strModFilePath As String, ByVal p_strSep As String, ByRef p_lstModFile As List(Of String), ByVal p_strErrFilePath As String, ByVal p_strSplitType As String)
        Dim m_oModifTab As New DataTable("ModifTab")
        Dim m_oColumn As DataColumn = Nothing
        Dim m_oRowsFound() As DataRow
        Dim m_oRow As DataRow = Nothing
        ' DATEOP_AND_URGT also sets the date flag, so URGENT is only ever used together with
        ' DATEOPE.
        Dim m_binSplitDateOPE As Boolean = p_strSplitType = "DATEOP" OrElse p_strSplitType = "DATEOP_AND_URGT"
        Dim m_binSplitDateOPEandURGENT As Boolean = p_strSplitType = "DATEOP_AND_URGT"
        Dim m_oDictWriteModif As New Dictionary(Of String, StreamWriter)
        Dim m_oDictWriteErr As New Dictionary(Of String, StreamWriter)

        Try
            ' ModifTab maps each key seen so far to its part file name; FILENAME always exists,
            ' the key columns only for the chosen split type.
            With m_oModifTab
                m_oColumn = New DataColumn("FILENAME")
                m_oColumn.DataType = System.Type.GetType("System.String")
                m_oModifTab.Columns.Add(m_oColumn)
                m_oColumn = Nothing

                If (m_binSplitDateOPE) Then
                    m_oColumn = New DataColumn("DATEOPE")
                    m_oColumn.DataType = System.Type.GetType("System.String")
                    m_oModifTab.Columns.Add(m_oColumn)
                End If

                If (m_binSplitDateOPEandURGENT) Then
                    m_oColumn = New DataColumn("URGENT")
                    m_oColumn.DataType = System.Type.GetType("System.String")
                    m_oModifTab.Columns.Add(m_oColumn)
                End If
            End With

            ' Both readers detect encoding from a byte order mark; reading in lockstep means line
            ' N of the error file goes to the same part as line N of the modification file.
            Using oReadModif As StreamReader = New StreamReader(p_strModFilePath, True), oReadErr As StreamReader = New StreamReader(p_strErrFilePath, True)
                Dim strLine As String = ""
                Dim strHeader As String = ""
                Dim binLine1 As Boolean = True
                Dim strLineErr As String = ""
                Dim strHeaderErr As String = ""
                Dim oBuilder As StringBuilder = New StringBuilder("", 512)
                Dim intFileNum As Int32 = 0

                ' The first line of each file is kept as header and repeated at the top of every
                ' part.
                strLine = oReadModif.ReadLine
                strLineErr = oReadErr.ReadLine
                While (strLine IsNot Nothing)
                    If Not binLine1 Then
                        ' Fields are zero-based, so index 2 is the third field; for an enabled
                        ' split type a line with too few fields throws when its key is read.
                        Dim aSplit() As String = strLine.Split(New String() {p_strSep}, StringSplitOptions.None)
                        Dim oFilter As String
                        Dim strDateOPE As String = ""

                        If (m_binSplitDateOPE) Then
                            strDateOPE = aSplit(2)
                            oBuilder.Append("DATEOPE = '")
                            oBuilder.Append(strDateOPE)
                            oBuilder.Append("'")
                        End If

                        Dim strURGENT As String = ""
                        If (m_binSplitDateOPEandURGENT) Then
                            strURGENT = aSplit(4)
                            oBuilder.Append(" AND URGENT = '")
                            oBuilder.Append(strURGENT)
                            oBuilder.Append("'")
                        End If

                        ' Example: DATEOP_AND_URGT with fields A and N gives DATEOPE = 'A' AND
                        ' URGENT = 'N'. With any other split type the filter is empty, Select
                        ' returns every row, and after the first data line all lines land in part
                        ' .0.
                        oFilter = oBuilder.ToString

                        With m_oModifTab
                            m_oRowsFound = .Select(oFilter)

                            ' First line for this key: new row, new part number, new writers,
                            ' header before the line. Example: keys (A,N), (B,N), (A,N) go to
                            ' parts .0, .1, then .0 again.
                            If m_oRowsFound.Length = 0 Then
                                m_oRow = .NewRow
                                If (m_binSplitDateOPE) Then
                                    m_oRow("DATEOPE") = aSplit(2)
                                End If
                                If (m_binSplitDateOPEandURGENT) Then
                                    m_oRow("URGENT") = aSplit(4)
                                End If
                                m_oRow("FILENAME") = p_strModFilePath & "." & intFileNum.ToString

                                ' intFileNum advances only when the name is new to p_lstModFile.
                                If Not p_lstModFile.Contains(p_strModFilePath & "." & intFileNum.ToString) Then
                                    p_lstModFile.Add(p_strModFilePath & "." & intFileNum.ToString)
                                    intFileNum += 1
                                End If

                                ' File.CreateText overwrites any existing file of that name; the
                                ' writer is cached so later lines with the same key append to it.
                                If Not m_oDictWriteModif.ContainsKey(m_oRow("FILENAME").ToString) Then
                                    Dim oStreamWriter As StreamWriter = File.CreateText(m_oRow("FILENAME").ToString)
                                    m_oDictWriteModif.Add(m_oRow("FILENAME").ToString, oStreamWriter)
                                End If

                                If Not m_oDictWriteErr.ContainsKey(m_oRow("FILENAME").ToString & ".err") Then
                                    Dim oStreamWriterErr As StreamWriter = File.CreateText(m_oRow("FILENAME").ToString & ".err")
                                    m_oDictWriteErr.Add(m_oRow("FILENAME").ToString & ".err", oStreamWriterErr)
                                End If

                                m_oDictWriteModif(m_oRow("FILENAME").ToString).WriteLine(strHeader)
                                m_oDictWriteModif(m_oRow("FILENAME").ToString).WriteLine(strLine)

                                m_oDictWriteErr(m_oRow("FILENAME").ToString & ".err").WriteLine(strHeaderErr)
                                m_oDictWriteErr(m_oRow("FILENAME").ToString & ".err").WriteLine(strLineErr)

                                .Rows.Add(m_oRow)
                            Else
                                ' Known key: only the data line is written, to the part of the
                                ' first matching row.
                                m_oDictWriteModif(m_oRowsFound(0)("FILENAME").ToString).WriteLine(strLine)
                                m_oDictWriteErr(m_oRowsFound(0)("FILENAME").ToString & ".err").WriteLine(strLineErr)
                            End If
                        End With
                        ' The builder is cleared so the next line's filter starts empty.
                        oBuilder.Remove(0, oBuilder.Length)
                    Else
                        strHeader = strLine
                        strHeaderErr = strLineErr
                        binLine1 = False
                    End If
                    strLine = oReadModif.ReadLine
                    strLineErr = oReadErr.ReadLine
                End While
            End Using

        Catch ex As Exception
            Throw ex
        Finally
            ' Writers are closed whether or not the split succeeded, so partly written parts are
            ' flushed to disk.
            If m_oDictWriteModif.Count > 0 Then
                For Each strKey As String In m_oDictWriteModif.Keys
                    m_oDictWriteModif(strKey).Close()
                    m_oDictWriteModif(strKey).Dispose()
                Next
            End If
            If m_oDictWriteErr.Count > 0 Then
                For Each strKey As String In m_oDictWriteErr.Keys
                    m_oDictWriteErr(strKey).Close()
                    m_oDictWriteErr(strKey).Dispose()
                Next
            End If
        End Try
    End Sub ' ******************** END OF SUB m_SplitFile ***************************

    ''' <summary>
    ''' Marks file p_strFileId as dropped: status 13 if any row names it in FILE_ID_CHILDOF, else
    ''' 14, stamped with the time, User_Name and p_strCause. The update applies only while the file
    ''' is at status 11, 12 or 20 and none of its children is at status 3 or lower; otherwise no row
    ''' changes and a COM exception is raised.
    ''' </summary>
    Public Sub DropOut(ByVal p_strFileId As String, ByVal p_strCause As String)
        Dim m_oDBConn As New ADODB.Connection
        Dim m_oDBCmd As New ADODB.Command
        Dim m_varRes As Object = Nothing
        Dim m_oDBRs As ADODB.Recordset = Nothing
        Try
            m_oDBConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_oDBConn.Open(Dsn_Fi)
            m_oDBCmd.ActiveConnection = m_oDBConn
            m_oDBCmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = CASE WHEN EXISTS(SELECT FILE_ID FROM DTSAFBANKFILE WHERE FILE_ID_CHILDOF = ?) THEN 13 ELSE 14 END, STATUS_DATE = {fn now()}, STATUS_USER_CODE = ?, STATUS_CAUSE = ? WHERE STATUS in (11,12,20) AND FILE_ID = ? AND NOT EXISTS (SELECT FILE_ID FROM DTSAFBANKFILE WHERE FILE_ID_CHILDOF = ? AND STATUS <= 3)"
            ' ADODB binds ? markers by position, so the five parameters follow the marker order in
            ' the SQL; the file id is appended three times, once for each marker that needs it.
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("FILE_ID_CHILDOF", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, User_Name))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("STATUS_CAUSE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, p_strCause))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("FILE_ID_CHILDOF", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            m_oDBCmd.Execute(m_varRes, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ' m_varRes receives the affected-row count; 0 means the file is missing, in another
            ' status, or blocked by a child.
            If (CInt(m_varRes.ToString) = 0) Then
                RaiseComException("File [" & p_strFileId & "] cannot set to status 13 or 14")
            End If
            m_oDBCmd = Nothing
            m_oDBConn.Close()
            m_oDBConn = Nothing
        Catch ex As Exception
            ' Transaction level 0 is passed because this method opens no transaction.
            Me.FreeDbContext(m_oDBRs, m_oDBCmd, m_oDBConn, 0)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Closes the workflow of file p_strFileId in work group p_strWorkGroup: reads the workflow's
    ''' POSTCTRL action and target settings along with the file's stored content, sets the new
    ''' status, then delivers the file according to that status.
    ''' </summary>
    Public Sub EndWorkFlow(ByVal p_strFileId As String, ByVal p_strWorkGroup As String, ByVal p_strRootPath As String)
        Dim m_oDBConn As New ADODB.Connection
        Dim m_oDBCmd As New ADODB.Command
        Dim m_oDBRs As New ADODB.Recordset
        Dim m_varRes As Object = Nothing
        Dim m_iTransNb As Int32 = 0
        Dim m_iNewFileStatus As Int32 = -1
        Dim m_iPostCtrlAct As Int32 = -1
        Dim m_strFolderOutbound As String = ""
        Dim m_strCodSession As String = ""
        Dim m_strCodConnexion As String = ""
        Dim m_strFormat As String = ""
        Dim m_strBaseFolder As String = ""
        Dim m_arrChunk As Byte() = Nothing
        Dim m_strFile As String = ""

        Try
            m_oDBConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            m_oDBConn.Open(Dsn_Fi)
            m_oDBCmd.ActiveConnection = m_oDBConn
            ' The transaction covers both the status update and the delivery, so a failure in
            ' either skips CommitTrans.
            m_iTransNb = m_oDBConn.BeginTrans()
            m_oDBCmd.CommandText = "SELECT DTSPAYWORKFLOW.POSTCTRL,DTSPAYWORKFLOW.DISPOFOLDER,DTSPAYWORKFLOW.CODSESSION,DTSPAYWORKFLOW.CODCONNEXION,DTSPAYWORKFLOW.FMTFORMAT,DTSPAYWORKFLOW.BASEFOLDER,DTSAFBANKFILE.FILECONTENT,DTSAFBANKFILE.VPNAME from DTSPAYWORKFLOW,DTSAFBANKFILE WHERE DTSPAYWORKFLOW.WORKGROUP = ? AND DTSPAYWORKFLOW.IDWF = DTSAFBANKFILE.IDWF AND  DTSAFBANKFILE.FILE_ID = ? AND DTSAFBANKFILE.STATUS in (11,20)"
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            m_oDBRs = m_oDBCmd.Execute()
            ' Parameters are removed after the query so the same command can take a new parameter
            ' list for the UPDATE.
            m_oDBCmd.Parameters.Delete("WORKGROUP")
            m_oDBCmd.Parameters.Delete("FILE_ID")
            ' No row (wrong work group, unknown file, or status not 11 or 20) leaves m_strFormat
            ' empty, which raises below.
            If Not m_oDBRs.EOF Then
                m_iPostCtrlAct = If(m_oDBRs.Fields("POSTCTRL").Value Is DBNull.Value, -1, CInt(m_oDBRs.Fields("POSTCTRL").Value))

                m_strFolderOutbound = If(m_oDBRs.Fields("DISPOFOLDER").Value Is DBNull.Value, "", CStr(m_oDBRs.Fields("DISPOFOLDER").Value))
                m_strCodSession = If(m_oDBRs.Fields("CODSESSION").Value Is DBNull.Value, "", CStr(m_oDBRs.Fields("CODSESSION").Value).Trim)
                m_strCodConnexion = If(m_oDBRs.Fields("CODCONNEXION").Value Is DBNull.Value, "", CStr(m_oDBRs.Fields("CODCONNEXION").Value).Trim)
                m_strFormat = If(m_oDBRs.Fields("FMTFORMAT").Value Is DBNull.Value, "", CStr(m_oDBRs.Fields("FMTFORMAT").Value))
                m_strBaseFolder = If(m_oDBRs.Fields("BASEFOLDER").Value Is DBNull.Value, "", CStr(m_oDBRs.Fields("BASEFOLDER").Value))
                If (m_oDBRs.Fields("VPNAME").Value IsNot DBNull.Value) Then
                    Dim strVpName = CStr(m_oDBRs.Fields("VPNAME").Value).Trim
                End If
                ' FILECONTENT is kept as a byte array and passed to Decompress later.
                m_arrChunk = m_oDBRs.Fields("FILECONTENT").Value
            End If
            m_oDBRs.Close()
            m_oDBRs = Nothing

            If (m_strFormat = "") Then
                RaiseComException("The file do not have the good status (should be 11 or 20) or format not found for file id [" & p_strFileId & "]")
            End If
            ' POSTCTRL maps 0 to status 16, 1 to 15, 2 to 17 and 3 to 24; a NULL value becomes -1
            ' and is rejected like any other value.
            If (m_iPostCtrlAct <> 0 AndAlso m_iPostCtrlAct <> 1 AndAlso m_iPostCtrlAct <> 2 AndAlso m_iPostCtrlAct <> 3) Then
                RaiseComException("File [" & p_strFileId & "] post control action unknown [" & m_iPostCtrlAct & "]")
            ElseIf (m_iPostCtrlAct = 0) Then
                m_iNewFileStatus = 16
            ElseIf (m_iPostCtrlAct = 1) Then
                m_iNewFileStatus = 15
            ElseIf (m_iPostCtrlAct = 2) Then
                m_iNewFileStatus = 17
            ElseIf (m_iPostCtrlAct = 3) Then
                m_iNewFileStatus = 24
            End If

            ' The new status is a number chosen above and concatenated into the SQL; the status
            ' filter repeats the SELECT's, so a file changed in between yields zero updated rows.
            m_oDBCmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " & m_iNewFileStatus & ", STATUS_DATE = {fn now()}, STATUS_USER_CODE = ? WHERE STATUS in (11,20) AND FILE_ID = ?"
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, User_Name))
            m_oDBCmd.Parameters.Append(m_oDBCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            m_oDBCmd.Execute(m_varRes, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            m_oDBCmd.Parameters.Delete("STATUS_USER_CODE")
            m_oDBCmd.Parameters.Delete("FILE_ID")
            If (CInt(m_varRes.ToString) = 0) Then
                RaiseComException("File [" & p_strFileId & "] cannot set to status 15 or 16 or 17 or 24")
            End If

            If (m_iNewFileStatus = 15) Then
                ' BASEFOLDER is appended to the work group with no separator. Example: root R,
                ' group G, base \B, format F, folder OUT gives R\G\B\F\OUT\<id>_bankfile.out.
                Dim strOutboundFolder = p_strRootPath & "\" & p_strWorkGroup & m_strBaseFolder & "\" & m_strFormat & "\" & m_strFolderOutbound
                Dim strFilename = strOutboundFolder & "\" & p_strFileId & "_bankfile.out"
                If Not Directory.Exists(strOutboundFolder) Then
                    Directory.CreateDirectory(strOutboundFolder)
                End If
                ' Status 15 writes the file into that folder; status 17 takes none of these
                ' branches and only changes the status.
                Decompress(m_arrChunk, strFilename)
            ElseIf (m_iNewFileStatus = 16) Then
                ' The content goes to a temporary file first, is read back as text, passed through
                ' Zip, Base64-encoded and placed in filedata; the file id serves as both reference
                ' and filename.
                m_strFile = Get_TempFileName(Path.GetTempPath, p_strFileId, "frp")
                Decompress(m_arrChunk, m_strFile)

                Dim signedContent As String = String.Format("{{
			                                     ""sessioncode"": ""{0}"",
			                                     ""connectioncode"": ""{1}"",
			                                     ""reference"": ""{2}"",
			                                     ""useinternalworkflow"": true,
			                                     ""useprepauto"": true,
			                                     ""filename"": ""{2}"",
			                                     ""filedatacompression"" : ""Gzip"",
			                                     ""filedata"": ""{3}""
			                                    }}", m_strCodSession, m_strCodConnexion, p_strFileId, ToBase64String(Zip(File.ReadAllText(m_strFile))))
                ' The command is passed to the sender while the transaction is still open.
                m_SentToFrpSign(signedContent, m_oDBCmd, p_strFileId)

            ElseIf (m_iNewFileStatus = 24) Then
                m_strFile = Get_TempFileName(Path.GetTempPath, p_strFileId, "frp")
                Decompress(m_arrChunk, m_strFile)

                ' Same payload as for status 16 but without the useinternalworkflow and
                ' useprepauto flags, sent through m_SentToFrpCom.
                Dim signedContent As String = String.Format("{{
			                                     ""sessioncode"": ""{0}"",
			                                     ""connectioncode"": ""{1}"",
			                                     ""reference"": ""{2}"",
			                                     ""filename"": ""{2}"",
			                                     ""filedatacompression"" : ""Gzip"",
			                                     ""filedata"": ""{3}""
			                                    }}", m_strCodSession, m_strCodConnexion, p_strFileId, ToBase64String(Zip(File.ReadAllText(m_strFile))))
                m_SentToFrpCom(signedContent, m_oDBCmd, p_strFileId)
            End If

            m_oDBCmd = Nothing
            ' Committed only after delivery returned without an exception.
            m_oDBConn.CommitTrans()
            m_oDBConn.Close()
            m_oDBConn = Nothing
        Catch ex As Exception
            ' The transaction level from BeginTrans goes to FreeDbContext together with the
            ' recordset, command and connection.
            Me.FreeDbContext(m_oDBRs, m_oDBCmd, m_oDBConn, m_iTransNb)
            Throw ex
        Finally
            ' The temporary file is kept when Debug is set; for statuses 15 and 17 m_strFile is
            ' still empty and nothing is deleted.
            If Not Debug Then
                If File.Exists(m_strFile) Then File.Delete(m_strFile)
            End If
        End Try

    End Sub
End Class 'CLASS DEFINITION

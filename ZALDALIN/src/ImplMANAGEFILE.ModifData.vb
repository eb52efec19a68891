' Moves bank files through the end of their workflow, and lets single transactions of a file be
' edited and later restored, all through ADO commands on the Dsn_Fi connection.
' EndWorkFlowLinkFile reads a file in status 102 together with its workflow settings and picks the
' next status from the workflow's POSTCTRL value. Inside one database transaction it then updates
' the status and either writes the content to a folder or posts it as JSON over HTTP. ModifData
' saves a transaction row into DTSAFBANKFILECP_MODIF before overwriting the chosen fields, and
' ReinitData copies the earliest saved row back. m_SentToFrpSign reuses the caller's command, so
' its FILEREFEXT update runs inside the caller's transaction.
Imports System.IO
Imports System.Text

Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Imports System.Xml.XPath

Imports ADODB

Imports Sage.fcs.client
Imports DTSCOMMONPAY.FRPCOMSIGN


Public Class ImplMANAGEFILE
    Inherits BASE
    ''' <summary>
    ''' Ends the workflow of one bank file in status 102. It reads the file's workflow settings and
    ''' stored content, moves the status to 104, 105, 106 or 107, and then acts on the new status.
    ''' Reading, the status change and any FILEREFEXT update all run in one transaction, which is
    ''' committed only after the file has been written or posted.
    ''' </summary>
    Public Sub EndWorkFlowLinkFile(ByVal p_strFileId As String, ByVal p_strWorkGroup As String, ByVal p_strRootPath As String)
        Dim cnx As New Connection()
        Dim cmd As New Command()
        Dim rsm As New Recordset()
        ' Left untyped so that Execute can fill it with the number of affected rows.
        Dim nbRows
        ' Nesting level returned by BeginTrans, handed to FreeDbContext on failure so that the
        ' open transaction is dealt with there.
        Dim trans As Integer = 0

        Dim iPostCtrlAct As Integer = -1
        Dim strBaseFolderFrom As String = ""
        Dim strCodSession As String = ""
        Dim strCodConnexion As String = ""
        Dim strFmtFormat As String = ""
        Dim strBaseFolderTo As String = ""
        Dim strVpName As String = ""

        Dim iNewFileStatus As Integer = -1
        Dim content() As Byte
        Dim targetFileName As String = ""

        Try
            cnx.CursorLocation = CursorLocationEnum.adUseClient
            cnx.Open(Dsn_Fi)
            cmd.ActiveConnection = cnx
            ' The transaction starts before the SELECT so that the read, the status change and the
            ' FILEREFEXT update in m_SentToFrpSign commit together or not at all.
            trans = cnx.BeginTrans()
            ' Returns a row only when the file is in status 102 and its workflow belongs to
            ' p_strWorkGroup; otherwise every setting keeps its empty default.
            cmd.CommandText = "SELECT DTSPAYWORKFLOW.POSTCTRL,DTSPAYWORKFLOW.DISPOFOLDER,DTSPAYWORKFLOW.CODSESSION,DTSPAYWORKFLOW.CODCONNEXION,DTSPAYWORKFLOW.FMTFORMAT,DTSPAYWORKFLOW.BASEFOLDER,DTSAFBANKFILE.FILECONTENT,DTSAFBANKFILE.VPNAME from DTSPAYWORKFLOW,DTSAFBANKFILE WHERE DTSPAYWORKFLOW.WORKGROUP = ? AND DTSPAYWORKFLOW.IDWF = DTSAFBANKFILE.IDWF AND  DTSAFBANKFILE.FILE_ID = ? AND DTSAFBANKFILE.STATUS = 102"
            cmd.Parameters.Append(cmd.CreateParameter("WORKGROUP", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup))
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            rsm = cmd.Execute()
            ' Parameters are removed by name so that the same command can carry the next
            ' statement's own placeholders.
            cmd.Parameters.Delete("WORKGROUP")
            cmd.Parameters.Delete("FILE_ID")
            If Not rsm.EOF Then
                ' A NULL POSTCTRL becomes -1, which the action check below rejects.
                iPostCtrlAct = If(rsm.Fields("POSTCTRL").Value Is DBNull.Value, -1, rsm.Fields("POSTCTRL").Value)
                strBaseFolderFrom = If(rsm.Fields("DISPOFOLDER").Value Is DBNull.Value, "", rsm.Fields("DISPOFOLDER").Value)
                strCodSession = If(rsm.Fields("CODSESSION").Value Is DBNull.Value, "", rsm.Fields("CODSESSION").Value.ToString.Trim)
                strCodConnexion = If(rsm.Fields("CODCONNEXION").Value Is DBNull.Value, "", rsm.Fields("CODCONNEXION").Value.ToString.Trim)
                strFmtFormat = If(rsm.Fields("FMTFORMAT").Value Is DBNull.Value, "", rsm.Fields("FMTFORMAT").Value)
                strBaseFolderTo = If(rsm.Fields("BASEFOLDER").Value Is DBNull.Value, "", rsm.Fields("BASEFOLDER").Value)
                content = CType(rsm.Fields("FILECONTENT").Value, Byte())
                strVpName = If(rsm.Fields("VPNAME").Value Is DBNull.Value, "", rsm.Fields("VPNAME").Value.ToString().Trim)
            End If
            rsm.Close()
            rsm = Nothing
            ' An empty format covers two cases: no row matched (wrong status, workgroup or id), or
            ' the workflow has no FMTFORMAT.
            If strFmtFormat = "" Then
                RaiseComException("The file do not have the good status (should be 102) or format not found for file id [" & p_strFileId & "]")
            End If

            ' Maps the post-control action to the new status: 0 gives 105, 1 gives 104, 2 gives
            ' 106 and 3 gives 107; any other value, including the -1 default, is rejected.
            If iPostCtrlAct <> 0 _
                AndAlso iPostCtrlAct <> 1 _
                AndAlso iPostCtrlAct <> 2 _
                AndAlso iPostCtrlAct <> 3 Then
                RaiseComException("File [" & p_strFileId & "] post control action unknown [" & iPostCtrlAct & "]")
            ElseIf iPostCtrlAct = 0 Then
                iNewFileStatus = 105
            ElseIf iPostCtrlAct = 1 Then
                iNewFileStatus = 104
            ElseIf iPostCtrlAct = 2 Then
                iNewFileStatus = 106
            ElseIf iPostCtrlAct = 3 Then
                iNewFileStatus = 107
            End If


            ' The status is concatenated from the fixed set chosen above. The repeated STATUS =
            ' 102 condition makes the update affect no row if the file has already left 102, and
            ' that case is reported just below.
            cmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " & iNewFileStatus & ", STATUS_DATE = {fn now()}, STATUS_USER_CODE = ? WHERE STATUS = 102 AND FILE_ID = ?"
            ' ADO needs a non-zero size for a variable-length parameter; Len(Nothing) is 0, so the
            ' size is at least 1, and a missing User_Name is sent as an empty string.
            cmd.Parameters.Append(cmd.CreateParameter("STATUS_USER_CODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(User_Name)), If(User_Name, "")))
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            cmd.Execute(nbRows, , ExecuteOptionEnum.adExecuteNoRecords)
            cmd.Parameters.Delete("STATUS_USER_CODE")
            cmd.Parameters.Delete("FILE_ID")
            If CInt(nbRows.ToString) = 0 Then
                RaiseComException("File [" & p_strFileId & "] cannot set to status 104 or 105 or 106 or 107")
            End If
            If iNewFileStatus = 104 Then
                Dim strParentFolderTo As String = p_strRootPath & "\" & p_strWorkGroup & strBaseFolderTo & "\" & strFmtFormat & "\" & strBaseFolderFrom
                Dim strLinkFileName As String = strParentFolderTo & "\" & p_strFileId & "_banklinkfile.out"

                If Not Directory.Exists(strParentFolderTo) Then
                    Directory.CreateDirectory(strParentFolderTo)
                End If
                LZMA.Decompress(content, strLinkFileName)
            ElseIf iNewFileStatus = 105 Then
                ' The content goes to a temporary file named from the file id; the Finally block
                ' removes it.
                targetFileName = Get_TempFileName(Path.GetTempPath, p_strFileId, "frp")
                LZMA.Decompress(content, targetFileName)

                ' Values are placed verbatim between the JSON quotes. filedata is the text of the
                ' decompressed file, passed through Zip and then Base64-encoded, and the payload
                ' declares that compression as Gzip.
                Dim sFrp = "{
			                                     ""sessioncode"": """ & strCodSession & """,
			                                     ""connectioncode"": """ & strCodConnexion & """,
			                                     ""reference"": """ & p_strFileId & """,
			                                     ""useinternalworkflow"": true,
			                                     ""useprepauto"": true,
			                                     ""filename"": """ & p_strFileId & """,
			                                     ""filedatacompression"" : ""Gzip"",
			                                     ""filedata"": """ & Convert.ToBase64String(Zip(File.ReadAllText(targetFileName))) & """
			                                    }"
                ' Passes the open command so the FILEREFEXT update made on success joins this
                ' method's transaction.
                m_SentToFrpSign(sFrp, cmd, p_strFileId)

            ElseIf iNewFileStatus = 107 Then
                targetFileName = Get_TempFileName(Path.GetTempPath, p_strFileId, "frp")
                LZMA.Decompress(content, targetFileName)

                ' Same payload as for 105, but without the useinternalworkflow and useprepauto
                ' flags; it is sent through m_SentToFrpCom instead.
                Dim sFrp = "{
			                                     ""sessioncode"": """ & strCodSession & """,
			                                     ""connectioncode"": """ & strCodConnexion & """,
			                                     ""reference"": """ & p_strFileId & """,
			                                     ""filename"": """ & p_strFileId & """,
			                                     ""filedatacompression"" : ""Gzip"",
			                                     ""filedata"": """ & Convert.ToBase64String(Zip(File.ReadAllText(targetFileName))) & """
			                                    }"
                m_SentToFrpCom(sFrp, cmd, p_strFileId)

            End If
            cmd = Nothing


            ' Committed only after the status update and the 104, 105 or 107 action succeeded; any
            ' exception reaches the Catch, which passes trans to FreeDbContext.
            cnx.CommitTrans()
            cnx.Close()
            cnx = Nothing
        Catch e As Exception
            FreeDbContext(rsm, cmd, cnx, trans)
            Throw e
        Finally
            ' Runs on success and on failure. For 104 and 106 targetFileName stays empty, and
            ' File.Exists returns False for it; in Debug mode the temporary file is kept for
            ' inspection.
            If Not Debug AndAlso File.Exists(targetFileName) Then
                File.Delete(targetFileName)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Changes up to four fields of one transaction, identified by file, position and HPNUM. The
    ''' workflow must allow data changes and the file must be in status 11, 12 or 20. The current
    ''' values are saved to DTSAFBANKFILECP_MODIF first, and exactly one row must be updated. No
    ''' transaction is opened here.
    ''' </summary>
    Public Sub ModifData(ByVal p_strFileId As String, ByVal p_strPos As String, ByVal p_strHpnum As String, ByVal p_strDataUrgt As String, ByVal p_strDataFees As String,
                         ByVal p_strDataDateexec As String, ByVal p_strDataEcomotif As String)

        Dim cnx As New Connection()
        Dim cmd As New Command()
        Dim nbRows As Object
        Dim rsf As New Recordset()
        Dim i As Integer
        Dim bModif As Boolean = False

        Try
            ' Null and empty strings count alike, here and below: an empty argument means leave
            ' that field unchanged.
            If String.IsNullOrEmpty(p_strDataUrgt) _
                AndAlso String.IsNullOrEmpty(p_strDataDateexec) _
                AndAlso String.IsNullOrEmpty(p_strDataEcomotif) _
                AndAlso String.IsNullOrEmpty(p_strDataFees) Then
                RaiseComException("No data was modified [" & p_strFileId & ", " & p_strPos & ", " & p_strHpnum & "]")
            End If
            cnx.CursorLocation = CursorLocationEnum.adUseClient
            cnx.Open(Dsn_Fi)
            cmd.ActiveConnection = cnx
            ' Counts the file's links to a workflow with MODDATAFILE = 1; a count above 0 permits
            ' the change.
            cmd.CommandText = "SELECT COUNT(*) AS CNT FROM DTSAFBANKFILE,DTSPAYWORKFLOW WHERE DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSPAYWORKFLOW.MODDATAFILE = 1 AND  DTSAFBANKFILE.FILE_ID = ? "
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            rsf = cmd.Execute()
            cmd.Parameters.Delete("FILE_ID")
            If Not rsf.EOF Then
                bModif = CInt(rsf.Fields("CNT").Value) > 0
            End If
            rsf.Close()
            rsf = Nothing
            If Not bModif Then
                RaiseComException("YOUR WORKFLOW DOES NOT ALLOW YOU TO MODIFY DATA.")
            End If
            ' The values of the transaction before the change are kept: its earliest row holds the
            ' values of the bank file, which ReinitData puts back.
            cmd.CommandText = "INSERT INTO DTSAFBANKFILECP_MODIF (FILE_ID,POSITION,HPNUM,MODIFDATE,CTL_URGENT,CTL_EXEC_DATE,MOTIF_ECO,FEES_IMPUTATION) " &
                "SELECT FILE_ID,POSITION,HPNUM,{fn now()},CTL_URGENT,CTL_EXEC_DATE,MOTIF_ECO,FEES_IMPUTATION FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = ? AND HPNUM = ? " &
                "AND FILE_ID IN (SELECT FILE_ID FROM DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILE.STATUS in (11,12,20))"
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            ' CType to Long throws for a position that is not numeric, before any statement runs.
            cmd.Parameters.Append(cmd.CreateParameter("POSITION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CType(p_strPos, Long)))
            cmd.Parameters.Append(cmd.CreateParameter("HPNUM", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 16, p_strHpnum))
            cmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            cmd.Parameters.Delete("FILE_ID")
            cmd.Parameters.Delete("POSITION")
            cmd.Parameters.Delete("HPNUM")
            ' Builds the SET list from the non-empty fields, adding a comma only when a later
            ' field follows. For example, with only urgency and fees given, the pieces give
            ' "CTL_URGENT = ?,FEES_IMPUTATION = ?". The placeholders appear in the same order as
            ' the parameters appended below.
            cmd.CommandText = "UPDATE DTSAFBANKFILECP " &
                "SET " & If(String.IsNullOrEmpty(p_strDataUrgt), "", "CTL_URGENT = ?") &
                        If(String.IsNullOrEmpty(p_strDataUrgt) OrElse (String.IsNullOrEmpty(p_strDataDateexec) AndAlso String.IsNullOrEmpty(p_strDataEcomotif) AndAlso String.IsNullOrEmpty(p_strDataFees)), "", ",") &
                        If(String.IsNullOrEmpty(p_strDataDateexec), "", "CTL_EXEC_DATE = ?") &
                        If(String.IsNullOrEmpty(p_strDataDateexec) OrElse (String.IsNullOrEmpty(p_strDataEcomotif) AndAlso String.IsNullOrEmpty(p_strDataFees)), "", ",") &
                        If(String.IsNullOrEmpty(p_strDataEcomotif), "", "MOTIF_ECO = ?") &
                        If(String.IsNullOrEmpty(p_strDataEcomotif) OrElse String.IsNullOrEmpty(p_strDataFees), "", ",") &
                        If(String.IsNullOrEmpty(p_strDataFees), "", "FEES_IMPUTATION = ?") &
                " WHERE FILE_ID = ? AND POSITION = ? AND HPNUM = ? AND FILE_ID IN (SELECT FILE_ID FROM DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILE.STATUS in (11,12,20))"

            ' CTL_URGENT is always appended first when present, which is why Item(0) refers to it.
            If Not String.IsNullOrEmpty(p_strDataUrgt) Then
                cmd.Parameters.Append(cmd.CreateParameter("CTL_URGENT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CType(p_strDataUrgt, Integer)))
                ' Scale 0 and precision 1 declare a single-digit integer.
                cmd.Parameters.Item(0).NumericScale = 0
                cmd.Parameters.Item(0).Precision = 1
                i += 1
            End If

            If Not String.IsNullOrEmpty(p_strDataDateexec) Then
                ' Expects yyyy-MM-dd with the time set to midnight; any other layout makes
                ' ParseExact throw a FormatException.
                cmd.Parameters.Append(cmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, 0,
                                                          Date.ParseExact(p_strDataDateexec & " 00:00:00", "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)))
                i += 1
            End If

            If Not String.IsNullOrEmpty(p_strDataEcomotif) Then
                cmd.Parameters.Append(cmd.CreateParameter("MOTIF_ECO", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 16, p_strDataEcomotif))
                i += 1
            End If

            If Not String.IsNullOrEmpty(p_strDataFees) Then
                cmd.Parameters.Append(cmd.CreateParameter("FEES_IMPUTATION", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 8, p_strDataFees))
                i += 1
            End If
            ' i counts the parameters appended so far. After FILE_ID it equals the index POSITION
            ' is about to get; for example, with two data fields FILE_ID takes index 2, i becomes
            ' 3, and POSITION is appended at index 3.
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            i += 1
            cmd.Parameters.Append(cmd.CreateParameter("POSITION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CType(p_strPos, Long)))
            cmd.Parameters.Item(i).NumericScale = 0
            cmd.Parameters.Item(i).Precision = 16
            cmd.Parameters.Append(cmd.CreateParameter("HPNUM", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 16, p_strHpnum))
            cmd.Execute(nbRows, , ExecuteOptionEnum.adExecuteNoRecords)

            ' Exactly one row must change. 0 means the transaction was not found or its file is
            ' not in status 11, 12 or 20.
            If CInt(nbRows.ToString) <> 1 Then
                RaiseComException("You cannot modify this transaction [" & p_strFileId & ", " & p_strPos & ", " & p_strHpnum & "]")
            End If
            cmd = Nothing
            cnx.Close()
            cnx = Nothing
        Catch e As Exception
            FreeDbContext(rsf, cmd, cnx, 0)
            Throw e
        End Try

    End Sub

    ''' <summary>
    ''' Restores the four editable fields of one transaction from its earliest DTSAFBANKFILECP_MODIF
    ''' row, subject to the same file-status rule as ModifData; exactly one row must be updated.
    ''' </summary>
    Public Sub ReinitData(ByVal p_strFileId As String, ByVal p_strPos As String, ByVal p_strHpnum As String)

        Dim cnx As New Connection()
        Dim cmd As New Command()
        Dim nbRows

        Try
            cnx.CursorLocation = CursorLocationEnum.adUseClient
            cnx.Open(Dsn_Fi)
            cmd.ActiveConnection = cnx
            ' Two SQL forms of the same update: when Dsn_FiType is 2, a row-value assignment from
            ' a correlated subquery; otherwise UPDATE ... FROM with a join.
            If Dsn_FiType = 2 Then
                ' The subquery picks the saved row whose MODIFDATE is the lowest for the same
                ' file, position and HPNUM.
                cmd.CommandText = "UPDATE DTSAFBANKFILECP SET (CTL_URGENT, CTL_EXEC_DATE, MOTIF_ECO, FEES_IMPUTATION) =" &
                        " (SELECT" &
                            " DTSAFBANKFILECP_MODIF.CTL_URGENT," &
                            " DTSAFBANKFILECP_MODIF.CTL_EXEC_DATE," &
                            " DTSAFBANKFILECP_MODIF.MOTIF_ECO," &
                            " DTSAFBANKFILECP_MODIF.FEES_IMPUTATION" &
                            " FROM DTSAFBANKFILECP_MODIF" &
                            " WHERE DTSAFBANKFILECP_MODIF.MODIFDATE = (SELECT MIN(DTSAFBANKFILECP_MODIF.MODIFDATE) FROM DTSAFBANKFILECP_MODIF WHERE DTSAFBANKFILECP_MODIF.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILECP_MODIF.POSITION = DTSAFBANKFILECP.POSITION AND DTSAFBANKFILECP_MODIF.HPNUM = DTSAFBANKFILECP.HPNUM)" &
                        ")" &
                        " WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?" &
                        " AND DTSAFBANKFILECP.FILE_ID IN (SELECT FILE_ID FROM DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILE.STATUS in (11,12,20))"
            Else
                ' The join and the MIN(MODIFDATE) condition keep only the earliest saved row, so a
                ' transaction with no saved row is not updated and fails the row-count check.
                cmd.CommandText = "UPDATE DTSAFBANKFILECP SET" &
                    " DTSAFBANKFILECP.CTL_URGENT = DTSAFBANKFILECP_MODIF.CTL_URGENT," &
                    " DTSAFBANKFILECP.CTL_EXEC_DATE = DTSAFBANKFILECP_MODIF.CTL_EXEC_DATE," &
                    " DTSAFBANKFILECP.MOTIF_ECO = DTSAFBANKFILECP_MODIF.MOTIF_ECO," &
                    " DTSAFBANKFILECP.FEES_IMPUTATION = DTSAFBANKFILECP_MODIF.FEES_IMPUTATION" &
                    " FROM DTSAFBANKFILECP" &
                    " INNER JOIN DTSAFBANKFILECP_MODIF ON DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILECP_MODIF.FILE_ID AND DTSAFBANKFILECP.POSITION = DTSAFBANKFILECP_MODIF.POSITION AND DTSAFBANKFILECP.HPNUM = DTSAFBANKFILECP_MODIF.HPNUM" &
                    " WHERE DTSAFBANKFILECP.FILE_ID = ? AND DTSAFBANKFILECP.POSITION = ? AND DTSAFBANKFILECP.HPNUM = ?" &
                    " AND DTSAFBANKFILECP.FILE_ID IN (SELECT FILE_ID FROM DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILE.STATUS in (11,12,20))" &
                    " AND DTSAFBANKFILECP_MODIF.MODIFDATE = (SELECT MIN(DTSAFBANKFILECP_MODIF.MODIFDATE) FROM DTSAFBANKFILECP_MODIF WHERE DTSAFBANKFILECP_MODIF.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILECP_MODIF.POSITION = DTSAFBANKFILECP.POSITION AND DTSAFBANKFILECP_MODIF.HPNUM = DTSAFBANKFILECP.HPNUM)"
            End If
            cmd.Parameters.Append(cmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            cmd.Parameters.Append(cmd.CreateParameter("POSITION", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 0, CType(p_strPos, Long)))
            ' FILE_ID is appended first, so Item(1) is POSITION.
            cmd.Parameters.Item(1).NumericScale = 0
            cmd.Parameters.Item(1).Precision = 16
            cmd.Parameters.Append(cmd.CreateParameter("HPNUM", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 16, p_strHpnum))
            cmd.Execute(nbRows, , ExecuteOptionEnum.adExecuteNoRecords)

            If CInt(nbRows.ToString) <> 1 Then
                RaiseComException("You cannot reinit this transaction [" & p_strFileId & ", " & p_strPos & ", " & p_strHpnum & "]")
            End If
            cmd = Nothing
            cnx.Close()
            cnx = Nothing
        Catch e As Exception
            ' No recordset is opened here, so Nothing is passed in its place.
            Dim rsf As Recordset = Nothing
            FreeDbContext(rsf, cmd, cnx, 0)
            Throw e
        End Try

    End Sub

    ''' <summary>
    ''' Posts the JSON payload to the URL found in the client configuration, with authentication
    ''' headers. On success it stores the returned id as FILEREFEXT through the caller's command.
    ''' HTTP and other failures are reported through RaiseComException with the codes 5000, 5001 or
    ''' 5002.
    ''' </summary>
    Private Sub m_SentToFrpSign(ByVal p_strJsonData As String, ByRef p_oCmd As Command, ByVal p_strFileId As String)

        Dim frpSignUrl As String = ""
        Dim nodeFCSClientConfig As XPathNavigator


        ' securitylevel chooses which service-host key is read next and must be http or https.
        nodeFCSClientConfig = m_objNavFcsClientConfig.SelectSingleNode("/configuration/appSettings/add[@key = 'securitylevel']")
        If nodeFCSClientConfig Is Nothing Then
            RaiseComException("securitylevel not found, please check Sage.fcs.client.dll.config.")
        Else
            Dim securitylevel As String = nodeFCSClientConfig.GetAttribute("value", "")
            If securitylevel <> "http" AndAlso securitylevel <> "https" Then
                RaiseComException("securitylevel should be http or https, please check Sage.fcs.client.dll.config.")
            Else
                ' For example, securitylevel https reads the key
                ' https_servicehost_SXSAPDSServer_priv.
                nodeFCSClientConfig = m_objNavFcsClientConfig.SelectSingleNode("/configuration/appSettings/add[@key = '" & securitylevel & "_servicehost_SXSAPDSServer_priv']")
                If nodeFCSClientConfig Is Nothing Then
                    RaiseComException(securitylevel & "_servicehost_SXSAPDSServer_priv not found, please check Sage.fcs.client.dll.config.")
                Else
                    frpSignUrl = nodeFCSClientConfig.GetAttribute("value", "")
                End If
            End If
        End If

        ' An empty or whitespace-only host value is reported; otherwise /PDSPROD/addfile is
        ' appended, giving <host>/PDSPROD/addfile.
        If String.IsNullOrWhiteSpace(frpSignUrl) Then
            RaiseComException("Url for Sage XRT Solutions Advanced Signature not found.")
        Else
            frpSignUrl += "/PDSPROD/addfile"
        End If

        Try
            ' ServicePointManager settings are process-wide, so this callback, Expect100Continue
            ' and the TLS 1.2-only protocol also apply to any later HTTPS request in the process.
            ' The callback accepts a certificate only when there are no policy errors.
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                   New System.Net.Security.RemoteCertificateValidationCallback(
                       Function(se As Object, cert As X509Certificate, chain As X509Chain, sslerror As System.Net.Security.SslPolicyErrors)
                           If Debug Then
                               Console.WriteLine("Policy Errors " & sslerror.ToString())
                           End If
                           Return sslerror = System.Net.Security.SslPolicyErrors.None
                       End Function)
            System.Net.ServicePointManager.Expect100Continue = True

            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

            If Debug Then
                Console.WriteLine("FrpUrl : [" & frpSignUrl & "]")
            End If
            Dim requestFRPCOMSIGN As HttpWebRequest = CType(WebRequest.Create(frpSignUrl), HttpWebRequest)

            Dim bytesFRPCOMSIGN As Byte()

            ' With no configured TransportToken, a token is obtained by logging in to the secure
            ' service for TransportWorkgroup and generating one for TransportUser; otherwise the
            ' configured token is sent as-is.
            If String.IsNullOrWhiteSpace(TransportToken) Then
                Dim client = New SageFcsClient()
                Dim fcsLoginServiceReq = New DoLoginServiceReq()
                fcsLoginServiceReq.servicename = ServiceName.Secure
                fcsLoginServiceReq.workgroup = TransportWorkgroup
                client.DoLoginService(fcsLoginServiceReq)
                Dim fcsGenerateTokenReq = New GenerateTokenReq()
                fcsGenerateTokenReq.username = TransportUser
                Dim fcsGenerateTokenRep = CType(client.GenerateToken(fcsGenerateTokenReq), Sage.fcs.client.Public.GenerateTokenRep)
                requestFRPCOMSIGN.Headers.Add("SageAuth", fcsGenerateTokenRep.usertoken.SageAuth)
            Else
                requestFRPCOMSIGN.Headers.Add("SageAuth", TransportToken)
            End If
            requestFRPCOMSIGN.Headers.Add("SageUser", TransportUser)
            requestFRPCOMSIGN.Headers.Add("SageWkGrp", TransportWorkgroup)
            requestFRPCOMSIGN.Method = "POST"

            ' ASCIIEncoding replaces any non-ASCII character with '?'. The filedata field is
            ' Base64, so only the codes and the reference can be affected.
            bytesFRPCOMSIGN = (New ASCIIEncoding).GetBytes(p_strJsonData)
            requestFRPCOMSIGN.ContentType = "application/json"
            requestFRPCOMSIGN.ContentLength = bytesFRPCOMSIGN.Length

            Dim requestStream As IO.Stream = requestFRPCOMSIGN.GetRequestStream()
            requestStream.Write(bytesFRPCOMSIGN, 0, bytesFRPCOMSIGN.Length)
            requestStream.Close()

            Dim response As HttpWebResponse = CType(requestFRPCOMSIGN.GetResponse(), HttpWebResponse)


            ' Deal with the response.
            Dim sName As String = response.CharacterSet
            Dim enc As Encoding = Nothing
            If Not String.IsNullOrEmpty(sName) Then
                ' For example, utf-8 and UTF8 select UTF-8, while utf-16 and iso-8859-1 select
                ' ASCII; a response with no charset is read as UTF-8.
                enc = If(sName.StartsWith("utf", StringComparison.InvariantCultureIgnoreCase) AndAlso sName.IndexOf("8") > 0, Encoding.UTF8, Encoding.ASCII)
            Else
                enc = Encoding.UTF8
            End If

            Using reader As New StreamReader(response.GetResponseStream(), enc)

                Dim strFrpResponse As String = reader.ReadToEnd()
                If Debug Then
                    Console.WriteLine("Response [{0}]", strFrpResponse)
                End If

                ' The response text is converted through the FRPCOMSIGNRESP mapping and then cast
                ' to FRPRESP.
                Dim resp As FRPRESP = CType(ConvertJsonToObject(strFrpResponse, "FRPCOMSIGNRESP"), FRPRESP)

                ' A non-zero error number is reported with the service's own description, and
                ' nothing is stored.
                If resp.error.number <> 0 Then
                    RaiseComException(resp.error.description)
                Else
                    Dim nbModifs As Object = Nothing
                    Try
                        ' Failure to store the returned id does not fail the post; the error is
                        ' only printed in Debug mode.
                        p_oCmd.CommandText = "UPDATE DTSAFBANKFILE SET FILEREFEXT = ? WHERE FILE_ID = ?"
                        ' Same minimum size of 1 as for the user code, because a missing id has
                        ' length 0 and is sent as an empty string.
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILEREFEXT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(resp.id)), If(resp.id, "")))
                        p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
                        p_oCmd.Execute(nbModifs, , ExecuteOptionEnum.adExecuteNoRecords)
                        p_oCmd.Parameters.Delete("FILEREFEXT")
                        p_oCmd.Parameters.Delete("FILE_ID")
                    Catch ex As Exception
                        If Debug Then
                            Console.WriteLine("Error RefExt storage [{0}]", ex.Message)
                        End If
                    End Try
                End If
            End Using

        Catch e2 As System.Net.WebException
            ' An HTTP 400 response is reported with its body as the message. Any other HTTP status
            ' is reported as [5000] with the code and description, for example "[5000] HTTP STATUS
            ' CODE : [500] ...". Failures with no response, such as connection errors, become
            ' [5001].
            If e2.Status = WebExceptionStatus.ProtocolError AndAlso e2.Response IsNot Nothing Then
                Using errorResponse As HttpWebResponse = CType(e2.Response, HttpWebResponse)
                If errorResponse.StatusCode = HttpStatusCode.BadRequest Then
                    Dim eResponseStream As IO.Stream = errorResponse.GetResponseStream()
                    Dim strErrResponse As String
                    Using eReader As New StreamReader(eResponseStream)
                        strErrResponse = eReader.ReadToEnd()
                    End Using

                    If Debug Then
                        Console.WriteLine("Response Error [{0}]", strErrResponse)
                    End If

                    RaiseComException(strErrResponse)
                Else
                    RaiseComException("[5000] HTTP STATUS CODE : [" & CType(errorResponse.StatusCode, Integer) & "] HTTP STATUS DESC :[" & errorResponse.StatusDescription & "]")
                End If
                End Using
            Else
                'catch web exception
                RaiseComException("[5001] " & e2.Message)
            End If
        Catch ex As Exception
            'catch other exceptions
            RaiseComException("[5002] : " & ex.Message)
        End Try
    End Sub

End Class

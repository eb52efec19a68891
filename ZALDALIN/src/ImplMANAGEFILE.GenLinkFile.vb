' Creates a child bank file from a selection of transactions of one parent file in DTSAFBANKFILE,
' records those transactions as rejected against the child's new id, and updates the parent's
' status, all inside one ADO transaction committed at the end. When the selection covers every
' transaction of the parent and nothing was modified, the parent's compressed content is reused
' unchanged. Otherwise the parent is decompressed to a temp file and an error list and a
' modification list are written beside it. The child is then built either from the output files
' listed after m_SplitFile and m_GenLinkFile, merged with FastXmlFile or concatenated, or by
' running the CFFmtRun formatter. One ADO command object serves every statement, so each block
' deletes its parameters before the next appends new ones, and the temp files are removed in the
' Finally.
Imports DTSCOMMONPAY.MANAGEFILE
Imports System.Globalization
Imports ADODB
Imports System.IO
Imports SevenZip
Imports System.Xml.XPath

Partial Public Class ImplMANAGEFILE
    Inherits BASE

    ''' <summary>
    ''' Generate Retour file
    ''' </summary>
    ''' <param name="p_oListParentFileDataId">List of ParentFileDataId</param>
    ''' <returns>Id of retour file</returns>
    Public Function GenLinkFile(p_oListParentFileDataId As List(Of ParentFileDataId)) As String
        ' GenLinkFile starts empty and is set to the new id at the start of the Try; because the
        ' Catch rethrows, a caller only receives the id when the whole run has committed.
        GenLinkFile = ""
        Dim MessageId As New Guid
        Dim ParentFileName As String = ""
        Dim ChildFileName As String = ""
        Dim ErrFileName As String = ""
        Dim ModFileName As String = ""
        Dim parentId As String = ""
        Dim oADODBConnectionLCL As ADODB.Connection = New ADODB.Connection
        Dim oADODBCommandLCL As ADODB.Command = New ADODB.Command
        Dim oADODBRecordSetLCL As ADODB.Recordset = New ADODB.Recordset
        Dim cnx As ADODB.Connection = New ADODB.Connection
        Dim ActualAfFmt As String = ""
        Dim ActualAfPrf As String = ""
        Dim strCmd As String = ""
        Dim ErrDescription As String = ""
        Dim ErrMessage As String = ""
        Dim xmlByteArray As Byte() = Nothing
        ' The same separator goes between the columns of the error file and the modification file
        ' and onto the formatter command line.
        Dim oOdbcSparator As New OdbcSeparator
        Dim iTxnBeginning As Integer = 0
        Dim oByteArray As Byte() = Nothing
        Dim strVPNAME As String = ""
        Dim iDestFmtFamType As Integer = 0   'Native format
        Dim strDestProfile As String = ""
        Dim strDestCreator As String = ""
        Dim strDestAfCat As String = ""
        Dim iIdWf As Integer = 0 'Specify the right workflow
        Dim iTrnStatus As Integer = 0
        Dim bExecDate As Boolean = False
        Dim bUrgent As Boolean = False
        Dim nbRecParent As Long = 0
        Dim nbRecMDF As Long = 0
        Dim listChildFileName As New List(Of String)

        Try
            MessageId = Guid.NewGuid()
            ' The uppercase GUID string is 36 characters (8-4-4-4-12 with hyphens); it becomes
            ' REJ_FILE_ID, the new row's FILE_ID and, cut to its first 35 characters, the MsgId
            ' written into the child.
            GenLinkFile = MessageId.ToString.ToUpperInvariant

            Dim fieldSep As String = oOdbcSparator.Value

            If p_oListParentFileDataId.Count > 0 Then
                ' Only the first entry's fileid is read: every selected transaction is treated as
                ' belonging to that one parent, and the temp file names are keyed on its id so
                ' runs on different parents use different files.
                parentId = p_oListParentFileDataId(0).fileid
                ParentFileName = System.IO.Path.GetTempPath & parentId & "_bankfileparent_delrejet.in"
                ChildFileName = System.IO.Path.GetTempPath & parentId & "_bankfilechild_delrejet.out"
                ErrFileName = System.IO.Path.GetTempPath & parentId & "_bankfileerr_delrejet.in"
                ModFileName = System.IO.Path.GetTempPath & parentId & "_bankfilemod_delrejet.in"

            Else
                ' An empty selection goes to RaiseComException before any connection is opened.
                RaiseComException("Please select at least one transaction.")

            End If

            oADODBConnectionLCL.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            oADODBConnectionLCL.Open(Dsn_Fi)
            oADODBCommandLCL.ActiveConnection = oADODBConnectionLCL
            ' Every statement below runs on this one connection inside the transaction begun here;
            ' BeginTrans returns the nesting level, kept in iTxnBeginning and passed to
            ' FreeDbContext in the Catch.
            iTxnBeginning = oADODBConnectionLCL.BeginTrans

            ' Besides the format, compressed content and job columns, the query returns two
            ' counts: NBRTRN, all rows of the parent in DTSAFBANKFILECP, and NBRTRNMDF, the joined
            ' DTSAFBANKFILECP_MODIF rows where any of CTL_URGENT, CTL_EXEC_DATE, MOTIF_ECO or
            ' FEES_IMPUTATION differs. A parent whose STATUS is not 11, 12 or 20 returns no row.
            oADODBCommandLCL.CommandText = "SELECT FMTFORMAT,FILECONTENT,JOBPROFILE,JOBCREATOR,JOBCATALOG,VPNAME,FMTFAMTYPE,IDWF," & _
                                "(SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID) AS NBRTRN," & _
                                "(SELECT COUNT(*) FROM (SELECT " & _
                                            "CASE WHEN CP1.CTL_URGENT = M1.CTL_URGENT THEN '0' ELSE '1' END AS MOD_CTL_URGENT, " & _
                                            "CASE WHEN CP1.CTL_EXEC_DATE = M1.CTL_EXEC_DATE THEN '0' ELSE '1' END AS MOD_CTL_EXEC_DATE," & _
                                            "CASE WHEN CP1.MOTIF_ECO = M1.MOTIF_ECO THEN '0' ELSE '1' END AS MOD_MOTIF_ECO, " & _
                                            "CASE WHEN CP1.FEES_IMPUTATION = M1.FEES_IMPUTATION THEN '0' ELSE '1' END AS MOD_FEES_IMPUTATION" & vbCrLf & _
                                            "FROM DTSAFBANKFILECP_MODIF M1, DTSAFBANKFILECP CP1 WHERE CP1.FILE_ID = M1.FILE_ID AND CP1.POSITION = M1.POSITION AND CP1.HPNUM = M1.HPNUM AND CP1.FILE_ID = DTSAFBANKFILE.FILE_ID) MDFTAB " & _
                                            "WHERE MDFTAB.MOD_CTL_URGENT = '1' OR MDFTAB.MOD_CTL_EXEC_DATE = '1' OR MDFTAB.MOD_MOTIF_ECO = '1' OR MDFTAB.MOD_FEES_IMPUTATION = '1') AS NBRTRNMDF" & vbCrLf & _
                                "FROM DTSAFBANKFILE WHERE FILE_ID = ? AND STATUS in (11,12,20)"
            ' The "?" marker is positional; the id is bound as a fixed 37-character adChar, the
            ' size used for every file id in this method.
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
            oADODBRecordSetLCL = oADODBCommandLCL.Execute()
            ' The command object is reused, and later blocks append their own FILE_ID parameter,
            ' so this one is removed right after execution.
            oADODBCommandLCL.Parameters.Delete("FILE_ID")

            If Not oADODBRecordSetLCL.EOF Then
                ActualAfFmt = oADODBRecordSetLCL.Fields("FMTFORMAT").Value.ToString
                ' FILECONTENT is used in LZMA-compressed form: the fast path copies it as it is
                ' and the other path decompresses it to ParentFileName.
                xmlByteArray = CType(oADODBRecordSetLCL.Fields("FILECONTENT").Value, Byte())
                ' Null columns fall back to "" or 0 so the child row inserted at the end gets a
                ' value for each of these columns.
                strVPNAME = If(oADODBRecordSetLCL.Fields("VPNAME").Value Is DBNull.Value, "", CStr(oADODBRecordSetLCL.Fields("VPNAME").Value))
                iDestFmtFamType = If(oADODBRecordSetLCL.Fields("FMTFAMTYPE").Value Is DBNull.Value, 0, CInt(oADODBRecordSetLCL.Fields("FMTFAMTYPE").Value))
                strDestProfile = If(oADODBRecordSetLCL.Fields("JOBPROFILE").Value Is DBNull.Value, "", CStr(oADODBRecordSetLCL.Fields("JOBPROFILE").Value))
                strDestCreator = If(oADODBRecordSetLCL.Fields("JOBCREATOR").Value Is DBNull.Value, "", CStr(oADODBRecordSetLCL.Fields("JOBCREATOR").Value))
                strDestAfCat = If(oADODBRecordSetLCL.Fields("JOBCATALOG").Value Is DBNull.Value, "", CStr(oADODBRecordSetLCL.Fields("JOBCATALOG").Value))
                iIdWf = If(oADODBRecordSetLCL.Fields("IDWF").Value Is DBNull.Value, 0, CInt(oADODBRecordSetLCL.Fields("IDWF").Value))
                nbRecParent = If(oADODBRecordSetLCL.Fields("NBRTRN").Value Is DBNull.Value, 0L, CLng(oADODBRecordSetLCL.Fields("NBRTRN").Value))
                nbRecMDF = If(oADODBRecordSetLCL.Fields("NBRTRNMDF").Value Is DBNull.Value, 0L, CLng(oADODBRecordSetLCL.Fields("NBRTRNMDF").Value))
            End If

            oADODBRecordSetLCL.Close()
            oADODBRecordSetLCL = Nothing

            ' ActualAfFmt stays "" when no row matched, which covers both an unknown id and a
            ' status outside 11, 12 and 20.
            If ActualAfFmt = "" Then
                RaiseComException("The file do not have the good status (should be 11, 12 or 20) or format not found for file id [" & parentId & "]")
            End If

            ' Example: NBRTRN = 4 with 4 ids passed and NBRTRNMDF = 0 takes this branch, so the
            ' child content is the parent's compressed bytes and only the reject rows are written;
            ' 4 of 5 selected, or any differing modification, goes to the Else and rebuilds the
            ' file.
            If nbRecParent = p_oListParentFileDataId.Count AndAlso nbRecMDF = 0 Then
                oByteArray = xmlByteArray

                ' One DTSAFBANKFILEREJ row per selected transaction links it to the parent and to
                ' the new child id; NO_ERR and MESS are stored empty.
                For i As Integer = 0 To p_oListParentFileDataId.Count - 1
                    oADODBCommandLCL.CommandText = "INSERT INTO DTSAFBANKFILEREJ(FILE_ID,REJ_FILE_ID,HPNUM,POSITION,NO_ERR,MESS) VALUES (?,?,?,?,'','')"
                    ' Parameters are appended on the first pass only and their values replaced
                    ' afterwards, keeping the order FILE_ID, REJ_FILE_ID, HPNUM, POSITION that the
                    ' four markers expect.
                    If i = 0 Then
                        oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
                        oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("REJ_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, GenLinkFile))
                        oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oListParentFileDataId(i).hpnum))
                        oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, , CLng(p_oListParentFileDataId(i).position)))
                        ' Index 3 is POSITION, the fourth parameter appended; as adNumeric it gets
                        ' an explicit precision of 16 digits and a scale of 0.
                        oADODBCommandLCL.Parameters(3).NumericScale = 0
                        oADODBCommandLCL.Parameters(3).Precision = 16
                    Else
                        oADODBCommandLCL.Parameters("FILE_ID").Value = parentId
                        oADODBCommandLCL.Parameters("REJ_FILE_ID").Value = GenLinkFile
                        oADODBCommandLCL.Parameters("HPNUM").Value = p_oListParentFileDataId(i).hpnum
                        oADODBCommandLCL.Parameters("POSITION").Value = CLng(p_oListParentFileDataId(i).position)
                    End If
                    oADODBCommandLCL.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                Next

                ' Deleting from the last index down keeps the remaining indexes valid while the
                ' collection shrinks, and leaves the command with no parameters for the next
                ' block's Append calls.
                For j = oADODBCommandLCL.Parameters.Count - 1 To 0 Step -1
                    oADODBCommandLCL.Parameters.Delete(j)
                Next
            Else

                ' Create a child parent file to delete reject transactions 
                LZMA.Decompress(xmlByteArray, ParentFileName)

                ' This profile name is passed to m_GenLinkFile and to FMTWorkExecute below; the
                ' fast path never reads it.
                ActualAfPrf = "DelRejet"

                ' The error file gets a CORPS, RECORD, NO_ERR, MESS header and one quoted row per
                ' selected transaction, written in the same pass that inserts the reject rows.
                Using sw = New StreamWriter(File.Open(ErrFileName, FileMode.Create))
                    For i As Integer = 0 To p_oListParentFileDataId.Count - 1
                        oADODBCommandLCL.CommandText = "INSERT INTO DTSAFBANKFILEREJ(FILE_ID,REJ_FILE_ID,HPNUM,POSITION,NO_ERR,MESS) VALUES (?,?,?,?,'','')"
                        If i = 0 Then
                            sw.WriteLine("CORPS" & fieldSep & "RECORD" & fieldSep & "NO_ERR" & fieldSep & "MESS")
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("REJ_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, GenLinkFile))
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oListParentFileDataId(i).hpnum))
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, , CLng(p_oListParentFileDataId(i).position)))
                            oADODBCommandLCL.Parameters(3).NumericScale = 0
                            oADODBCommandLCL.Parameters(3).Precision = 16
                        Else
                            oADODBCommandLCL.Parameters("FILE_ID").Value = parentId
                            oADODBCommandLCL.Parameters("REJ_FILE_ID").Value = GenLinkFile
                            oADODBCommandLCL.Parameters("HPNUM").Value = p_oListParentFileDataId(i).hpnum
                            oADODBCommandLCL.Parameters("POSITION").Value = CLng(p_oListParentFileDataId(i).position)
                        End If
                        oADODBCommandLCL.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        ' With a separator of ";", hpnum A1 at position 7 gives the row
                        ' "A1";"7";"";"" with the last two columns empty.
                        sw.WriteLine("""" & p_oListParentFileDataId(i).hpnum & """" & fieldSep & """" & CStr(p_oListParentFileDataId(i).position) & """" & fieldSep & """""" & fieldSep & """""")
                    Next
                    For j = oADODBCommandLCL.Parameters.Count - 1 To 0 Step -1
                        oADODBCommandLCL.Parameters.Delete(j)
                    Next
                End Using


                ' The modification file gets one row per selected transaction: DATEOPE through
                ' MOTIFECO carry a value only when it changed, MSGID is the first 35 characters of
                ' the new id, and the five columns after it are written empty.
                Using sw = New StreamWriter(File.Open(ModFileName, FileMode.Create))

                    For i As Integer = 0 To p_oListParentFileDataId.Count - 1
                        ' Each current DTSAFBANKFILECP value is compared with the earliest
                        ' DTSAFBANKFILECP_MODIF row (minimum MODIFDATE) for the same FILE_ID,
                        ' POSITION and HPNUM; the query returns a '1' flag where they differ, next
                        ' to the current value.
                        oADODBCommandLCL.CommandText = "SELECT " & _
                                "CASE WHEN DTSAFBANKFILECP.CTL_URGENT = M1.CTL_URGENT THEN '0' ELSE '1' END AS MOD_CTL_URGENT, DTSAFBANKFILECP.CTL_URGENT, " & _
                                "CASE WHEN DTSAFBANKFILECP.CTL_EXEC_DATE = M1.CTL_EXEC_DATE THEN '0' ELSE '1' END AS MOD_CTL_EXEC_DATE, DTSAFBANKFILECP.CTL_EXEC_DATE," & _
                                "CASE WHEN DTSAFBANKFILECP.MOTIF_ECO = M1.MOTIF_ECO THEN '0' ELSE '1' END AS MOD_MOTIF_ECO, DTSAFBANKFILECP.MOTIF_ECO," & _
                                "CASE WHEN DTSAFBANKFILECP.FEES_IMPUTATION = M1.FEES_IMPUTATION THEN '0' ELSE '1' END AS MOD_FEES_IMPUTATION, DTSAFBANKFILECP.FEES_IMPUTATION" & vbCrLf & _
                                "FROM DTSAFBANKFILECP_MODIF M1, DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = ? " & vbCrLf & _
                                "AND DTSAFBANKFILECP.POSITION = ? " & vbCrLf & _
                                "AND DTSAFBANKFILECP.HPNUM = ?" & vbCrLf & _
                                "AND DTSAFBANKFILECP.FILE_ID = M1.FILE_ID AND DTSAFBANKFILECP.POSITION = M1.POSITION AND DTSAFBANKFILECP.HPNUM = M1.HPNUM" & vbCrLf & _
                                "AND MODIFDATE = (SELECT min(MODIFDATE) FROM DTSAFBANKFILECP_MODIF M2 WHERE DTSAFBANKFILECP.FILE_ID = M2.FILE_ID AND DTSAFBANKFILECP.POSITION = M2.POSITION AND DTSAFBANKFILECP.HPNUM = M2.HPNUM)"

                        If i = 0 Then
                            sw.WriteLine("CORPS" & fieldSep & "RECORD" & fieldSep & "DATEOPE" & fieldSep & "FEESIMPUTATION" & fieldSep & "URGENT" & fieldSep & "MOTIFECO" & fieldSep & "MSGID" & fieldSep & "PAYMENT_METHOD" & fieldSep & "BATCHBOOKING" & fieldSep & "SERVICELEVEL" & fieldSep & "LOCALINSTRUMENT" & fieldSep & "CATEGORYPURPOSE")
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
                            ' Marker order here is FILE_ID, POSITION, HPNUM to match the WHERE
                            ' clause, so POSITION sits at index 1 rather than 3.
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("POSITION", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, , CLng(p_oListParentFileDataId(i).position)))
                            oADODBCommandLCL.Parameters(1).NumericScale = 0
                            oADODBCommandLCL.Parameters(1).Precision = 16
                            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("HPNUM", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 16, p_oListParentFileDataId(i).hpnum))
                        Else
                            oADODBCommandLCL.Parameters("FILE_ID").Value = parentId
                            oADODBCommandLCL.Parameters("POSITION").Value = CLng(p_oListParentFileDataId(i).position)
                            oADODBCommandLCL.Parameters("HPNUM").Value = p_oListParentFileDataId(i).hpnum
                        End If

                        oADODBRecordSetLCL = oADODBCommandLCL.Execute()
                        ' A transaction with no modification row returns no record and falls to
                        ' the Else, which writes the same row shape with all four change columns
                        ' empty.
                        If Not oADODBRecordSetLCL.EOF Then
                            ' A change column is filled only when its MOD_ flag is not "0" and the
                            ' current value is not null; a changed CTL_EXEC_DATE is formatted
                            ' ddMMyyyy with the invariant culture, so the fifth of March is
                            ' written starting with 0503.
                            sw.WriteLine("""" & p_oListParentFileDataId(i).hpnum & """" & fieldSep & """" & CStr(p_oListParentFileDataId(i).position) & """" & _
                                        fieldSep & """" & _
                                        If(oADODBRecordSetLCL.Fields("MOD_CTL_EXEC_DATE").Value.ToString = "0", "", If(oADODBRecordSetLCL.Fields("CTL_EXEC_DATE").Value Is DBNull.Value, "", CDate(oADODBRecordSetLCL.Fields("CTL_EXEC_DATE").Value).ToString("ddMMyyyy", CultureInfo.InvariantCulture))) & """" & fieldSep & """" & _
                                        If(oADODBRecordSetLCL.Fields("MOD_FEES_IMPUTATION").Value.ToString = "0", "", If(oADODBRecordSetLCL.Fields("FEES_IMPUTATION").Value Is DBNull.Value, "", oADODBRecordSetLCL.Fields("FEES_IMPUTATION").Value.ToString)) & """" & fieldSep & """" & _
                                        If(oADODBRecordSetLCL.Fields("MOD_CTL_URGENT").Value.ToString = "0", "", If(oADODBRecordSetLCL.Fields("CTL_URGENT").Value Is DBNull.Value, "", oADODBRecordSetLCL.Fields("CTL_URGENT").Value.ToString)) & """" & fieldSep & """" & _
                                        If(oADODBRecordSetLCL.Fields("MOD_MOTIF_ECO").Value.ToString = "0", "", If(oADODBRecordSetLCL.Fields("MOTIF_ECO").Value Is DBNull.Value, "", oADODBRecordSetLCL.Fields("MOTIF_ECO").Value.ToString)) & """" & fieldSep & """" & _
                                        GenLinkFile.Substring(0, 35) & """" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""")
                            ' bExecDate and bUrgent become true as soon as any one selected
                            ' transaction changed that field and stay true for the rest of the
                            ' loop; together with the format they choose the build path below.
                            If oADODBRecordSetLCL.Fields("MOD_CTL_EXEC_DATE").Value.ToString = "1" Then bExecDate = True
                            If oADODBRecordSetLCL.Fields("MOD_CTL_URGENT").Value.ToString = "1" Then bUrgent = True
                        Else
                            sw.WriteLine("""" & p_oListParentFileDataId(i).hpnum & """" & fieldSep & """" & CStr(p_oListParentFileDataId(i).position) & """" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """" & _
                                        GenLinkFile.Substring(0, 35) & """" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""" & fieldSep & """""")
                        End If
                        oADODBRecordSetLCL.Close()
                        oADODBRecordSetLCL = Nothing
                    Next


                    For j = oADODBCommandLCL.Parameters.Count - 1 To 0 Step -1
                        oADODBCommandLCL.Parameters.Delete(j)
                    Next
                End Using

                ' Example: an SCT or XML format with only an urgency change gives 1; the same
                ' change on any other format leaves 0 and the run goes to the external formatter;
                ' an execution-date change gives 1 or 2 depending on the format prefix.
                If ActualAfFmt.StartsWith("SCT") Or ActualAfFmt.StartsWith("XML") Then
                    If bExecDate OrElse bUrgent Then iTrnStatus = 1
                Else
                    If bExecDate Then iTrnStatus = 2
                End If

                If iTrnStatus = 1 OrElse iTrnStatus = 2 Then
                    If iTrnStatus = 1 Then
                        ' The loops below open each listChildFileName entry with an ".out" suffix,
                        ' so the names in the list after m_SplitFile and m_GenLinkFile decide
                        ' which files are merged; cnx is handed to m_GenLinkFile and closed in the
                        ' Finally.
                        m_SplitFile(ModFileName, fieldSep, listChildFileName, ErrFileName, "DATEOP_AND_URGT")
                        m_GenLinkFile(fieldSep, listChildFileName, ParentFileName, cnx, ActualAfFmt, ActualAfPrf)

                        Dim oFastXmlFile As SERVEROBRLib.FastXmlFile = Nothing
                        Dim oResult As Object = Nothing
                        Dim strGrp As String = ""

                        oFastXmlFile = New SERVEROBRLib.FastXmlFile

                        ' The merged child is an XML document: the parent's XML header and
                        ' Document attributes, one root element, a group header, then every PmtInf
                        ' block of every listed output in list order, then the closing tags.
                        Using swChild = New StreamWriter(File.Open(ChildFileName, FileMode.Create))
                            oFastXmlFile.SetDoc(ParentFileName)
                            swChild.WriteLine(oFastXmlFile.XMLHeader)
                            swChild.WriteLine("<Document " & oFastXmlFile.FirstAttributesValue("Document") & ">")
                            Dim bPain02 As Boolean = False
                            Dim bHead03 As Boolean = False
                            Dim bPP2019 As Boolean = False
                            ' The root is chosen by probing the parent in order for
                            ' pain.001.001.02, then CBIPaymentRequest, else CstmrCdtTrfInitn; the
                            ' flag set here writes the matching closing tag at the end.
                            oResult = oFastXmlFile.FirstXMLValue("pain.001.001.02")
                            If Not String.IsNullOrEmpty(oResult.ToString()) Then
                                bPain02 = True
                                swChild.WriteLine("<pain.001.001.02>")
                            Else
                                oResult = oFastXmlFile.FirstXMLValue("CBIPaymentRequest")
                                If Not String.IsNullOrEmpty(oResult.ToString()) Then
                                    bPP2019 = True
                                    swChild.WriteLine("<CBIPaymentRequest>")
                                Else
                                    bHead03 = True
                                    swChild.WriteLine("<CstmrCdtTrfInitn>")
                                End If
                            End If
                            oResult = oFastXmlFile.FirstXMLValue("GrpHdr")
                            ' When every transaction of the parent is selected its GrpHdr is
                            ' copied unchanged; otherwise it is held in strGrp and rewritten once
                            ' the totals of the listed outputs are known.
                            If nbRecParent = p_oListParentFileDataId.Count Then
                                If Not String.IsNullOrEmpty(oResult.ToString()) Then swChild.WriteLine(oResult.ToString())
                            Else
                                If Not String.IsNullOrEmpty(oResult.ToString()) Then strGrp = oResult.ToString()
                            End If
                            oFastXmlFile.CloseDoc()

                            ' Totals are summed over the GrpHdr of each ".out" file, e.g. CtrlSum
                            ' 100.5 and 20 with NbOfTxs 3 and 1 give 120.5 and 4; parsing and
                            ' formatting use the invariant culture so a decimal point is read and
                            ' written whatever the server locale.
                            If nbRecParent <> p_oListParentFileDataId.Count Then
                                Dim xDoc As New System.Xml.XmlDocument
                                Dim CtrlSum As Double = 0
                                Dim nbOfTxS As Long = 0
                                For i As Integer = 0 To listChildFileName.Count - 1
                                    oFastXmlFile.SetDoc(listChildFileName(i) & ".out")
                                    oResult = oFastXmlFile.FirstXMLValue("GrpHdr")
                                    If Not String.IsNullOrEmpty(oResult.ToString()) Then
                                        xDoc.LoadXml(oResult.ToString())
                                        Dim navigator As XPathNavigator = xDoc.CreateNavigator()

                                        Dim selectedNode As XPathNavigator = Nothing
                                        selectedNode = navigator.SelectSingleNode("/GrpHdr/CtrlSum")
                                        If selectedNode IsNot Nothing Then
                                            CtrlSum += Double.Parse(selectedNode.Value, CultureInfo.InvariantCulture)
                                        End If
                                        selectedNode = navigator.SelectSingleNode("/GrpHdr/NbOfTxs")
                                        If selectedNode IsNot Nothing Then
                                            nbOfTxS += Long.Parse(selectedNode.Value, CultureInfo.InvariantCulture)
                                        End If
                                    End If
                                    oFastXmlFile.CloseDoc()
                                Next

                                strGrp = oFastXmlFile.ModifyBlock(strGrp, "/GrpHdr/CtrlSum", CtrlSum.ToString(CultureInfo.InvariantCulture))
                                strGrp = oFastXmlFile.ModifyBlock(strGrp, "/GrpHdr/NbOfTxs", nbOfTxS.ToString(CultureInfo.InvariantCulture))
                                ' MsgId becomes the first 35 characters of the new id, the same
                                ' value written in the MSGID column of the modification file.
                                strGrp = oFastXmlFile.ModifyBlock(strGrp, "/GrpHdr/MsgId", GenLinkFile.Substring(0, 35))
                                swChild.WriteLine(strGrp)
                            End If

                            For i As Integer = 0 To listChildFileName.Count - 1
                                oFastXmlFile.SetDoc(listChildFileName(i) & ".out")
                                oResult = oFastXmlFile.FirstXMLValue("PmtInf")
                                ' NextXMLValue is called until it returns an empty string, copying
                                ' each PmtInf block in document order.
                                While Not String.IsNullOrEmpty(oResult.ToString())
                                    swChild.WriteLine(oResult.ToString())
                                    oResult = oFastXmlFile.NextXMLValue
                                End While
                                oFastXmlFile.CloseDoc()
                            Next
                            If bPain02 Then swChild.WriteLine("</pain.001.001.02>")
                            If bPP2019 Then swChild.WriteLine("</CBIPaymentRequest>")
                            If bHead03 Then swChild.WriteLine("</CstmrCdtTrfInitn>")
                            swChild.WriteLine("</Document>")
                        End Using
                    End If

                    If iTrnStatus = 2 Then
                        m_SplitFile(ModFileName, fieldSep, listChildFileName, ErrFileName, "DATEOP")
                        m_GenLinkFile(fieldSep, listChildFileName, ParentFileName, cnx, ActualAfFmt, ActualAfPrf)

                        ' On this path the child is the plain concatenation of the ".out" files,
                        ' line by line in list order; each reader detects a byte order mark, so a
                        ' mark at the start of a part is not copied as text.
                        Using swChild = New StreamWriter(File.Open(ChildFileName, FileMode.Create))
                            For i As Integer = 0 To listChildFileName.Count - 1
                                Using srChild = New StreamReader(listChildFileName(i) & ".out", True)
                                    Dim nextLine As String = ""
                                    nextLine = srChild.ReadLine()
                                    While nextLine IsNot Nothing
                                        swChild.WriteLine(nextLine)
                                        nextLine = srChild.ReadLine()
                                    End While
                                End Using
                            Next
                        End Using

                        Using stmChildLocBase = File.OpenRead(ChildFileName)
                            ' The buffer is sized from the file length and filled by one Read
                            ' call; an empty file reads 0 bytes and the empty array is left
                            ' uncompressed.
                            oByteArray = New Byte(CType(New System.IO.FileInfo(ChildFileName).Length, Integer) - 1) {}
                            If stmChildLocBase.Read(oByteArray, 0, oByteArray.Length) > 0 Then
                                oByteArray = LZMA.Compress(oByteArray)
                            End If
                        End Using
                    End If

                Else
                    ' Only the first three of the four bytes read are compared with the UTF-8 byte
                    ' order mark EF BB BF; when the parent lacks it, an empty ChildFileName is
                    ' created before the formatter runs.
                    Using TXTTrnCtls As New FileStream(ParentFileName, FileMode.Open, FileAccess.Read)
                        Dim bom(4) As Byte
                        TXTTrnCtls.Read(bom, 0, 4)
                        If bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                        Else
                            Using File.Create(ChildFileName)
                            End Using
                        End If
                    End Using

                    ' The arguments form one string in this order: parent, child and error paths
                    ' in quotes, Y, the field separator, PASDEVISU, the /AFMODIF modification file
                    ' and the connection string.
                    strCmd = " """ & ParentFileName & """"
                    strCmd = strCmd & " """ & ChildFileName & """"
                    strCmd = strCmd & " """ & ErrFileName & """"
                    strCmd = strCmd & " Y "
                    strCmd = strCmd & " " & fieldSep & " "
                    strCmd = strCmd & " PASDEVISU"
                    strCmd = strCmd & " /AFMODIF:""" & ModFileName & """"
                    ' Double quotes inside Dsn_Fi are escaped as \" so the connection string stays
                    ' a single quoted argument.
                    strCmd = strCmd & " -transcoconnection:""" & Dsn_Fi.Replace("""", "\""") & """"

                    Dim oCFFmtRun As CFFMTMODLib.CFFmtRun = New CFFMTMODLib.CFFmtRun
                    ' cnx is a separate connection from oADODBConnectionLCL, so statements run on
                    ' it are not part of the transaction begun above.
                    cnx.Open(Dsn_Fi)
                    oCFFmtRun.ActiveConnection = cnx
                    oCFFmtRun.FMTConnect("RALMEDEX")

                    Dim iFmtStatus As Integer = 10
                    Dim iWorkType As Integer = 0
                    UpdateWorkType(iWorkType, WorkType.ERROROUT, False)
                    UpdateWorkType(iWorkType, WorkType.TRACE, False)

                    ' A nonzero result fetches the error text into ErrDescription; the trace is
                    ' read in every case so it can travel with any error.
                    Dim iFmtResult As Integer = oCFFmtRun.FMTWorkExecute("RALMEDEX", ActualAfFmt, ActualAfPrf, strCmd, "", False, iFmtStatus, iWorkType)
                    If iFmtResult <> 0 Then
                        Dim errNumberLCL As Integer
                        oCFFmtRun.FMTGetErrorString(ErrDescription, errNumberLCL)
                    End If

                    ErrMessage = oCFFmtRun.FMTReadTraceEx()

                    ' A missing child file counts as an error even when FMTWorkExecute returned 0,
                    ' because the read below needs that file.
                    If Not IO.File.Exists(ChildFileName) Then
                        ErrDescription = ErrDescription & "[Link file was not created.]"
                    End If

                    If Not String.IsNullOrEmpty(ErrDescription) Then RaiseComException("Error [" & ErrDescription & "] Trace [" & ErrMessage & "]")
                End If

                'Read the Child
                Using stmChild = File.OpenRead(ChildFileName)
                    ' This read runs after every path of the Else branch and replaces oByteArray,
                    ' so the stored content always comes from ChildFileName at this point.
                    oByteArray = New Byte(CType(New System.IO.FileInfo(ChildFileName).Length, Integer) - 1) {}
                    If stmChild.Read(oByteArray, 0, oByteArray.Length) > 0 Then
                        oByteArray = LZMA.Compress(oByteArray)
                    End If
                End Using

            End If

            ' The child row gets STATUS 102, the current time through the ODBC now() escape and
            ' FILE_ID_CHILDOF pointing at the parent, with format and job columns copied from it;
            ' parameters bind by the order of the "?" markers, not by their names.
            oADODBCommandLCL.CommandText = "INSERT INTO DTSAFBANKFILE (FILE_ID_CHILDOF,STATUS,DATECREA,VPNAME,FMTFAMTYPE,FMTFORMAT,FILECONTENT,JOBPROFILE,JOBCREATOR,JOBCATALOG,FILE_ID,IDWF,STATUS_USER_CODE) VALUES (?,102,{fn now()},?,?,?,?,?,?,?,?,?,?)"
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID_CHILDOF", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, strVPNAME))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FMTFAMTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, iDestFmtFamType))
            ' FMTFAMTYPE is declared with precision 1 and scale 0, one digit with no decimals,
            ' while IDWF at index 9 allows 16 digits.
            oADODBCommandLCL.Parameters(2).NumericScale = 0
            oADODBCommandLCL.Parameters(2).Precision = 1
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FMTFORMAT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 25, ActualAfFmt))
            ' FILECONTENT is bound as long binary with the largest declared size, so a compressed
            ' child of any length fits the parameter.
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILECONTENT", ADODB.DataTypeEnum.adLongVarBinary, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, oByteArray))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("JOBPROFILE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, strDestProfile))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("JOBCREATOR", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, strDestCreator))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("JOBCATALOG", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, strDestAfCat))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, GenLinkFile))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("IDWF", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, iIdWf))
            oADODBCommandLCL.Parameters(9).NumericScale = 0
            oADODBCommandLCL.Parameters(9).Precision = 16
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, User_Name))
            oADODBCommandLCL.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            For j = oADODBCommandLCL.Parameters.Count - 1 To 0 Step -1
                oADODBCommandLCL.Parameters.Delete(j)
            Next

            ' The parent becomes 22 when its DTSAFBANKFILEREJ rows, counted over earlier runs and
            ' this one, equal its DTSAFBANKFILECP rows, and 12 otherwise: with 5 transactions,
            ' rejecting 2 now after 3 earlier gives 22, rejecting only 2 in total gives 12.
            oADODBCommandLCL.CommandText = "UPDATE DTSAFBANKFILE SET STATUS =" & vbCrLf &
                                    "CASE " & vbCrLf &
                                            "WHEN (SELECT COUNT(*) FROM DTSAFBANKFILEREJ WHERE FILE_ID = ?) = (SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE FILE_ID = ?) THEN " & vbCrLf &
                                                "22" & vbCrLf &
                                            "ELSE " & vbCrLf &
                                                "12" & vbCrLf &
                                    "END, STATUS_DATE = {fn now()},  STATUS_USER_CODE = ?" & vbCrLf &
                                  "WHERE STATUS in (11,12,20) AND FILE_ID = ?"
            ' REJ_FILE_ID and CP_FILE_ID only label the two subquery markers; both carry the
            ' parent id.
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("REJ_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("CP_FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, User_Name))
            oADODBCommandLCL.Parameters.Append(oADODBCommandLCL.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, parentId))
            oADODBCommandLCL.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' The reject rows, the child row and the parent status update are committed together,
            ' only after all of them ran without error.
            oADODBConnectionLCL.CommitTrans()
            oADODBCommandLCL = Nothing
            oADODBConnectionLCL.Close()
            oADODBConnectionLCL = Nothing

        Catch ex As Exception
            ' Any failure passes the recordset, command, connection and transaction level to
            ' FreeDbContext before the exception is rethrown.
            FreeDbContext(oADODBRecordSetLCL, oADODBCommandLCL, oADODBConnectionLCL, iTxnBeginning)
            Throw ex
        Finally
            ' Unless Debug is set, the four fixed temp files and each listed file with its ".err"
            ' and ".out" variants are removed, whether the run succeeded or failed.
            If Not Debug Then
                If Not String.IsNullOrWhiteSpace(ParentFileName) AndAlso System.IO.File.Exists(ParentFileName) Then
                    System.IO.File.Delete(ParentFileName)
                End If
                If Not String.IsNullOrWhiteSpace(ChildFileName) AndAlso System.IO.File.Exists(ChildFileName) Then
                    System.IO.File.Delete(ChildFileName)
                End If
                If Not String.IsNullOrWhiteSpace(ErrFileName) AndAlso System.IO.File.Exists(ErrFileName) Then
                    System.IO.File.Delete(ErrFileName)
                End If
                If Not String.IsNullOrWhiteSpace(ModFileName) AndAlso System.IO.File.Exists(ModFileName) Then
                    System.IO.File.Delete(ModFileName)
                End If
                For i As Integer = 0 To listChildFileName.Count - 1
                    If IO.File.Exists(listChildFileName.Item(i)) Then IO.File.Delete(listChildFileName.Item(i))
                    If IO.File.Exists(listChildFileName.Item(i) & ".err") Then IO.File.Delete(listChildFileName.Item(i) & ".err")
                    If IO.File.Exists(listChildFileName.Item(i) & ".out") Then IO.File.Delete(listChildFileName.Item(i) & ".out")
                Next
            End If

            ' cnx is created at the start but opened only on some paths, so it is closed only when
            ' its state is open.
            If cnx IsNot Nothing Then
                If cnx.State = ADODB.ObjectStateEnum.adStateOpen Then
                    cnx.Close()
                End If
                cnx = Nothing
            End If
        End Try
    End Function

End Class

Imports System.IO
Imports ADODB
Imports CFFMTMODLib
Imports SevenZip
Imports DTSCOMMONPAY.MANAGEFILE
Imports Microsoft.VisualBasic.CallType


Public Class ImplMANAGEFILE
    Inherits ZALDALIN.BASE


    Function Edition(ByVal p_strFileId As String, ByVal p_strWorkGrp As String) As String


        Dim l_strPdfName As String = String.Format("{0}{1}.pdf", Path.GetTempPath(), p_strFileId)
        Dim l_strFiName As String = String.Concat(Path.GetTempPath(), p_strFileId, "_bankfilepdf.in")


        Dim l_objDbConn As New ADODB.Connection
        Dim l_objDbCmd As New ADODB.Command
        Dim l_objDbRecordset As New ADODB.Recordset
        Dim l_strProj As String = ""
        Dim l_strWork As String = ""


        Dim l_strParam As String = ""
        Dim l_strErr As String = ""
        Dim l_strTrace As String = ""
        Dim l_FileContent As Byte() = Nothing


        Try


            l_objDbConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_objDbConn.Open(Dsn_Fi)


            l_objDbCmd.ActiveConnection = l_objDbConn
            l_objDbCmd.CommandText = "SELECT FMTFORMAT,FILECONTENT FROM DTSAFBANKFILE WHERE FILE_ID = ?"
            l_objDbCmd.Parameters.Append(l_objDbCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
            l_objDbRecordset = l_objDbCmd.Execute
            l_objDbCmd.Parameters.Delete("FILE_ID")


            If Not l_objDbRecordset.EOF Then
                l_strProj = l_objDbRecordset.Fields("FMTFORMAT").Value.ToString
                l_FileContent = CType(l_objDbRecordset.Fields("FILECONTENT").Value, Byte())
            End If
            l_objDbRecordset.Close()
            l_objDbRecordset = Nothing


            If l_strProj = "" Then
                RaiseComException("Format not found for file id [" & p_strFileId & "]")
            End If

            If m_objNavXmlDtsEdition Is Nothing Then
                RaiseComException("Cannot read dts_editions file for file id [" & p_strFileId & "] and project [" & l_strProj & "]")
            End If

            Dim l_objNavNode As XPath.XPathNavigator = m_objNavXmlDtsEdition.SelectSingleNode("/edition_list/tenant[@t='" & p_strWorkGrp & "']/e[@proj='" & l_strProj & "']")
            If l_objNavNode Is Nothing Then
                l_objNavNode = m_objNavXmlDtsEdition.SelectSingleNode("/edition_list/tenant[@t='DEFAULT']/e[@proj='" & l_strProj & "']")

                If l_objNavNode Is Nothing Then
                    RaiseComException("Work not found for file id [" & p_strFileId & "] and project [" & l_strProj & "]")
                Else
                    l_strWork = l_objNavNode.Value.ToString
                End If
            Else
                l_strWork = l_objNavNode.Value.ToString
            End If


            LZMA.Decompress(l_FileContent, l_strFiName)


            l_strParam = String.Format("""{0}"" {1} {2} ""{3}"" ref:""{4}""", l_strFiName, "Y", "P", l_strPdfName, p_strFileId)
            Dim l_objFMTCF As New CFFMTRun
            l_objFMTCF.ActiveConnection = l_objDbConn


            l_objFMTCF.FMTConnect("DTS")


            Dim l_iRetCode As Integer
            Dim l_iTWM As Integer = 10
            Dim l_iWT As Integer = 0
            UpdateWorkType(l_iWT, WorkType.ERROROUT, False)
            UpdateWorkType(l_iWT, WorkType.TRACE, False)
            l_iRetCode = l_objFMTCF.FMTWorkExecute("DTS", l_strProj, l_strWork, l_strParam, "", False, l_iTWM, l_iWT)


            If Not l_iRetCode = 0 Then
                Dim iAfaErr As Integer
                l_objFMTCF.FMTGetErrorString(l_strErr, iAfaErr)
            End If


            l_strTrace = l_objFMTCF.FMTReadTraceEx


            If Not File.Exists(l_strPdfName) Then
                l_strErr = l_strErr & "[Pdf file was not created.]"
            End If


            If Not String.IsNullOrEmpty(l_strErr) Then
                RaiseComException("Error [" & l_strErr & "] Trace [" & l_strTrace & "]")
            End If


            l_objDbCmd = Nothing
            l_objDbConn.Close()
            l_objDbConn = Nothing


        Catch ex As Exception
            FreeDbContext(l_objDbRecordset, l_objDbCmd, l_objDbConn, 0)
            Throw ex
        End Try


        Return l_strPdfName


    End Function


    Sub CleanAndEndWorkflow(ByVal p_strParentFileId As String, ByVal p_strWorkGroup As String, ByVal p_strRootPath As String)


        Dim l_objDbConn As New ADODB.Connection
        Dim l_objDbCmd As New ADODB.Command
        Dim l_objDbRecordset As New ADODB.Recordset
        Dim l_strLinkFileName As String
        Dim l_aParentFileDataId As New Generic.List(Of ParentFileDataId)


        Try


            l_objDbConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_objDbConn.Open(Dsn_Fi)


            l_objDbCmd.ActiveConnection = l_objDbConn
            l_objDbCmd.CommandText = "SELECT FILE_ID,POSITION,HPNUM FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND AFANOID = 0"
            l_objDbCmd.Parameters.Append(l_objDbCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strParentFileId))
            l_objDbRecordset = l_objDbCmd.Execute
            l_objDbCmd.Parameters.Delete("FILE_ID")
            Dim l_objPFIDat As ParentFileDataId
            While Not l_objDbRecordset.EOF
                l_objPFIDat = New ParentFileDataId
                l_objPFIDat.fileid = CStr(l_objDbRecordset.Fields("FILE_ID").Value)
                l_objPFIDat.position = CInt(l_objDbRecordset.Fields("POSITION").Value)
                l_objPFIDat.hpnum = CStr(l_objDbRecordset.Fields("HPNUM").Value)
                l_aParentFileDataId.Add(l_objPFIDat)
                l_objDbRecordset.MoveNext()
            End While
            l_objDbRecordset.Close()
            l_objDbRecordset = Nothing
            l_objDbCmd = Nothing
            l_objDbConn.Close()
            l_objDbConn = Nothing


            If l_aParentFileDataId.Count = 0 Then
                If Debug Then
                    Console.WriteLine("All transactions in the file have an anomaly.")
                End If


            Else
                l_strLinkFileName = GenLinkFile(l_aParentFileDataId)


                EndWorkFlowLinkFile(l_strLinkFileName, p_strWorkGroup, p_strRootPath)
            End If


        Catch ex As Exception
            FreeDbContext(l_objDbRecordset, l_objDbCmd, l_objDbConn, 0)
            Throw ex
        End Try


    End Sub


End Class

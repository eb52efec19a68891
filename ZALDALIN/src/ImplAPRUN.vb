Imports System.Text
Imports ADODB
Imports ZALDALIN.SERVEROBRLib
Imports System.Xml.XPath
Imports System.IO

Public Class ImplAPRUN
    Inherits BASE


    Private Sub GetXmlAttrib(ByRef p_objXmlFastDoc As FastXmlFile, ByRef p_strXmlAttrib As String, _
                             ByVal p_lngIdFile As Long)

        Dim l_strXmlAttrib As String = p_objXmlFastDoc.FirstAttributesValue("payment_list")

        If String.IsNullOrEmpty(l_strXmlAttrib) Then
            p_strXmlAttrib = "origin_application="""" description="""" " & _
                             "idfile=""" & p_lngIdFile.ToString & """"
        Else
            p_strXmlAttrib = l_strXmlAttrib & " " & _
                             "idfile=""" & p_lngIdFile.ToString & """"
        End If

    End Sub

    Private Function m_SaveOriFile(ByVal p_strXmlFile As String, _
            ByRef p_oCmd As ADODB.Command, _
            ByVal p_strIdJob As String) As Long


        Dim l_objQuery As New Text.StringBuilder("", 512)
        Dim l_objCurDate As DateTime = Nothing
        Dim l_rndRandom As New Random

        Dim l_strDateTimeCreat As String
        Dim l_strRandom As String = Nothing
        Dim l_objFi As FileInfo = Nothing

        m_SaveOriFile = 0

        Try

            l_objCurDate = DateTime.Now

            l_strDateTimeCreat = l_objCurDate.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            l_strRandom = (l_rndRandom.Next(l_rndRandom.GetHashCode And Integer.MaxValue)).ToString

            ' find the file
            l_objFi = New FileInfo(p_strXmlFile)

            If Not String.IsNullOrEmpty(p_strIdJob) Then
                ' delete table of file for the same job
                l_objQuery.Append("DELETE FROM DTSPAYORIFILE WHERE IDJOB = ?")
                p_oCmd.CommandText = l_objQuery.ToString
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, p_strIdJob))

                p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                l_objQuery.Remove(0, l_objQuery.Length)

                p_oCmd.Parameters.Delete("IDJOB")
            End If

            ' insert table of file
            l_objQuery.Append("INSERT INTO DTSPAYORIFILE (FILENAME, Random, DATE_TIME_CREAT, FILECREATED, FILEMODIFIED, FILEACCESSED, FILESIZE, IDJOB) VALUES ('")
            l_objQuery.Append(p_strXmlFile.Replace("'", "''"))
            l_objQuery.Append("',")
            l_objQuery.Append(l_strRandom)
            l_objQuery.Append(",")
            l_objQuery.Append(l_strDateTimeCreat)
            l_objQuery.Append(",")
            l_objQuery.Append(l_objFi.CreationTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            l_objQuery.Append(",")
            l_objQuery.Append(l_objFi.LastWriteTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            l_objQuery.Append(",")
            l_objQuery.Append(l_objFi.LastAccessTime.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo))
            l_objQuery.Append(",")
            l_objQuery.Append(l_objFi.Length.ToString)
            l_objQuery.Append(",")
            l_objQuery.Append("'")
            l_objQuery.Append(If(p_strIdJob, "").Replace("'", "''"))
            l_objQuery.Append("'")
            l_objQuery.Append(")")
            p_oCmd.CommandText = l_objQuery.ToString
            l_objQuery.Remove(0, l_objQuery.Length)

            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            ' return the id file
            p_oCmd.CommandText = "select IDFILE from DTSPAYORIFILE where RANDOM = " & l_strRandom & _
                            " AND DATE_TIME_CREAT = " & l_strDateTimeCreat.ToString

            m_SaveOriFile = CLng(p_oCmd.Execute().Fields.Item(0).Value)

            ' free all obj
            l_objFi = Nothing
            l_objCurDate = Nothing
            l_rndRandom = Nothing

        Catch ex As Exception

            l_objQuery = Nothing
            l_objFi = Nothing
            l_objCurDate = Nothing
            l_rndRandom = Nothing

            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[12009]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[12009]" & ex.Message)
            End If
        End Try
    End Function

    Private Shared Function m_IsInFolder(ByVal p_strPrefix As String, ByVal p_strFileName As String) As Boolean
        Dim l_strBase As String = Path.GetDirectoryName(Path.GetFullPath(If(p_strPrefix, "") & "_"))
        Dim l_strDir As String = Path.GetDirectoryName(Path.GetFullPath(p_strFileName))
        Return String.Equals(l_strBase, l_strDir, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function m_IsCp(ByRef p_oCmd As ADODB.Command) As Boolean
        Dim l_objQuery As New Text.StringBuilder("", 256)

        m_IsCp = 0

        Try

            l_objQuery.Append("SELECT IS_CP FROM DTSPAYPARTIES WHERE VPNAME = '")
            l_objQuery.Append(If(Me.Entity_Name, "").Replace("'", "''"))
            l_objQuery.Append("'")

            p_oCmd.CommandText = l_objQuery.ToString
            l_objQuery.Remove(0, l_objQuery.Length)

            p_oCmd.Execute()

            m_IsCp = CBool(p_oCmd.Execute().Fields.Item(0).Value)

            l_objQuery = Nothing

        Catch ex As Exception

            l_objQuery = Nothing

            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[12010]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[12010]" & ex.Message)
            End If
        End Try
    End Function

    Private Function m_IsFiOfCp(ByVal p_strEntity As String, ByRef p_oCmd As ADODB.Command) As Boolean
        Dim l_objQuery As New Text.StringBuilder("", 256)

        m_IsFiOfCp = 0

        Try

            l_objQuery.Append("SELECT count(*) As NUM FROM ENTITE WHERE VPNAME = '")
            l_objQuery.Append(If(p_strEntity, "").Replace("'", "''"))
            l_objQuery.Append("' AND NAME_CP = '")
            l_objQuery.Append(If(Me.Entity_Name, "").Replace("'", "''"))
            l_objQuery.Append("'")

            p_oCmd.CommandText = l_objQuery.ToString
            l_objQuery.Remove(0, l_objQuery.Length)

            p_oCmd.Execute()

            If CInt(p_oCmd.Execute().Fields.Item(0).Value) Then
                m_IsFiOfCp = True
            End If

            l_objQuery = Nothing

        Catch ex As Exception

            l_objQuery = Nothing

            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[12011]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[12011]" & ex.Message)
            End If
        End Try
    End Function

    Public Function ImplSplitXmlFile(ByVal p_strXmlFilePath As String, ByVal p_strXmlFile As String, _
                                ByVal p_strIdJob As String, ByVal p_strOption As String, _
                                ByVal p_strVirType As String) As String

        Dim l_objFastXmlDoc As New FastXmlFile
        Dim l_objInnerXml As Object = Nothing
        Dim l_strXmlHeader As String

        Dim l_strEntity As String
        Dim l_strTransactionCategory As String
        Dim l_strUser As String
        Dim l_strExecute As String
        Dim l_strCurrency As String
        Dim l_strIssuingBank As String
        Dim l_strPriority As String

        Dim l_objXmlNewContent As New Text.StringBuilder("", 8192)
        Dim l_objXMLDoc As New System.Xml.XmlDocument
        Dim l_objXMLNavi As System.Xml.XPath.XPathNavigator = Nothing
        Dim l_objDtSplitFi As New DataTable("ENT")
        Dim l_objColSplitFi As DataColumn = Nothing

        Dim l_Drows() As DataRow
        Dim l_Drow As DataRow = Nothing
        Dim l_objFilterRowFi As New Text.StringBuilder("", 512)
        Dim l_objGuid As New Guid
        Dim l_objQueryFiles As New Text.StringBuilder("", 4096)
        Dim l_arrFiles() As String
        Dim l_lngI As Integer
        Dim l_objFiles As Collections.Generic.Dictionary(Of String, System.IO.StreamWriter)


        Dim l_strFiles As String = ""


        Dim l_lngidFile As Long

        Dim l_objConn As New ADODB.Connection
        Dim l_objCmd As New ADODB.Command

        Dim l_blnAddExecute As Boolean
        Dim l_blnAddCurrency As Boolean
        Dim l_blnAddIssuingBank As Boolean
        Dim l_blnAddPriority As Boolean

        Dim l_lngTransState As Integer = 0

        Dim l_blnIsCp As Boolean = False
        Dim l_strVirType As String = Nothing

        l_objFiles = New System.Collections.Generic.Dictionary(Of String, System.IO.StreamWriter)

        ImplSplitXmlFile = ""

        Try

            l_objXMLDoc.XmlResolver = Nothing

            l_strExecute = Nothing
            l_strCurrency = Nothing
            l_strIssuingBank = Nothing
            l_strPriority = Nothing

            InitCommand(l_objCmd, True)

            l_objConn.CursorLocation = CursorLocationEnum.adUseClient
            l_objConn.Open(Dsn_Fi)

            InitConnection(l_objConn)

            ' Creates data
            l_objColSplitFi = New DataColumn("Entity")
            l_objColSplitFi.DataType = System.Type.GetType("System.String")

            l_objDtSplitFi.Columns.Add(l_objColSplitFi)

            l_objColSplitFi = Nothing
            l_objColSplitFi = New DataColumn("TransactionCategory")
            l_objColSplitFi.DataType = System.Type.GetType("System.String")

            l_objDtSplitFi.Columns.Add(l_objColSplitFi)

            l_objColSplitFi = Nothing
            l_objColSplitFi = New DataColumn("FileName")
            l_objColSplitFi.DataType = System.Type.GetType("System.String")

            l_objDtSplitFi.Columns.Add(l_objColSplitFi)

            l_objColSplitFi = Nothing
            '--------------------------------------------------

            ' New: 10009 : use of Option parameter

            If String.Compare(p_strOption.Substring(0, 1), "Y") = 0 Then
                ' Add columns "Execute", "Currency" or "IssuingBank" if option are on

                ' Creates data
                l_objColSplitFi = New DataColumn("ExecutionDate")
                l_objColSplitFi.DataType = System.Type.GetType("System.String")

                l_objDtSplitFi.Columns.Add(l_objColSplitFi)

                l_objColSplitFi = Nothing

                l_blnAddExecute = True
            Else
                l_blnAddExecute = False
            End If


            If String.Compare(p_strOption.Substring(1, 1), "Y") = 0 Then
                ' Add columns "Execute", "Currency" or "IssuingBank" if option are on

                ' Creates data
                l_objColSplitFi = New DataColumn("Currency")
                l_objColSplitFi.DataType = System.Type.GetType("System.String")

                l_objDtSplitFi.Columns.Add(l_objColSplitFi)

                l_objColSplitFi = Nothing

                l_blnAddCurrency = True
            Else
                l_blnAddCurrency = False
            End If

            If String.Compare(p_strOption.Substring(2, 1), "Y") = 0 Then
                ' Add columns "Execute", "Currency" or "IssuingBank" if option are on

                ' Creates data
                l_objColSplitFi = New DataColumn("IssuingBank")
                l_objColSplitFi.DataType = System.Type.GetType("System.String")

                l_objDtSplitFi.Columns.Add(l_objColSplitFi)

                l_objColSplitFi = Nothing

                l_blnAddIssuingBank = True
            Else
                l_blnAddIssuingBank = False
            End If

            If String.Compare(p_strOption.Substring(3, 1), "Y") = 0 Then
                ' Add columns "Execute", "Currency" or "IssuingBank" if option are on

                ' Creates data
                l_objColSplitFi = New DataColumn("Priority")
                l_objColSplitFi.DataType = System.Type.GetType("System.String")

                l_objDtSplitFi.Columns.Add(l_objColSplitFi)

                l_objColSplitFi = Nothing

                l_blnAddPriority = True
            Else
                l_blnAddPriority = False
            End If

            ' Begin tran
            l_lngTransState = l_objConn.BeginTrans() ' TRANS_STATE_LOCAL

            l_objCmd.ActiveConnection = l_objConn

            l_lngidFile = m_SaveOriFile(p_strXmlFile, l_objCmd, p_strIdJob)

            ' Commit tran
            l_objConn.CommitTrans()
            l_lngTransState = 0


            l_blnIsCp = m_IsCp(l_objCmd)

            l_objFastXmlDoc.SetDoc(p_strXmlFile)

            Dim l_lngTotalNodes As Integer

            l_lngTotalNodes = l_objFastXmlDoc.GetNumberofXMLTag("payment")

            If l_lngTotalNodes = -1 Then
                RaiseComException(ERROR1)
            ElseIf l_lngTotalNodes = 0 Then
                RaiseComException(ERROR2)
            End If

            GetXmlAttrib(l_objFastXmlDoc, l_strFiles, l_lngidFile)

            l_objInnerXml = l_objFastXmlDoc.FirstXMLValue("payment")

            l_strXmlHeader = l_objFastXmlDoc.XMLHeader.ToString

            While Not String.IsNullOrEmpty(l_objInnerXml.ToString)

                l_objXmlNewContent.Append(l_strXmlHeader.ToString)

                l_objXmlNewContent.Append("<payment_list>")
                l_objXmlNewContent.Append(l_objInnerXml.ToString)
                l_objXmlNewContent.Append("</payment_list>")

                l_objXMLDoc.LoadXml(l_objXmlNewContent.ToString)
                l_objXMLNavi = l_objXMLDoc.CreateNavigator

                ' Check if entity is the same for export file and import file 
                If String.Compare(p_strVirType, "OP") = 0 Then
                    l_strEntity = l_objXMLNavi.SelectSingleNode("//payment_list/payment/parties/orderingcustomer_name").Value
                    ' Add payment center options
                    If l_blnIsCp Then
                        If String.Compare(l_strEntity, Entity_Name) <> 0 Then
                            If Not m_IsFiOfCp(l_strEntity, l_objCmd) Then
                                RaiseComException("Importing entity is not payment center of Ordering customer.")
                            End If
                        End If
                    Else
                        If String.Compare(l_strEntity, Entity_Name) <> 0 Then
                            RaiseComException("Ordering customer and Importing entity should be the same.")
                        End If
                    End If
                Else
                    If l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/entity") Is Nothing Then
                        l_strEntity = Entity_Name
                    Else
                        l_strEntity = l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/entity").Value
                    End If
                End If

                l_strTransactionCategory = l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/transaction_category").Value

                l_objFilterRowFi.Append("TransactionCategory = '")
                l_objFilterRowFi.Append(l_strTransactionCategory.Replace("'", "''"))
                l_objFilterRowFi.Append("' AND Entity = '")
                l_objFilterRowFi.Append(l_strEntity.Replace("'", "''"))
                l_objFilterRowFi.Append("'")

                If l_blnAddExecute Then

                    l_strExecute = l_objXMLNavi.SelectSingleNode("//payment_list/payment/transfer/execution_date").Value

                    l_objFilterRowFi.Append("AND ExecutionDate = '")
                    l_objFilterRowFi.Append(l_strExecute.Replace("'", "''"))
                    l_objFilterRowFi.Append("'")
                End If

                If l_blnAddCurrency Then

                    l_strCurrency = l_objXMLNavi.SelectSingleNode("//payment_list/payment/transfer/currency").Value

                    l_objFilterRowFi.Append("AND Currency = '")
                    l_objFilterRowFi.Append(l_strCurrency.Replace("'", "''"))
                    l_objFilterRowFi.Append("'")
                End If

                If l_blnAddIssuingBank Then

                    l_strIssuingBank = l_objXMLNavi.SelectSingleNode("//payment_list/payment/parties/issuingbank_name").Value

                    l_objFilterRowFi.Append("AND IssuingBank = '")
                    l_objFilterRowFi.Append(l_strIssuingBank.Replace("'", "''"))
                    l_objFilterRowFi.Append("'")
                End If

                If l_blnAddPriority Then
                    If l_objXMLNavi.SelectSingleNode("//payment_list/payment/instructions/priority") Is Nothing Then
                        l_strPriority = ""
                    Else
                        l_strPriority = l_objXMLNavi.SelectSingleNode("//payment_list/payment/instructions/priority").Value
                    End If

                    l_objFilterRowFi.Append("AND Priority = '")
                    l_objFilterRowFi.Append(l_strPriority.Replace("'", "''"))
                    l_objFilterRowFi.Append("'")
                End If

                l_Drows = l_objDtSplitFi.Select(l_objFilterRowFi.ToString)

                If l_Drows.Length = 0 Then

                    If String.Compare(p_strVirType, "OP") = 0 Then

                        l_strVirType = "OP"

                        ' P_UIO_respacces_14Y
                        If l_blnIsCp Then
                            If String.Compare(l_strEntity, Entity_Name) <> 0 Then
                                l_strUser = l_objXMLNavi.SelectSingleNode("//payment_list/payment/parties/orderingcustomer_name/@user").Value
                            Else
                                l_strUser = User_Name
                            End If
                        Else
                            l_strUser = User_Name
                        End If

                    Else
                        If l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/user") Is Nothing Then

                            l_strUser = User_Name

                        Else
                            l_strUser = l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/user").Value

                        End If

                        If l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/user") Is Nothing Then
                            l_strUser = User_Name
                        Else
                            l_strUser = l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/affectation/user").Value
                        End If

                        l_strVirType = l_objXMLNavi.SelectSingleNode("//payment_list/payment/general/type").Value

                    End If

                    l_Drow = l_objDtSplitFi.NewRow

                    l_Drow.Item("Entity") = l_strEntity
                    l_Drow.Item("TransactionCategory") = l_strTransactionCategory
                    If l_blnAddExecute Then l_Drow.Item("ExecutionDate") = l_strExecute
                    If l_blnAddCurrency Then l_Drow.Item("Currency") = l_strCurrency
                    If l_blnAddIssuingBank Then l_Drow.Item("IssuingBank") = l_strIssuingBank
                    If l_blnAddPriority Then l_Drow.Item("Priority") = l_strPriority

                    l_objGuid = Guid.NewGuid

                    If String.IsNullOrEmpty(p_strIdJob) Then
                        l_Drow.Item("FileName") = p_strXmlFilePath & "[" & l_strVirType & "][" & l_strEntity & "][" & l_strUser & "]" & l_objGuid.ToString & ".xml"
                    Else
                        l_Drow.Item("FileName") = p_strXmlFilePath & "[" & l_strVirType & "][" & p_strIdJob & "]" & l_objGuid.ToString & ".xml"
                    End If

                    l_objGuid = Nothing

                    If Not m_IsInFolder(p_strXmlFilePath, l_Drow.Item("FileName").ToString) Then
                        RaiseComException("Invalid split file name: " & l_Drow.Item("FileName").ToString)
                    End If

                    l_objDtSplitFi.Rows.Add(l_Drow)

                    If File.Exists(l_Drow.Item("FileName").ToString) Then
                        File.Delete(l_Drow.Item("FileName").ToString)
                    End If

                    If l_objFiles.ContainsKey(l_Drow.Item("FileName").ToString) Then
                        l_objFiles.Add(l_Drow.Item("FileName").ToString, File.CreateText(l_Drow.Item("FileName").ToString))
                    Else
                        l_objFiles.Item(l_Drow.Item("FileName").ToString) = File.CreateText(l_Drow.Item("FileName").ToString)
                    End If


                    l_objFiles.Item(l_Drow.Item("FileName").ToString).Write(l_strXmlHeader.ToString & _
                                                                    "<payment_list " & l_strFiles & ">" & l_objInnerXml.ToString)

                    If l_objQueryFiles.Length <> 0 Then
                        l_objQueryFiles.Append("?")
                    End If

                    l_objQueryFiles.Append(l_Drow.Item("FileName").ToString)

                    l_Drow = Nothing

                Else
                    l_objFiles.Item(l_Drows(0).Item("FileName").ToString).Write(l_objInnerXml.ToString)
                End If

                l_objXmlNewContent.Remove(0, l_objXmlNewContent.Length)

                l_objFilterRowFi.Remove(0, l_objFilterRowFi.Length)

                l_objXMLDoc.RemoveAll()

                l_objInnerXml = Nothing
                l_objInnerXml = l_objFastXmlDoc.NextXMLValue
            End While

            l_arrFiles = l_objQueryFiles.ToString.Split("?"c)

            For l_lngI = 0 To l_arrFiles.GetLength(0) - 1
                l_objFiles.Item(l_arrFiles(l_lngI)).Write("</payment_list>")
            Next

            l_objFastXmlDoc.CloseDoc()
            l_objCmd = Nothing
            l_objConn.Close()
            l_objConn = Nothing

            ImplSplitXmlFile = l_objQueryFiles.ToString

            Exit Function

        Catch ex As Exception

            l_objFastXmlDoc.CloseDoc()

            l_Drow = Nothing
            l_objGuid = Nothing
            l_objInnerXml = Nothing
            l_objColSplitFi = Nothing

            Dim l_objRs As Recordset = Nothing
            FreeDbContext(l_objRs, l_objCmd, l_objConn, l_lngTransState)

            If Not Me.WriteStackTrace Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[12001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[12001]" & ex.Message)
            End If

        Finally
            If l_objFiles.Count > 0 Then
                For Each key As String In l_objFiles.Keys
                    l_objFiles.Item(key).Close()
                    l_objFiles.Item(key).Dispose()
                Next
            End If

            l_objFilterRowFi = Nothing
            l_objDtSplitFi = Nothing
            l_objXMLNavi = Nothing
            l_objXMLDoc = Nothing
            l_objFastXmlDoc = Nothing

            l_strExecute = Nothing
            l_strCurrency = Nothing
            l_strIssuingBank = Nothing
            l_strPriority = Nothing
            l_objQueryFiles = Nothing

        End Try

    End Function
End Class

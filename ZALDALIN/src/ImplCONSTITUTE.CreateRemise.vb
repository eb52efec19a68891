' Moves the payment remittances of one batch into generation status and builds the SQL that later
' groups their transfers, all through ADO commands on the configured data source. ImplCreateRemise
' and ImplAvailableRmForGen each open a client-cursor connection and start one transaction. They
' map the transfer type string to a handler and optionally write an XML report. They commit at the
' end, or free the connection context and re-raise a coded error. m_ProcessRmForGen checks the
' generation delay and puts each eligible remittance at status 7. m_GetSqlFirstRegroupment returns
' a query that selects only transfers whose remittance has status 7.
Imports System.Xml
Imports ADODB
Imports ZALDALIN.RBTXRef
Imports System.Text
Imports DTSCOMMONPAY.ExceptionManager
Imports DTSCOMMONPAY.CommonPayFC
Imports DTSCOMMONPAY.PERFORMANCE
Imports System.IO
Imports SevenZip
Imports System.Text.RegularExpressions

Partial Public Class ImplCONSTITUTE
   Inherits BASE

   ''' <summary>
   ''' Runs inside the caller's transaction on the caller's command and does four steps in order:
   ''' read the category delay, check that some transfer is due, reject remittances already grouped,
   ''' then set each remittance of the batch to status 7 with a history row. Any failed check raises
   ''' an error that this method's catch re-raises as [11020].
   ''' </summary>
   Private Sub m_ProcessRmForGen(ByRef p_oCmd As Command, ByVal p_lngIdbatch As Long, ByVal p_strVirType As String, ByRef p_oRptFile As StreamWriter, ByRef p_objOption As REQUESTDATA)
      Dim l_strSQL As New StringBuilder("", 512)
      Dim l_oRecordsetRemise As Recordset = Nothing
      ' Number of days before the operation date from which a transfer may be generated; 0 turns
      ' the due-date check off.
      Dim l_lngKEPTDAY As Integer
      Dim l_bAnnulOrder As Boolean = False
      Try
         'Delai de conservation
         l_strSQL.Append("SELECT CAT_TRANS_PAY.DAYBEFOREEXECGEN FROM DTSPAYCAT_TRANS_PAY CAT_TRANS_PAY WHERE CAT_TRANS_PAY.IDCAT IN ")
         l_strSQL.Append("(SELECT DISTINCT IDCAT FROM DTSPAYVIR VIR WHERE VIR.IDBATCH =")
         l_strSQL.Append(p_lngIdbatch.ToString)
         l_strSQL.Append(" AND VIR.VPNAME = '")
         l_strSQL.Append(Entity_Name.Replace("'", "''"))
         l_strSQL.Append("')")
         l_strSQL.Append(" AND CAT_TRANS_PAY.VPNAME = '")
         l_strSQL.Append(Entity_Name.Replace("'", "''"))
         l_strSQL.Append("'")
         l_strSQL.Append(" AND CAT_TRANS_PAY.TYPETRANS =")
         l_strSQL.Append(p_strVirType)
         ' The subquery can match several categories, but only the first returned row is read, so
         ' that category's delay applies to the whole batch.
         p_oCmd.CommandText = l_strSQL.ToString
         l_strSQL.Remove(0, l_strSQL.Length)
         l_oRecordsetRemise = p_oCmd.Execute

         ' An empty recordset and a null or empty column both give 0, which skips the due-date
         ' count below.
         If Not l_oRecordsetRemise.EOF Then
            If String.IsNullOrEmpty(l_oRecordsetRemise.Fields("DAYBEFOREEXECGEN").Value.ToString) Then
               l_lngKEPTDAY = 0
            Else
               l_lngKEPTDAY = CInt(l_oRecordsetRemise.Fields("DAYBEFOREEXECGEN").Value)
            End If
         Else
            l_lngKEPTDAY = 0
         End If

         ' The recordset is released before the variable is reused for the next query.
         FreeDbContext(l_oRecordsetRemise, Nothing, Nothing, 0)
         If l_lngKEPTDAY > 0 Then
            ' Only the current-date function differs by Dsn_FiType: 2 uses SYSDATE, 3 uses
            ' CURRENT_TIMESTAMP and any other value uses GETDATE(). With a delay of 3 and an
            ' OP_DATE on the 10th, a transfer is counted from the 7th onward.
            If Dsn_FiType = 2 Then
               'Test si au moins une OP est à générer
               l_strSQL.Append(" SELECT COUNT(*) As CN FROM DTSPAYVIR VIR WHERE VIR_TYPE = ")
               l_strSQL.Append(p_strVirType)
               l_strSQL.Append(" AND VPNAME = '")
               l_strSQL.Append(Entity_Name.Replace("'", "''"))
               l_strSQL.Append("' AND IDBATCH = ")
               l_strSQL.Append(p_lngIdbatch.ToString)
               l_strSQL.Append(" AND SYSDATE >= OP_DATE - ")
               l_strSQL.Append(l_lngKEPTDAY.ToString)
            ElseIf Dsn_FiType = 3 Then
               'Test si au moins une OP est à générer
               l_strSQL.Append(" SELECT COUNT(*) As CN FROM DTSPAYVIR VIR WHERE VIR_TYPE = ")
               l_strSQL.Append(p_strVirType)
               l_strSQL.Append(" AND VPNAME = '")
               l_strSQL.Append(Entity_Name.Replace("'", "''"))
               l_strSQL.Append("' AND IDBATCH = ")
               l_strSQL.Append(p_lngIdbatch.ToString)
               l_strSQL.Append(" AND CURRENT_TIMESTAMP >= OP_DATE - ")
               l_strSQL.Append(l_lngKEPTDAY.ToString)
            Else
               'Test si au moins une OP est à générer
               l_strSQL.Append(" SELECT COUNT(*) As CN FROM DTSPAYVIR VIR WHERE VIR_TYPE = ")
               l_strSQL.Append(p_strVirType)
               l_strSQL.Append(" AND VPNAME = '")
               l_strSQL.Append(Entity_Name.Replace("'", "''"))
               l_strSQL.Append("' AND IDBATCH = ")
               l_strSQL.Append(p_lngIdbatch.ToString)
               l_strSQL.Append(" AND GETDATE() >= OP_DATE - ")
               l_strSQL.Append(l_lngKEPTDAY.ToString)
            End If
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            l_oRecordsetRemise = p_oCmd.Execute
            ' A zero count means no transfer of the batch has reached its window yet, so ERROR1
            ' stops the whole run.
            If CLng(l_oRecordsetRemise.Fields("CN").Value) = 0 Then RaiseComException(ERROR1)
            FreeDbContext(l_oRecordsetRemise, Nothing, Nothing, 0)
         End If

         ' Test si des OP sont à générer et si elles ont une remise associée (ie si un regroupement pour la génération a déjà eu lieu)
         l_strSQL.Append("SELECT TRSWITHRMVAL.IDREMISE FROM DTSPAYTRSWITHRMVAL TRSWITHRMVAL,DTSPAYREMISE REMISE ")
         l_strSQL.Append("WHERE TRSWITHRMVAL.IDREMISE = REMISE.IDREMISE ")
         l_strSQL.Append("AND REMISE.STATUS = 2 ")
         l_strSQL.Append("AND TRSWITHRMVAL.IDBATCH = ")
         l_strSQL.Append(p_lngIdbatch.ToString)
         l_strSQL.Append(" AND TRSWITHRMVAL.VPNAME = '")
         l_strSQL.Append(Entity_Name.Replace("'", "''"))
         l_strSQL.Append("'")
         ' A remittance still at status 2 that already appears in DTSPAYTRSWITHRMVAL for this
         ' batch and entity makes the run fail with ERROR2.
         p_oCmd.CommandText = l_strSQL.ToString
         l_strSQL.Remove(0, l_strSQL.Length)
         l_oRecordsetRemise = p_oCmd.Execute
         If Not l_oRecordsetRemise.EOF Then RaiseComException(ERROR2)
         FreeDbContext(l_oRecordsetRemise, Nothing, Nothing, 0)
         ' Récupération de la liste des Remises associées au batch traité
         l_strSQL.Append("SELECT REMISE.IDREMISE,REMISE.LIB_REMISE,COUNT(*) AS NUM FROM DTSPAYREMISE REMISE ")
         l_strSQL.Append("WHERE STATUS IN (2,3) ")
         l_strSQL.Append("AND IDREMISE in (SELECT DISTINCT IDREMISE FROM DTSPAYVIR VIR ")
         l_strSQL.Append("WHERE IDBATCH = ")
         l_strSQL.Append(p_lngIdbatch.ToString)
         l_strSQL.Append(" AND VIR_TYPE = ")
         l_strSQL.Append(p_strVirType)
         l_strSQL.Append(" AND VPNAME = '")
         l_strSQL.Append(Entity_Name.Replace("'", "''"))
         l_strSQL.Append("') ")
         l_strSQL.Append("GROUP BY REMISE.IDREMISE,REMISE.LIB_REMISE")
         p_oCmd.CommandText = l_strSQL.ToString
         l_strSQL.Remove(0, l_strSQL.Length)
         ' Each pass issues an UPDATE and then an INSERT on the same command, so the recordset
         ' must stay client-side and stay open while the command is reused.
         l_oRecordsetRemise = p_oCmd.Execute
         ' Pour chaque remise, mettre le statut à 7
         While Not l_oRecordsetRemise.EOF
            l_strSQL.Append(" UPDATE DTSPAYREMISE SET STATUS = 7 WHERE VPNAME = '")
            l_strSQL.Append(Entity_Name.Replace("'", "''"))
            l_strSQL.Append("' AND IDREMISE = ")
            l_strSQL.Append(l_oRecordsetRemise.Fields("IDREMISE").Value.ToString)
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQL.Append("INSERT INTO DTSPAYSTATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
            l_strSQL.Append(l_oRecordsetRemise.Fields("IDREMISE").Value.ToString)
            ' {fn now()} is the ODBC escape for the current timestamp, so the same text works on
            ' every data source type, unlike the date functions above. The N prefix keeps the full
            ' user name as Unicode.
            l_strSQL.Append(",7,{fn now()},'")
            l_strSQL.Append(User_Name.Replace("'", "''"))
            l_strSQL.Append("',N'")
            l_strSQL.Append(FullUser_Name.Replace("'", "''"))
            l_strSQL.Append("')")
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            If l_bAnnulOrder AndAlso String.Compare(p_objOption.Item("ANNULBATCH").ToString, "1") = 0 Then
               Exit While
            End If
            ' For IDREMISE 42, label AB and NUM 5, this writes <row
            ' s="7"><id>42</id><ref><![CDATA[AB]]></ref><n>5</n></row>; the CDATA block lets a
            ' label hold characters such as & without breaking the XML.
            If Gen_Rpt AndAlso p_oRptFile IsNot Nothing Then
               p_oRptFile.Write("<row s=""{3}""><id>{0}</id><ref><![CDATA[{1}]]></ref><n>{2}</n></row>", l_oRecordsetRemise.Fields("IDREMISE").Value.ToString, l_oRecordsetRemise.Fields("LIB_REMISE").Value.ToString, l_oRecordsetRemise.Fields("NUM").Value.ToString, "7")
            End If
            l_oRecordsetRemise.MoveNext()
         End While
         ' The recordset is freed once the loop has visited every listed remittance.
         FreeDbContext(l_oRecordsetRemise, Nothing, Nothing, 0)

         'Mettre à jour le Batch, les remises et les virements associés
         If l_bAnnulOrder AndAlso String.Compare(p_objOption.Item("ANNULBATCH").ToString, "1") = 0 Then
            l_strSQL.Append("UPDATE DTSPAYPAYBATCH SET STATUS = 7 WHERE IDBATCH = ")
            l_strSQL.Append(p_lngIdbatch.ToString)
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            l_strSQL.Append("INSERT INTO DTSPAYSTATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
            l_strSQL.Append(p_lngIdbatch.ToString)
            l_strSQL.Append(",7,{fn now()},'")
            l_strSQL.Append(User_Name.Replace("'", "''"))
            l_strSQL.Append("',N'")
            l_strSQL.Append(FullUser_Name.Replace("'", "''"))
            l_strSQL.Append("')")
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            l_strSQL.Append("INSERT INTO DTSPAYSTATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) SELECT IDREMISE,6,{fn now()},'")
            l_strSQL.Append(User_Name.Replace("'", "''"))
            l_strSQL.Append("',N'")
            l_strSQL.Append(FullUser_Name.Replace("'", "''"))
            l_strSQL.Append("' FROM DTSPAYREMISE REMISE WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM DTSPAYVIR VIR WHERE VPNAME = '")
            l_strSQL.Append(Entity_Name.Replace("'", "''"))
            l_strSQL.Append("' AND IDBATCH = ")
            l_strSQL.Append(p_lngIdbatch.ToString)
            l_strSQL.Append(")")
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            l_strSQL.Append("UPDATE DTSPAYREMISE SET STATUS = 6 WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM DTSPAYVIR VIR WHERE VPNAME = '")
            l_strSQL.Append(Entity_Name.Replace("'", "''"))
            l_strSQL.Append("' AND IDBATCH = ")
            l_strSQL.Append(p_lngIdbatch.ToString)
            l_strSQL.Append(")")
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQL.Append("INSERT INTO DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR,13,{fn now()},'")
            l_strSQL.Append(User_Name.Replace("'", "''"))
            l_strSQL.Append("',N'")
            l_strSQL.Append(FullUser_Name.Replace("'", "''"))
            l_strSQL.Append("',11 FROM DTSPAYVIR VIR ")
            l_strSQL.Append("WHERE STATUS <> 13 AND IDBATCH =")
            l_strSQL.Append(p_lngIdbatch.ToString)
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSQL.Append("UPDATE DTSPAYVIR SET DTSPAYSTATUS = 13 WHERE STATUS <> 13 AND IDBATCH = ")
            l_strSQL.Append(p_lngIdbatch.ToString)
            p_oCmd.CommandText = l_strSQL.ToString
            l_strSQL.Remove(0, l_strSQL.Length)
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            If Gen_Rpt Then
               p_oRptFile.Write("<alliscancelled/>")
            End If
         End If
      Catch ex As Exception
         ' WriteStackTrace is shared state. Only the first error raised adds the stack trace
         ' inside an XML comment, so the caller's catch, which tests the same flag, adds only its
         ' own code.
         FreeDbContext(l_oRecordsetRemise, Nothing, Nothing, 0)
         If Not WriteStackTrace Then
            WriteStackTrace = True
            RaiseComException(String.Concat("[11020]", ex.Message, "<!--", ex.StackTrace, "-->"))
         Else
            RaiseComException(String.Concat("[11020]", ex.Message))
         End If
      Finally
         l_strSQL = Nothing
      End Try
   End Sub

   ''' <summary>
   ''' Groups the transfers of a batch into remittances for one transfer type in a single
   ''' transaction. The handler for that type receives the command, the ByRef remittance counter,
   ''' the batch id and the report writer. Returns True only after the commit and the close have
   ''' succeeded.
   ''' </summary>
   Public Function ImplCreateRemise(ByVal p_strTypeVir As String, ByVal p_lngIdbatch As Long, ByVal p_strRptFileName As String, ByRef p_iCompteurRemise As Integer) As Boolean
      Dim l_oCnx As Connection = New Connection()
      Dim l_oComInsert As Command = New Command()
      Dim l_oRptFile As StreamWriter = Nothing
      Dim l_lngTransCounter As Integer = 0
      ImplCreateRemise = False
      Try
         ' The report is written only when both a file name and Gen_Rpt are set. The header opens
         ' a root element that is closed after the handler returns.
         If Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt Then
            l_oRptFile = File.CreateText(p_strRptFileName)
            l_oRptFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
         End If
         InitCommand(l_oComInsert, True)
         ' Raises the timeout to at least 300 and keeps any larger value that InitCommand set.
         If l_oComInsert.CommandTimeout <= 300 Then
            l_oComInsert.CommandTimeout = 300
         End If
         l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
         ' Dirty reads are enabled only when Dsn_FiType is 1.
         If Dsn_FiType = 1 Then
            l_oCnx.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
         End If
         l_oCnx.Open(AddExtraParameters(Dsn_Fi))
         InitConnection(l_oCnx)
         l_oComInsert.ActiveConnection = l_oCnx
         ' BeginTrans returns the nesting level. It is kept so that the catch can pass it to
         ' FreeDbContext, and it stays 0 if the failure came before the transaction started.
         l_lngTransCounter = l_oCnx.BeginTrans

         ' The counter is reset before dispatch and passed ByRef. A type string that matches no
         ' branch leaves it at 0.
         p_iCompteurRemise = 0
         ' The comparisons are case-sensitive. A type string that matches no branch runs no
         ' handler, commits an empty transaction and still returns True.
         If String.Compare(p_strTypeVir, "vts") = 0 Then
            m_ProcessRemiseVts(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         ElseIf String.Compare(p_strTypeVir, "vdom") = 0 Then
            m_ProcessRemiseVdom(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         ElseIf String.Compare(p_strTypeVir, "vint") = 0 Then
            m_ProcessRemiseVint(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         ElseIf String.Compare(p_strTypeVir, "vcom") = 0 Then
            m_ProcessRemiseVcom(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         ElseIf String.Compare(p_strTypeVir, "chq") = 0 Then
            m_ProcessRemiseChq(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         ElseIf String.Compare(p_strTypeVir, "prelev") = 0 Then
            m_ProcessRemisePrelev(l_oComInsert, p_iCompteurRemise, p_lngIdbatch, l_oRptFile)
         End If
         ' This repeats the opening condition, so the writer exists here; the report is completed
         ' and closed before the commit.
         If Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt Then
            l_oRptFile.WriteLine("</root>")
            l_oRptFile.Close()
            l_oRptFile.Dispose()
            l_oRptFile = Nothing
         End If
         ' Validation de la transaction
         l_oCnx.CommitTrans()
         l_oComInsert = Nothing
         l_oCnx.Close()
         l_oCnx = Nothing
         ' Reached only after the commit; any exception above goes to the catch instead and leaves
         ' the result False.
         ImplCreateRemise = True
      Catch e As Exception
         ' The writer is closed without the closing root tag, so a report file left by a
         ' failure may be partial.
         If l_oRptFile IsNot Nothing Then
            l_oRptFile.Dispose()
            l_oRptFile = Nothing
         End If
         ' The command, the connection and the transaction level all go to FreeDbContext, so the
         ' cleanup of partial work is done there.
         FreeDbContext(Nothing, l_oComInsert, l_oCnx, l_lngTransCounter)
         If Not WriteStackTrace Then
            WriteStackTrace = True
            RaiseComException(String.Concat("[11000]", e.Message, "<!--", e.StackTrace, "-->"))
         Else
            RaiseComException(String.Concat("[11000]", e.Message))
         End If
      End Try
   End Function

   ''' <summary>
   ''' Ajout des Remise dans les cas de génération Synthétique
   ''' </summary>
   Public Sub ImplAvailableRmForGen(ByVal p_strTypeVir As String, ByVal p_lngIdbatch As Long, ByVal p_strRptFileName As String, ByRef p_objOption As REQUESTDATA)
      Dim l_oCnx As New Connection
      Dim l_oComInsert As New Command

      Dim l_oRptFile As StreamWriter = Nothing
      Dim l_lngTransCounter As Integer = 0
      Try
         ' Uses the same command timeout, cursor, isolation and transaction setup as
         ' ImplCreateRemise. All status changes made by the handler are committed together at the
         ' end.
         InitCommand(l_oComInsert, True)
         If l_oComInsert.CommandTimeout <= 300 Then
            l_oComInsert.CommandTimeout = 300
         End If
         l_oCnx.CursorLocation = CursorLocationEnum.adUseClient
         If Dsn_FiType = 1 Then
            l_oCnx.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
         End If
         l_oCnx.Open(AddExtraParameters(Dsn_Fi))
         InitConnection(l_oCnx)
         l_oComInsert.ActiveConnection = l_oCnx
         l_lngTransCounter = l_oCnx.BeginTrans
         ' A batch id of 0 calls the overload that takes neither a batch id nor a report writer.
         ' In that case no report file is opened.
         If p_lngIdbatch = 0 Then
            ' Maps the type string to the code that the SQL compares with TYPETRANS and VIR_TYPE:
            ' vts 1, vdom 2, vint 3, vcom 4, chq 5, prelev 6. Any other string runs nothing.
            If String.Compare(p_strTypeVir, "vts") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "1", p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vdom") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "2", p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vint") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "3", p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vcom") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "4", p_objOption)
            ElseIf String.Compare(p_strTypeVir, "chq") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "5", p_objOption)
            ElseIf String.Compare(p_strTypeVir, "prelev") = 0 Then
               m_ProcessRmForGen(l_oComInsert, "6", p_objOption)
            End If
         Else
            ' The report is produced only for a given batch. Its rows come from m_ProcessRmForGen
            ' writing into this writer.
            If Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt Then
               l_oRptFile = File.CreateText(p_strRptFileName)
               l_oRptFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            End If

            If String.Compare(p_strTypeVir, "vts") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "1", l_oRptFile, p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vdom") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "2", l_oRptFile, p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vint") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "3", l_oRptFile, p_objOption)
            ElseIf String.Compare(p_strTypeVir, "vcom") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "4", l_oRptFile, p_objOption)
            ElseIf String.Compare(p_strTypeVir, "chq") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "5", l_oRptFile, p_objOption)
            ElseIf String.Compare(p_strTypeVir, "prelev") = 0 Then
               m_ProcessRmForGen(l_oComInsert, p_lngIdbatch, "6", l_oRptFile, p_objOption)
            End If

            ' Closing the root tag before the commit means a committed run always leaves a
            ' complete XML file.
            If Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt Then
               l_oRptFile.WriteLine("</root>")
               l_oRptFile.Close()
               l_oRptFile.Dispose()
               l_oRptFile = Nothing
            End If
         End If
         l_oCnx.CommitTrans()
         l_oComInsert = Nothing
         l_oCnx.Close()
         l_oCnx = Nothing
      Catch e As Exception
         If l_oRptFile IsNot Nothing Then
            l_oRptFile.Dispose()
            l_oRptFile = Nothing
         End If
         ' The error is raised with code [11019]. Stack-trace handling follows the shared
         ' WriteStackTrace flag, as in the other methods.
         FreeDbContext(Nothing, l_oComInsert, l_oCnx, l_lngTransCounter)
         If Not WriteStackTrace Then
            WriteStackTrace = True
            RaiseComException(String.Concat("[11019]", e.Message, "<!--", e.StackTrace, "-->"))
         Else
            RaiseComException(String.Concat("[11019]", e.Message))
         End If
      End Try
   End Sub
#Region "Progress"

   ''' -----------------------------------------------------------------------------
   ''' Name : m_GetSqlFirstRegroupment
   ''' <summary>
   ''' Remplir le tableau de profil avec choix de génération par Donneur d'ordre + Banque d'emetteur
   ''' </summary>
   ''' <param name="p_strIdJob">Identifiant du job (vide --> pas de filtre sur le job)</param>
   ''' -----------------------------------------------------------------------------
   Private Function m_GetSqlFirstRegroupment(ByVal p_intType As Integer, ByVal p_strWith As String, ByVal p_blnCossBatch As Boolean, ByVal p_strIdJob As String) As String
      ' Builds the query text only and executes nothing. It selects distinct transfer groups of
      ' type p_intType at status 6 whose remittance has status 7 for the same type, which is the
      ' status m_ProcessRmForGen assigns.
      Dim l_oStrBuild As New StringBuilder(258)
      Dim l_strIdBatch As String = ""
      Dim l_strIdJob As String = ""

      ' When the query is not cross-batch, IDBATCH becomes the last selected column, so DISTINCT
      ' also splits the groups by batch.
      If Not (p_blnCossBatch) Then
         l_strIdBatch = ",V1.IDBATCH"
      End If

      ' Blank or whitespace-only job ids add no filter. Otherwise only batches whose file belongs
      ' to that job, with JOBSTATUS 20, are kept.
      If Not (String.IsNullOrWhiteSpace(p_strIdJob)) Then
         l_strIdJob = String.Concat(" AND V1.IDBATCH IN (SELECT DTSPAYBATCH.IDBATCH FROM DTSPAYBATCH, DTSPAYORIFILE, DTSPAYJOB WHERE DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE AND DTSPAYORIFILE.IDJOB = DTSPAYJOB.IDJOB AND DTSPAYJOB.JOBSTATUS = 20 AND DTSPAYORIFILE.IDJOB = '", p_strIdJob.Replace("'", "''"), "' )")
      End If

      ' The match on p_strWith is exact and case-sensitive. PAYEE adds PAYE, PAYOR adds PAYEUR and
      ' APPLICANT adds DONORDRE between VPNAME and PROFORMNAME, so the column positions shift with
      ' the choice.
      If p_strWith = "PAYEE" Then
         l_oStrBuild.AppendFormat("SELECT DISTINCT V1.IDPROFIL,V1.BANKEMET,V1.VPNAME,V1.PAYE,P1.PROFORMNAME{0} from DTSPAYVIR V1,DTSPAYPROFIL_PAY P1
				                   WHERE V1.VIR_TYPE={1} AND V1.STATUS=6
                                   AND V1.IDPROFIL = P1.IDPROFIL
				                   AND V1.IDREMISE IN (SELECT IDREMISE FROM DTSPAYREMISE WHERE STATUS = 7 AND VIR_TYPE={2}) {3} ", l_strIdBatch, p_intType, p_intType, l_strIdJob)
      ElseIf p_strWith = "PAYOR" Then
         l_oStrBuild.AppendFormat("SELECT DISTINCT V1.IDPROFIL,V1.BANKEMET,V1.VPNAME,V1.PAYEUR,P1.PROFORMNAME{0} from DTSPAYVIR V1,DTSPAYPROFIL_PAY P1
                                   WHERE V1.VIR_TYPE = {1} AND V1.STATUS = 6
				                   AND V1.IDPROFIL=P1.IDPROFIL
				                   AND V1.IDREMISE IN (SELECT IDREMISE FROM DTSPAYREMISE WHERE STATUS = 7 AND VIR_TYPE={2}) {3} ", l_strIdBatch, p_intType, p_intType, l_strIdJob)
      ElseIf p_strWith = "APPLICANT" Then
         l_oStrBuild.AppendFormat("SELECT DISTINCT V1.IDPROFIL,V1.BANKEMET,V1.VPNAME,V1.DONORDRE,P1.PROFORMNAME{0} from DTSPAYVIR V1,DTSPAYPROFIL_PAY P1
                                   WHERE V1.VIR_TYPE = {1} AND V1.STATUS = 6
				                   AND V1.IDPROFIL=P1.IDPROFIL
				                   AND V1.IDREMISE IN (SELECT IDREMISE FROM DTSPAYREMISE WHERE STATUS = 7 AND VIR_TYPE={2}) {3} ", l_strIdBatch, p_intType, p_intType, l_strIdJob)
      Else
         ' Any other value groups only by profile, issuing bank and entity. For type 3,
         ' non-cross-batch and no job, this selects IDPROFIL, BANKEMET, VPNAME, PROFORMNAME and
         ' IDBATCH, with VIR_TYPE=3 in both conditions.
         l_oStrBuild.AppendFormat("SELECT DISTINCT V1.IDPROFIL,V1.BANKEMET,V1.VPNAME,P1.PROFORMNAME{0} from DTSPAYVIR V1,DTSPAYPROFIL_PAY P1 
				                   WHERE V1.VIR_TYPE={1} And V1.STATUS=6 
				                   AND V1.IDPROFIL=P1.IDPROFIL 
				                   AND V1.IDREMISE IN (SELECT IDREMISE FROM DTSPAYREMISE WHERE STATUS = 7 AND VIR_TYPE={2}) {3} ", l_strIdBatch, p_intType, p_intType, l_strIdJob)
      End If
      ' The type is inserted twice, once for the transfer and once for the remittance subquery, so
      ' both always carry the same value.
      Return l_oStrBuild.ToString
   End Function

#End Region

End Class

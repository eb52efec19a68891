Imports System.IO
Imports System.Text
Imports ADODB

Partial Public Class ImplIMP
    Inherits BASE

#Region "Private Functions"
    ' Purpose   : This function checks if payments are correct for a specific
    '             virement type. If an error occurs, the virement is rejected
    '             and an error message is returned into a report file.
    ' Inputs    : p_strVirType : Contains the virement type to return
    '             p_lngIdBatch : Contains the id batch
    ' Outputs   : p_hwdRptRejectFile : Returns the handle of the report file
    '                                 that contains the error messages
    ' Return    : Nothing
    ' Date      : 18/07/2002
    Private Sub m_CheckTRN(ByVal p_strVirType As String, ByVal p_lngIdBatch As Int64, ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_hwdRptSuccessFile As StreamWriter, ByRef p_blnSuccess As Boolean, ByRef p_hwdXmlRejectFile As StreamWriter)

        ' DECLARE LOCAL VARIABLES
        Dim i As Integer = 1
        ' Both tables are cleared only after the loop ends. Entries from one row stay in place for
        ' the next row unless SetDataToHash overwrites them.
        Dim hshRecAP As New Hashtable(200)   ' Garde pour etre homogene
        Dim hshValue As New Hashtable(200)

        ' A value of 1 runs the whole batch in one transaction, so one reject cancels every
        ' payment. A value of 0 gives each payment its own transaction. Any other value starts no
        ' transaction at all.
        Dim iIsRejAllInBatch As Short
        Dim objtextstringbuilderRequest As New StringBuilder("", 4096)
        Dim m_oConn As New ADODB.Connection
        Dim m_oCommand As New ADODB.Command
        Dim m_oRs As ADODB.Recordset = Nothing

        Dim blnErr As Boolean = False 'Set to True if the payment is rejected
        ' Holds the nesting level returned by BeginTrans. FreeDbContext receives it on failure to
        ' undo an open transaction.
        Dim iTransLevel As Integer = 0
        Dim strVirTypeTable As String = ""

        Try

            ' Only "op" reads from ORDERPAYDATA_TMP. For "op" the clause becomes "from
            ' ORDERPAYDATA_TMP DTSPAYVIR_TMP", with DTSPAYVIR_TMP as the alias. For every other
            ' type strVirTypeTable stays empty, so the query reads DTSPAYVIR_TMP directly.
            If String.Compare(p_strVirType.ToString, "op") = 0 Then
                strVirTypeTable = "ORDERPAYDATA_TMP"
            End If

            ' Initialize command object
            InitCommand(m_oCommand, True)

            ' The client cursor fetches each recordset to the client. The payment rows stay
            ' readable while the control routines run further commands on the same m_oCommand and
            ' connection.
            m_oConn.CursorLocation = CursorLocationEnum.adUseClient
            If Dsn_FiType = 1 Then
                ' Only connection type 1 reads uncommitted data. Other types keep the provider's
                ' default isolation for the transactions below.
                m_oConn.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            ' Dsn_Fi must already be set through the DsnFi property.
            m_oConn.Open(Dsn_Fi)

            ' Fix the lock timeout for each connection
            InitConnection(m_oConn)

            ' Get columns from database
            m_oCommand.ActiveConnection = m_oConn

            m_oCommand.CommandText = "SELECT APP_ORI,APP_DESC FROM DTSPAYBATCH WHERE IDBATCH = " & p_lngIdBatch
            m_oRs = m_oCommand.Execute()
            If m_oRs.EOF = False Then
                ' Get attributes of the batch : Origine Application and Description
                If Gen_Rpt Then
                    ' The XML reject file's root element is opened here, with the batch
                    ' attributes. ImplCheck writes only the declaration before it and the closing
                    ' tag after it.
                    p_hwdXmlRejectFile.WriteLine("<root origin_application=""" & System.Security.SecurityElement.Escape(m_oRs.Fields("APP_ORI").Value.ToString) & """ " & "description=""" & System.Security.SecurityElement.Escape(m_oRs.Fields("APP_DESC").Value.ToString) & """>")
                End If
            End If
            m_oRs = Nothing

            ' Check if we have to reject all payments in batch if one less
            m_oCommand.CommandText = "SELECT MODREJPAY FROM DTSPAYOPT_IMPORT1 WHERE VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            m_oRs = m_oCommand.Execute()
            ' With no option row for the entity, the batch falls back to per-payment mode.
            If m_oRs.EOF = False Then
                iIsRejAllInBatch = CShort(m_oRs.Fields("MODREJPAY").Value)
            Else
                iIsRejAllInBatch = 0
            End If
            m_oRs = Nothing

            'GET COLUMN FROM DATABASE
            ' GET REQUIRED FIELDS
            m_GetCol("//db/" & p_strVirType.ToString & "/general", objtextstringbuilderRequest)
            ' The sections are appended to one builder in this fixed order. The result is spliced
            ' after "IDTRSVIR,IDBATCH," below, so it must be a comma-separated column list with no
            ' leading comma.
            m_GetCol("//db/" & p_strVirType.ToString & "/parties", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/transfer", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/payment_advice", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/instructions", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/declaration", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/financing", objtextstringbuilderRequest)
            m_GetCol("//db/" & p_strVirType.ToString & "/unpaid", objtextstringbuilderRequest)

            ' Single quotes in the entity name are doubled, so O'Neil becomes 'O''Neil'.
            m_oCommand.CommandText = "SELECT IDTRSVIR,IDBATCH," & objtextstringbuilderRequest.ToString & " from " _
                                     & strVirTypeTable & " DTSPAYVIR_TMP WHERE VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND IDBATCH = " & p_lngIdBatch.ToString
            m_oRs = m_oCommand.Execute()

            ' WaitOne returns False once TIMEOUT has passed. The batch is still processed in that
            ' case, and Release is skipped because nothing was taken.
            Dim blnPSPIsLock As Boolean = g_Semaphore.WaitOne(TIMEOUT, False)
            Try
                ' Start transaction if must reject all transactions in batch
                If (iIsRejAllInBatch = 1 And Gen_Rpt) Then
                    ' Tells readers of the success report that this batch ran in all-or-nothing
                    ' mode.
                    p_hwdRptSuccessFile.WriteLine("<modeglobal/>")

                End If
                If (iIsRejAllInBatch = 1) Then
                    iTransLevel = m_oConn.BeginTrans
                End If
                ' i is the 1-based row position. It is passed to the controls and the report
                ' writers.
                i = 1
                While Not m_oRs.EOF
                    Try
                        ' Start transaction if must not reject all transactions in batch
                        If (iIsRejAllInBatch = 0) Then
                            iTransLevel = m_oConn.BeginTrans
                        End If
                        ' Reset before each row, so a row counts as rejected unless a control
                        ' routine sets it. An unmatched p_strVirType rejects every row. Because
                        ' the value is ByRef, the caller sees the result of the last row
                        ' processed; an empty batch leaves it unchanged.
                        p_blnSuccess = False

                        ' Set db values to g_hashValue & g_hashJoin
                        MyBase.SetDataToHash(hshValue, hshRecAP, m_oRs, i)

                        ' Process treatements
                        If String.Compare(p_strVirType, "vts") = 0 Then
                            m_CtrlII_vts(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                            m_CtrlII_vdom(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                            m_CtrlII_vint(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                            m_CtrlII_vcom(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                            m_CtrlII_chq(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                            m_CtrlII_prelev(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        ElseIf String.Compare(p_strVirType, "op") = 0 Then
                            m_CtrlII_op(hshRecAP, hshValue, m_oCommand, p_blnSuccess, p_hwdRptRejectFile, p_hwdRptSuccessFile, i, p_lngIdBatch)
                        End If
                        ' The success wrapper tags are written only when reports are enabled.
                        ' m_GenXmlRptSuccess is called either way.
                        If p_blnSuccess Then ' Test if this payment is rejected or not
                            If Gen_Rpt Then
                                p_hwdRptSuccessFile.WriteLine("<suc>")
                            End If
                            m_GenXmlRptSuccess(m_oRs, p_hwdRptSuccessFile, i, p_strVirType)
                            If Gen_Rpt Then
                                p_hwdRptSuccessFile.WriteLine("</suc>")
                            End If
                            If (iIsRejAllInBatch = 0) Then
                                m_oConn.CommitTrans()
                            End If
                        Else
                            Try
                                ' Failures while writing the reject entry are swallowed, so the
                                ' rollback below still runs.
                                m_FillXmlRjFileTRN(iIsRejAllInBatch, hshValue("IDTRSVIR").ToString, m_oCommand,
                                                   p_hwdXmlRejectFile, p_lngIdBatch, i, p_strVirType)
                            Catch
                            End Try
                            ' Both modes roll back. In batch mode this also undoes every payment
                            ' already accepted in the batch, and the loop stops, so later rows are
                            ' never checked.
                            If (iIsRejAllInBatch = 0) Then
                                m_oConn.RollbackTrans()
                            End If
                            If (iIsRejAllInBatch = 1) Then
                                m_oConn.RollbackTrans()
                                blnErr = True
                                Exit While
                            End If

                        End If
                    Catch objerr As System.Exception
                        ' An exception from a control routine is reported as IDS_FIL_ERROR. It
                        ' then gets the same rollback as a rejected payment.
                        Dim strErrorMessage As String = objerr.Message
                        m_GenXmlRptRejet(i, m_oRs, "IDS_FIL_ERROR", strErrorMessage, p_hwdRptRejectFile, p_strVirType)
                        Try
                            If (Gen_Rpt) Then
                                m_FillXmlRjFileTRN(iIsRejAllInBatch, hshValue("IDTRSVIR").ToString, m_oCommand,
                                                   p_hwdXmlRejectFile, p_lngIdBatch, i, p_strVirType)
                            End If
                        Catch
                        End Try
                        If (iIsRejAllInBatch = 0) Then
                            m_oConn.RollbackTrans()
                        End If
                        If (iIsRejAllInBatch = 1) Then
                            m_oConn.RollbackTrans()
                            blnErr = True
                            Exit While
                        End If
                    End Try
                    ' Reached only by rows that did not end the loop.
                    i = i + 1
                    m_oRs.MoveNext()
                End While
                hshValue.Clear()
                hshRecAP.Clear()
                ' Commit transaction if must reject all transactions in batch
                If ((iIsRejAllInBatch = 1) AndAlso (Not blnErr)) Then
                    ' The batch is committed only if no row failed. After a failure the rollback
                    ' has already run inside the loop.
                    m_oConn.CommitTrans()
                End If
                ' Released on both the normal and the error path, each guarded by blnPSPIsLock, so
                ' the semaphore is released only when it was acquired.
                If blnPSPIsLock Then g_Semaphore.Release()

            Catch objErr As System.Exception
                If blnPSPIsLock Then g_Semaphore.Release()
                RaiseComException(objErr.Message)
            End Try
            hshValue = Nothing
            hshRecAP = Nothing
            ' Objects are closed here only on the normal path. The outer handler uses
            ' FreeDbContext instead, passing iTransLevel.
            m_oRs.Close()
            m_oRs = Nothing
            m_oCommand = Nothing
            m_oConn.Close()
            m_oConn = Nothing
        Catch objErr As System.Exception
            hshValue = Nothing
            hshRecAP = Nothing
            FreeDbContext(m_oRs, m_oCommand, m_oConn, iTransLevel)
            ' The stack trace is embedded only while the flag is unset. Later handlers that check
            ' it add the message only, so at most one trace appears.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3015]" & objErr.Message & "<!--" & objErr.StackTrace & "-->")
            Else
                RaiseComException("[3015]" & objErr.Message)
            End If
        End Try
    End Sub

#End Region

#Region "Class implementation"
    ' Purpose   : This function checks if payments are correct for a specific
    '             virement type. If an error occurs, the virement is rejected
    '             and an error message is returned into a report file.
    ' Inputs    : p_strVirType : Contains the virement type to return
    '             p_lngIdBatch : Contains the id batch
    '             p_strRptRejectFile : Contains the name of the report file
    '                                  that contains the messages of rejects
    '             p_strRptSuccessFile : Contains the name of the report file
    '                                  that contains the messages of successful
    '             p_strLevel : Contains the check level (RM or TRN)
    '             p_strXmlRejectFile : Contains the name of the report file
    '                                  that contains the rejected payments
    ' Return    : Boolean : True if the virement is successfualy updated
    '             otherwise false
    ' Date      : 18/07/2002
    Public Function ImplCheck(ByVal p_strVirType As String,
                                ByVal p_lngIdBatch As Int64,
                                ByVal p_strRptRejectFile As String,
                                ByVal p_strRptSuccessFile As String,
                                ByVal p_strLevel As String,
                                ByVal p_strXmlRejectFile As String) As Boolean

        ' DECLARE LOCAL VARIABLES
        Dim hwdRptRejectFile As StreamWriter = Nothing ' Handle of the Report file
        Dim hwdRptSuccessFile As StreamWriter = Nothing
        Dim hwXmlRejectFile As StreamWriter = Nothing
        ' Stays False if the level is neither RM nor TRN.
        Dim blnSuccess As Boolean = False ' True if it succeeds else false

        ImplCheck = False
        Try
            ' With reports off, no file is opened and the three writers are passed on as Nothing.
            If Gen_Rpt Then
                hwdRptRejectFile = File.CreateText(p_strRptRejectFile)
                hwdRptSuccessFile = File.CreateText(p_strRptSuccessFile)
                hwXmlRejectFile = File.CreateText(p_strXmlRejectFile)
                ' The reject and success reports open root here. The XML reject file gets only the
                ' declaration, because m_CheckTRN opens its root with batch attributes.
                hwdRptRejectFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
                hwdRptSuccessFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
                hwXmlRejectFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            End If
            ' The comparison is case-sensitive, so "trn" matches neither branch. m_IsCheckRmLevel
            ' is set before the call so the checks see the level.
            If String.Compare(p_strLevel, "RM") = 0 Then
                m_IsCheckRmLevel = True
                m_CheckRM(p_strVirType, p_lngIdBatch, hwdRptRejectFile, hwdRptSuccessFile, blnSuccess, hwXmlRejectFile)
            ElseIf String.Compare(p_strLevel, "TRN") = 0 Then
                m_IsCheckRmLevel = False
                m_CheckTRN(p_strVirType, p_lngIdBatch, hwdRptRejectFile, hwdRptSuccessFile, blnSuccess, hwXmlRejectFile)
            End If
            ' Closing tags are written only on the normal path. After an exception the files are
            ' closed as they stand.
            If Gen_Rpt Then
                hwdRptRejectFile.WriteLine("</root>")
                hwdRptSuccessFile.WriteLine("</root>")
                hwXmlRejectFile.WriteLine("</root>")
                hwdRptRejectFile.Close()
                hwdRptRejectFile.Dispose()
                hwdRptRejectFile = Nothing
                hwdRptSuccessFile.Close()
                hwdRptSuccessFile.Dispose()
                hwdRptSuccessFile = Nothing
                hwXmlRejectFile.Close()
                hwXmlRejectFile.Dispose()
                hwXmlRejectFile = Nothing
            End If
            Return blnSuccess ' Return the result
        Catch objErr As System.Exception
            ' Each writer is closed only if it was created. File.CreateText can fail after opening
            ' the earlier files.
            If hwdRptRejectFile IsNot Nothing Then
                hwdRptRejectFile.Close()
                hwdRptRejectFile.Dispose()
                hwdRptRejectFile = Nothing
            End If
            If hwdRptSuccessFile IsNot Nothing Then
                hwdRptSuccessFile.Close()
                hwdRptSuccessFile.Dispose()
                hwdRptSuccessFile = Nothing
            End If
            If hwXmlRejectFile IsNot Nothing Then
                hwXmlRejectFile.Close()
                hwXmlRejectFile.Dispose()
                hwXmlRejectFile = Nothing
            End If
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3000]" & objErr.Message & "<!--" & objErr.StackTrace & "-->")
            Else
                RaiseComException("[3000]" & objErr.Message)
            End If
        End Try
    End Function

    ' Purpose   : get the amount of payment errors
    ' Inputs    : p_strXmlRejectFile : Contains the name of the reject file
    ' Outputs   : Nothing
    ' Return    : Amount
    ' Date      : 2008/07/15 
    Public Function ImplCheckErr(ByVal p_strXmlRejectFile As String) As Int32
        Dim l_iNumXMLTags As Int32 = 0
        Dim m_objXml As SERVEROBRLib.FastXmlFile = Nothing
        Dim blnDocOpen As Boolean = False

        ImplCheckErr = 0

        Try
            m_objXml = New SERVEROBRLib.FastXmlFile()

            m_objXml.SetDoc(p_strXmlRejectFile)
            blnDocOpen = True
            ' Counts the tags named payment in the given XML reject file.
            l_iNumXMLTags = m_objXml.GetNumberofXMLTag("payment")

            ImplCheckErr = l_iNumXMLTags
        Catch objErr As System.Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3041]" & objErr.Message & "<!--" & objErr.StackTrace & "-->")
            Else
                RaiseComException("[3041] " & objErr.Message)
            End If
        Finally
            If blnDocOpen Then
                m_objXml.CloseDoc()
            End If
        End Try
    End Function
#End Region

End Class

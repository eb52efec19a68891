' Imports beneficiary records from XML files into the database one record at a time, and writes an
' XML success report and an XML reject report for each run. ImplBenef reads each beneficiary
' element from a FastXmlFile and wraps it in a small document for an XPath navigator. It fills two
' hashtables through GetBenefValue and passes them to RecordBenef, which runs the check step and
' then, only if that passes, the database import step; any mandate list in the record goes to a
' MANDATS object. ImplBenefFromRCD does the same for the Mod elements of a namespaced report,
' after reading a message id and an account number from its Assgnmt element through
' m_RCDXmlLevelOk and m_GetRCDFileInfo. Both entry points load m_iBicCtrl, m_iCtrlCombiBicIban and
' m_iCtrlIdBankCpteBenef from CTRLKEY rows before any record is checked. Each record gets its own
' transaction, except in ImplBenef's global reject mode, where one transaction covers the whole
' file and is dropped at the first failure.
Option Strict Off
Option Explicit On


Imports System.Xml
Imports System.IO
Imports System.Text

Partial Public Class ImplIMP
    Inherits BASE

#Region "PAIN.001.001.03"

    ''' <summary>
    ''' Generic record 
    ''' </summary>
    ''' <param name="p_oCmd">Command object</param>
    ''' <param name="p_hwdRptRejectFile">StreamWritter object</param>
    ''' <param name="p_blnSuccess">Success ?</param>
    ''' <param name="p_intI">Num row in file</param>
    ''' <param name="p_iConvRib">Accounts view type</param>
    ''' <param name="p_oHashBenefValue">HashTable : values</param>
    ''' <param name="p_oHashBenefType">HashTable : alphanumeric string</param>
    ''' <param name="p_iMode">1 if mode rejet global, 0 if mode rejet individuel</param>
    ''' <param name="p_iNbOfCrea">Number of creation</param>
    ''' <param name="p_iNbOfRej">Number of rejects</param>
    ''' <param name="p_iNbOfMod">Number of modifications</param>
    ''' <param name="p_iIbanMod">Change if IBAN is modified</param>
    Public Sub RecordBenef(ByRef p_oCmd As ADODB.Command, _
                      ByRef p_hwdRptRejectFile As StreamWriter, _
                      ByRef p_blnSuccess As Boolean, _
                      ByVal p_intI As Integer, _
                      ByVal p_iConvRib As Integer, _
                      ByRef p_oHashBenefValue As Hashtable,
                      ByRef p_oHashBenefType As Hashtable, _
                      ByRef p_iMode As Integer, _
                      ByRef p_iNbOfCrea As Integer, _
                      ByRef p_iNbOfRej As Integer, _
                      ByRef p_iNbOfMod As Integer, ByRef p_iIbanMod As Integer)
        ' l_sKey starts as Nothing and is passed ByRef to the check step, so whatever m_CtrlBenef
        ' leaves in it is the key the import step receives. Because it is local to this call, no
        ' key carries over from one record to the next.
        Dim l_sKey As String = Nothing

        Try
            'Check beneficiary
            p_blnSuccess = _
            m_CtrlBenef(p_oHashBenefValue,
                    p_hwdRptRejectFile, _
                    p_intI, _
                    p_iConvRib, _
                    p_oCmd, _
                    p_iMode, _
                    p_iNbOfRej, _
                    p_iIbanMod, l_sKey)

            'import benef in database
            If p_blnSuccess Then
                ' This step runs only after a passing check; a failed check leaves p_blnSuccess
                ' False, and the caller then rolls back or cancels. The reject counter goes only
                ' to the check step, while the creation and modification counters go only to the
                ' import step.
                p_blnSuccess = m_ImpBenefInDatabase(p_oHashBenefValue, p_hwdRptRejectFile, p_intI, p_oCmd, _
                                                    p_iMode, p_oHashBenefType, p_iNbOfCrea, p_iNbOfMod, l_sKey)
            End If

        Catch ex As Exception

            'Check stack trace level in order to send the full stack trace
            If Not Me.WriteStackTrace Then
                ' WriteStackTrace is an instance flag. Only the first failure that reaches a
                ' handler testing it gets the stack trace, wrapped in an XML comment marker. Once
                ' the flag is True it stays True, so later failures in these methods report the
                ' message alone.
                Me.WriteStackTrace = True
                RaiseComException("[14001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14001]" & ex.Message)
            End If
        Finally
            l_sKey = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Import Beneficiaries 
    ''' </summary>
    ''' <param name="p_strRptRejectFile">Report file for errors</param>
    ''' <param name="p_strRptSuccessFile">Report file for success</param>
    ''' <param name="p_iConvRib">Accounts view type</param>
    ''' <param name="p_iNbOfCrea">Number of creation</param>
    ''' <param name="p_iNbOfMod">Number of modifications</param>
    ''' <param name="p_iNbOfRej">Number of rejects</param>
    ''' <param name="p_strXmlFile">File to import</param>
    ''' <param name="p_strDeductBic">If parameter=Y, then we deduct Bic from accounts. If = N, we don't use it.</param>
    ''' <param name="p_strReplace">Replacement mode</param>
    ''' <param name="p_iIBANStrict">To deduct Bic or not from IBAN</param>
    ''' <returns>BOOLEAN</returns>
    Public Function ImplBenef( _
                            ByVal p_strRptRejectFile As String, _
                            ByVal p_strRptSuccessFile As String, _
                            ByVal p_iConvRib As Integer, _
                            ByRef p_iNbOfCrea As Integer, _
                            ByRef p_iNbOfMod As Integer, _
                            ByRef p_iNbOfRej As Integer, _
                            ByVal p_strXmlFile As String, _
                            Optional ByVal p_strDeductBic As String = "N", _
                            Optional ByVal p_strReplace As String = "N", _
                            Optional ByVal p_iIBANStrict As Short = 0 _
                            ) _
                                As Boolean

        Dim l_hwdRptRejectFile As StreamWriter = Nothing
        Dim l_hwdRptSuccessFile As StreamWriter = Nothing
        ' One buffer is reused for every record and emptied at the end of each pass, so each XPath
        ' document holds exactly one beneficiary.
        Dim l_strbuffer As New System.Text.StringBuilder("", 8192)
        Dim l_objXmlValue As Object = Nothing
        Dim l_objNavXml As XPath.XPathNavigator = Nothing
        Dim l_iImpBenefReplaceMode As Integer, l_iRank As Integer, l_iNewRank As Integer
        ' 20170117 : integrate fastxmlMandataire to ImpBenef function : begin for dt28422
        Dim l_objXmltDoc As SERVEROBRLib.FastXmlFile = Nothing

        ' 20170201 : add a variable inside insert header message for dt28523
        Dim l_iIbanMod As Integer = 0
        'Error handling
        Dim l_oBatchError As ADODB.Connection = New ADODB.Connection
        Dim l_oBatchCmd As ADODB.Command = New ADODB.Command
        Dim l_blnBeneficSuccess As Boolean
        ' Both tables are created once and handed to every record, so each record's values are
        ' read into the same two tables.
        Dim l_oHashBenefValue As Hashtable = New Hashtable(50)
        Dim l_oHashBenefType As Hashtable = New Hashtable(50)
        Dim l_blnCancelTrans As Boolean = False
        Dim l_intTransId As Integer = 0
        Dim l_oBatchRs As ADODB.Recordset = Nothing
        Dim l_objMemoryStream As MemoryStream = Nothing
        Dim l_objUtf8EncodingStream As UTF8Encoding = New UTF8Encoding

        ' A single MANDATS instance serves all records; its payer, rank and user fields are
        ' overwritten before each use.
        Dim l_oMandate As MANDATS = New MANDATS
        Dim l_objNavNode As XPath.XPathNavigator = Nothing

        'Perpare to success
        ImplBenef = True

        ' The result starts as True and becomes False only after the loop, the report closing and
        ' the final commit all finish without an exception, so a completed run returns False.
        Try

            'open report file
            l_hwdRptRejectFile = File.CreateText(p_strRptRejectFile)
            ' File.CreateText creates or overwrites both reports before anything else is done, so
            ' even a run that fails early leaves both report files behind.
            l_hwdRptSuccessFile = File.CreateText(p_strRptSuccessFile)

            'turn on auto flush feature to allow writing log file when process is cancelled
            l_hwdRptRejectFile.AutoFlush = True
            l_hwdRptSuccessFile.AutoFlush = True

            ' Each report opens with an XML declaration and a root element; the matching closing
            ' tags are written only after the loop ends.
            l_hwdRptRejectFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>" & "<root>")
            l_hwdRptSuccessFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>" & "<root>")

            'Load XML document
            l_objXmltDoc = New SERVEROBRLib.FastXmlFile
            ' SetDoc loads the input file. FirstXMLValue then returns the markup of the first
            ' beneficiary element, and NextXMLValue returns each following one.
            l_objXmltDoc.SetDoc(p_strXmlFile)

            l_objXmlValue = l_objXmltDoc.FirstXMLValue("beneficiary")
            ' 20170201 : modification end for dt28422 and dt28523
            'Init : objects
            InitCommand(l_oBatchCmd, True)
            l_oBatchError.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oBatchError.Open(AddExtraParameters(Dsn_Fi), "", "")
            InitConnection(l_oBatchError)
            l_oBatchCmd.ActiveConnection = l_oBatchError

            'Check replace mode
            l_iImpBenefReplaceMode = m_GetModeRej(l_oBatchCmd)
            If l_iImpBenefReplaceMode = 1 Then
                l_hwdRptSuccessFile.WriteLine("<modeglobal/>")
            End If

            ' Be cause we can control BIC by country by markert / entity var combinaison 
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=3 AND VPNAME = '" & Replace(Me.Entity_Name, "'", "''") & "'"
            ' Each CTRLKEY query is keyed by IDKEY and the entity name, with single quotes doubled
            ' so that a name containing an apostrophe stays inside the SQL literal. A missing row
            ' gives 0. Otherwise STATUS goes through CBool, so a STATUS of 1 sets m_iBicCtrl to 1
            ' and a STATUS of 0 leaves it 0.
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iBicCtrl = 1
                Else
                    m_iBicCtrl = 0
                End If
            Else
                m_iBicCtrl = 0
            End If
            ' The recordset is closed and released before the command is reused for the next key.
            l_oBatchRs.Close()
            l_oBatchRs = Nothing
            'Recorrd of benef: make control IBAN for SEPA country, ID bank recorded for AC LOC (not SEPA)
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=4 AND VPNAME = '" & Replace(Me.Entity_Name, "'", "''") & "'"
            ' IDKEY 4 sets m_iCtrlCombiBicIban using the same missing-row and CBool rules.
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iCtrlCombiBicIban = 1
                Else
                    m_iCtrlCombiBicIban = 0
                End If
            Else
                m_iCtrlCombiBicIban = 0
            End If
            l_oBatchRs.Close()
            l_oBatchRs = Nothing

            'Recorrd of benef:
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=5 AND VPNAME = '" & Replace(Me.Entity_Name, "'", "''") & "'"
            ' IDKEY 5 sets m_iCtrlIdBankCpteBenef using the same rules.
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iCtrlIdBankCpteBenef = 1
                Else
                    m_iCtrlIdBankCpteBenef = 0
                End If
            Else
                m_iCtrlIdBankCpteBenef = 0
            End If
            l_oBatchRs.Close()
            l_oBatchRs = Nothing

            'Replacement mode in import benef
            If String.Compare(p_strReplace, "Y") = 0 Then
                ' String.Compare is case-sensitive here, so only an exact "Y" matches. This field
                ' is only ever raised here, and the loop sets it back to 0 after the first
                ' successful record, so later records see 0 unless other code changes it.
                m_iImpBenefReplaceMode = 1
            End If

            If String.Compare(p_strDeductBic, "Y") = 0 Then
                ' As with the replace mode, only "Y" sets the field; any other value leaves
                ' whatever m_iDeductBic already held on this instance.
                m_iDeductBic = 1
            End If
            ' The strict IBAN setting is copied unchanged for the check step to read.
            m_iIBANStrict = p_iIBANStrict


            If l_iImpBenefReplaceMode = 1 Then
                ' In global mode one transaction is opened before the loop; its id is kept so
                ' FreeDbContext receives it in the Finally block.
                l_intTransId = l_oBatchError.BeginTrans
            End If
            ' The rank is the 1-based position of a record in the file, used in both reports. The
            ' counters are reset to zero, so any values passed in by the caller are discarded.
            l_iRank = 1
            p_iNbOfCrea = 0
            p_iNbOfMod = 0
            p_iNbOfRej = 0

            ' 20170201 : new xml node
            l_objXmltDoc.XMLHeader.ToString()

            ' The loop stops when FastXmlFile returns an empty string; each non-empty value is the
            ' markup of one beneficiary element.
            While Not String.IsNullOrEmpty(l_objXmlValue.ToString)

                'Begin : new prime transaction at this level
                If (l_iImpBenefReplaceMode <> 1) Then
                    ' In individual mode every record gets a fresh transaction, which is committed
                    ' or rolled back within the same pass.
                    l_intTransId = l_oBatchError.BeginTrans
                End If


                'Initialize data
                l_blnBeneficSuccess = False
                l_iNewRank = 0

                'Set XPath navigator for this batch
                l_strbuffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                ' Wrapping the single element in beneficiary_list gives XPath paths such as
                ' /beneficiary_list/beneficiary/mandate_list a fixed root to resolve against.
                l_strbuffer.Append("<beneficiary_list>")
                l_strbuffer.Append(l_objXmlValue.ToString)
                l_strbuffer.Append("</beneficiary_list>")

                ' The text is encoded as UTF-8 to match the declaration at the top of the buffer,
                ' and the XPathDocument reads it from memory.
                l_objMemoryStream = New MemoryStream(l_objUtf8EncodingStream.GetBytes(l_strbuffer.ToString), True)
                Dim l_objXmlDoc As XPath.XPathDocument = New XPath.XPathDocument(l_objMemoryStream)
                l_objNavXml = l_objXmlDoc.CreateNavigator

                ' An exception while reading, checking or importing one record lands in the reject
                ' handler below instead of ending the run, except that global mode then cancels
                ' everything.
                Try
                    'check benef data and record data in db
                    GetBenefValue(l_oHashBenefValue, l_objNavXml, l_oHashBenefType)
                    ' l_iNewRank goes into the p_iMode slot and l_iIbanMod into p_iIbanMod. Both
                    ' are ByRef, so whatever the check and import steps leave there is what
                    ' m_GenXmlRptBenefSuccess receives below. l_iNewRank is reset to 0 for each
                    ' record; l_iIbanMod is not, so it keeps the previous record's value until it
                    ' is changed.
                    RecordBenef(l_oBatchCmd, _
                            l_hwdRptRejectFile, _
                            l_blnBeneficSuccess, _
                            l_iRank, _
                            p_iConvRib, _
                            l_oHashBenefValue, _
                            l_oHashBenefType, _
                            l_iNewRank, _
                            p_iNbOfCrea, _
                            p_iNbOfRej, _
                            p_iNbOfMod, l_iIbanMod)

                    If l_blnBeneficSuccess Then
                        ' In global mode no commit happens here; the one commit is made after the
                        ' loop, and only if no record failed.
                        If l_iImpBenefReplaceMode <> 1 Then
                            l_oBatchError.CommitTrans()
                        End If
                        'Record in SuccessfulFile
                        m_GenXmlRptBenefSuccess(l_oHashBenefValue, l_hwdRptSuccessFile, l_iRank, "", l_iIbanMod, l_iNewRank)
                        ' Replace mode is dropped after the first successful record, so later
                        ' records in this run see 0 for it.
                        m_iImpBenefReplaceMode = 0
                    Else
                        If l_iImpBenefReplaceMode <> 1 Then
                            l_oBatchError.RollbackTrans()
                        End If
                        ' In global mode the first failed record ends the run. Creation and
                        ' modification counts go back to 0 because nothing will be committed, but
                        ' the reject count is kept. The flag set here stops the final commit, and
                        ' the remaining records are never read.
                        If l_iImpBenefReplaceMode = 1 Then
                            p_iNbOfCrea = 0
                            p_iNbOfMod = 0
                            l_oBatchError.RollbackTrans()
                            l_blnCancelTrans = True
                            Exit While
                        End If
                    End If

                    ' 20170117 : integrate MandataireBenef to impBenef function
                    Try
                        ' This step is reached after either outcome in individual mode, and only
                        ' after success in global mode.
                        l_objNavNode = l_objNavXml.SelectSingleNode("/beneficiary_list/beneficiary/mandate_list")


                        If l_objNavNode IsNot Nothing Then
                            ' BENEF_NAME becomes the payer. If that key is absent, Hashtable.Item
                            ' returns Nothing and ToString throws; that exception is caught just
                            ' below and only logged.
                            l_oMandate.CurrentPayor = l_oHashBenefValue.Item("BENEF_NAME").ToString()
                            l_oMandate.CurrentRank = l_iRank
                            l_oMandate.UserName = Me.User_Name
                            l_oMandate.FullUserName = Me.FullUser_Name
                            l_oMandate.EntityName = Me.Entity_Name

                            ' The mandate import writes into the same two reports and uses the
                            ' same batch command as the beneficiary import.
                            l_oMandate.ImplImportMandate(l_hwdRptRejectFile, l_hwdRptSuccessFile, l_objNavNode, l_oBatchCmd)
                            l_objNavNode = Nothing
                        End If
                    Catch ex As Exception
                        ' A mandate failure is only written to the event log; it does not reject
                        ' the beneficiary or change any counter.
                        MyBase.WriteEventLog("PAYMENT", ex.Message, 2)
                    End Try

                Catch ex As Exception
                    Try
                        ' The rejected record is reported under IDS_ERREUR_DE_R with the exception
                        ' message, and the reject counter is passed along with it. If writing that
                        ' entry fails, the event log gets the original exception's message, not
                        ' the new one.
                        m_BenefRptRej(l_objNavXml, l_hwdRptRejectFile, l_iRank, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej)
                    Catch exi As Exception
                        MyBase.WriteEventLog("PAYMENT", ex.Message, 2)
                    End Try

                    ' These rollback and cancel rules are the same as for a failed check above.
                    If (l_iImpBenefReplaceMode <> 1) Then
                        l_oBatchError.RollbackTrans()
                    End If

                    If l_iImpBenefReplaceMode = 1 Then

                        p_iNbOfCrea = 0
                        p_iNbOfMod = 0
                        l_oBatchError.RollbackTrans()
                        l_blnCancelTrans = True
                        Exit While
                    End If
                End Try


                ' Per-record state is cleared and the memory stream disposed before the next
                ' element is read.
                l_strbuffer.Remove(0, l_strbuffer.Length)
                l_objXmlValue = Nothing
                l_objMemoryStream.Dispose()
                l_objMemoryStream = Nothing
                l_objNavXml = Nothing

                ' The rank goes up for every record, rejected or not, so it always matches the
                ' record's position in the file.
                l_objXmlValue = l_objXmltDoc.NextXMLValue
                'increment rank
                l_iRank = l_iRank + 1
            End While

            ' The closing root tags make both reports well-formed XML.
            l_hwdRptSuccessFile.WriteLine("</root>")
            l_hwdRptRejectFile.WriteLine("</root>")
            l_hwdRptRejectFile.Close()
            l_hwdRptRejectFile.Dispose()
            l_hwdRptSuccessFile.Close()
            l_hwdRptSuccessFile.Dispose()

            ' The single global transaction is committed only when the loop ran to the end without
            ' a failed record.
            If l_iImpBenefReplaceMode = 1 AndAlso Not l_blnCancelTrans Then
                l_oBatchError.CommitTrans()
            End If

            ' The command reference is dropped and the connection closed here; FreeDbContext in
            ' the Finally block still receives these variables on every path.
            l_oBatchCmd = Nothing
            l_oBatchError.Close()
            l_oBatchError = Nothing

            ImplBenef = False
        Catch ex As Exception
            ' The 14000 prefix marks a failure of the whole import, while 14001 marks a failure
            ' inside RecordBenef.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14000]" & ex.Message)
            End If
        Finally
            'Close batch error db
            FreeDbContext(l_oBatchRs, l_oBatchCmd, l_oBatchError, l_intTransId)

            ' The Finally block only drops the writer references; the writers themselves are
            ' closed only on the normal path above.
            If Not l_hwdRptRejectFile Is Nothing Then
                l_hwdRptRejectFile = Nothing
            End If

            If Not l_hwdRptSuccessFile Is Nothing Then
                l_hwdRptSuccessFile = Nothing
            End If

            l_oHashBenefValue = Nothing
            l_oHashBenefType = Nothing
            l_objXmlValue = Nothing
            l_strbuffer = Nothing
            l_objXmltDoc = Nothing
            l_objNavNode = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Import beneficiaries from RCD message.
    ''' </summary>
    ''' <param name="p_strRptRejectFile">Report file for rejected messages.</param>
    ''' <param name="p_strRptSuccessFile">Report file for the successful operation.</param>
    ''' <param name="p_iNbOfMod">Number of modifications successful.</param>
    ''' <param name="p_iNbOfRej">Number of operations rejected.</param>
    ''' <param name="p_strXmlFile">Input file with all the fields.</param>
    ''' <returns>Boolean.</returns>
    Public Function ImplBenefFromRCD(ByVal p_strRptRejectFile As String, _
                               ByVal p_strRptSuccessFile As String, _
                               ByRef p_iNbOfMod As Integer, _
                               ByRef p_iNbOfRej As Integer, _
                               ByVal p_strXmlFile As String) As Boolean
        Dim l_hwdRptRejectFile As StreamWriter = Nothing
        Dim l_hwdRptSuccessFile As StreamWriter = Nothing
        Dim l_strbuffer As New System.Text.StringBuilder("", 8192)
        Dim l_objXmlValue As Object = Nothing
        Dim l_objNavXml As XPath.XPathNavigator = Nothing
        Dim l_iRank As Integer
        Dim l_objXmltDoc As SERVEROBRLib.FastXmlFile = Nothing
        Dim l_oBatchError As ADODB.Connection = New ADODB.Connection
        Dim l_oBatchCmd As ADODB.Command = New ADODB.Command
        Dim l_blnBeneficSuccess As Boolean
        ' The message id and account number come from the Assgnmt element; both are needed before
        ' any Mod element is processed.
        Dim l_strIdMess As String = Nothing
        Dim l_strNumCpte As String = Nothing
        Dim l_oHashBenefValue As Hashtable = New Hashtable(50)
        Dim l_oHashBenefType As Hashtable = New Hashtable(50)
        Dim l_intTransId As Integer = 0
        Dim l_oBatchRs As ADODB.Recordset = Nothing
        Dim l_objMemoryStream As MemoryStream = Nothing
        Dim l_objUtf8EncodingStream As New UTF8Encoding
        Dim l_oXmlNmsMgr As Xml.XmlNamespaceManager = Nothing
        Dim l_sXmlNmsCpPr As String = Nothing

        ' The same convention as ImplBenef applies: True at the start, False only once the run
        ' completes.
        ImplBenefFromRCD = True

        Try
            ' Set the global variable to permit the updates in control_benef.
            m_iCanUpdateBenefFromRCD = 1

            ' The reports are created and opened exactly as in ImplBenef.
            l_hwdRptRejectFile = File.CreateText(p_strRptRejectFile)
            l_hwdRptSuccessFile = File.CreateText(p_strRptSuccessFile)
            l_hwdRptRejectFile.AutoFlush = True
            l_hwdRptSuccessFile.AutoFlush = True
            l_hwdRptRejectFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>" & "<root>")
            l_hwdRptSuccessFile.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>" & "<root>")

            ' The prefix returned here is added in front of every element name. When it is
            ' non-empty, the part before its colon is also declared as the namespace prefix. For
            ' example, "ns:" produces <ns:Document
            ' xmlns:ns="urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report">, while an empty
            ' prefix produces <Document>.
            l_sXmlNmsCpPr = m_GetNameSpace(p_strXmlFile)

            l_objXmltDoc = New SERVEROBRLib.FastXmlFile
            l_objXmltDoc.SetDoc(p_strXmlFile)

            ' The connection is set up the same way as in ImplBenef.
            InitCommand(l_oBatchCmd, True)
            l_oBatchError.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            l_oBatchError.Open(AddExtraParameters(Dsn_Fi), "", "")
            InitConnection(l_oBatchError)
            l_oBatchCmd.ActiveConnection = l_oBatchError
            ' Check bic control status.
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=3 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            ' The CTRLKEY flags are loaded as in ImplBenef. This path has no replace, deduce-BIC
            ' or strict-IBAN options, so those fields keep whatever values this instance already
            ' holds.
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iBicCtrl = 1
                Else
                    m_iBicCtrl = 0
                End If
            Else
                m_iBicCtrl = 0
            End If
            l_oBatchRs.Close()
            l_oBatchRs = Nothing
            'Recorrd of benef: make control IBAN for SEPA country, ID bank recorded for AC LOC (not SEPA)

            ' Get the value about the field, that decides if the value of field CE_TYPE 
            ' will be added in read bank account statement.
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=4 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iCtrlCombiBicIban = 1
                Else
                    m_iCtrlCombiBicIban = 0
                End If
            Else
                m_iCtrlCombiBicIban = 0
            End If
            l_oBatchRs.Close()
            l_oBatchRs = Nothing

            'Recorrd of benef:
            l_oBatchCmd.CommandText = "SELECT STATUS FROM CTRLKEY WHERE IDKEY=5 AND VPNAME = '" & Replace(Entity_Name, "'", "''") & "'"
            l_oBatchRs = l_oBatchCmd.Execute
            If Not l_oBatchRs.EOF Then
                If CBool(l_oBatchRs.Fields("STATUS").Value) Then
                    m_iCtrlIdBankCpteBenef = 1
                Else
                    m_iCtrlIdBankCpteBenef = 0
                End If
            Else
                m_iCtrlIdBankCpteBenef = 0
            End If
            l_oBatchRs.Close()
            l_oBatchRs = Nothing

            ' There is no creation counter here; records can only be modified or rejected.
            l_iRank = 1
            p_iNbOfMod = 0
            p_iNbOfRej = 0
            ' Import the messages of type Assgnmt and set the variable l_strIdMess.
            If m_RCDXmlLevelOk(l_objXmltDoc, l_sXmlNmsCpPr & "Assgnmt") Then
                ' m_RCDXmlLevelOk has already read this tag once; calling FirstXMLValue again
                ' fetches its value for use here.
                l_objXmlValue = l_objXmltDoc.FirstXMLValue(l_sXmlNmsCpPr & "Assgnmt")
                ' Create the whole file for the step 2.
                If Not String.IsNullOrEmpty(l_objXmlValue.ToString) Then
                    ' Wrapping the element in a Document root that declares the namespace lets
                    ' prefixed XPath queries resolve against it.
                    l_strbuffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    l_strbuffer.Append("<")
                    l_strbuffer.Append(l_sXmlNmsCpPr)
                    l_strbuffer.Append("Document")
                    If String.IsNullOrEmpty(l_sXmlNmsCpPr) Then
                        l_strbuffer.Append("")
                    Else
                        l_strbuffer.Append(" xmlns:" & l_sXmlNmsCpPr.Substring(0, l_sXmlNmsCpPr.IndexOf(":")) & "=""urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report""")
                    End If
                    l_strbuffer.Append(">")
                    l_strbuffer.Append(l_objXmlValue.ToString)
                    l_strbuffer.Append("</")
                    l_strbuffer.Append(l_sXmlNmsCpPr)
                    l_strbuffer.Append("Document>")
                    l_objMemoryStream = New MemoryStream(l_objUtf8EncodingStream.GetBytes(l_strbuffer.ToString), True)
                    Dim l_objXmlDoc As XPath.XPathDocument = New XPath.XPathDocument(l_objMemoryStream)
                    l_objNavXml = l_objXmlDoc.CreateNavigator
                    ' The manager registers the same prefix and URN as the wrapper declares; XPath
                    ' queries that use a prefix the manager does not know throw an exception.
                    l_oXmlNmsMgr = New Xml.XmlNamespaceManager(l_objNavXml.NameTable)
                    If Not String.IsNullOrEmpty(l_sXmlNmsCpPr) Then
                        l_oXmlNmsMgr.AddNamespace(l_sXmlNmsCpPr.Substring(0, l_sXmlNmsCpPr.IndexOf(":")), "urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report")
                    End If
                    ' Get the number account and the id message.
                    m_GetRCDFileInfo(l_objNavXml, l_strIdMess, l_strNumCpte, l_sXmlNmsCpPr, l_oXmlNmsMgr)
                    ' The buffer is emptied so the Mod loop can reuse it.
                    l_strbuffer.Remove(0, l_strbuffer.Length)
                    l_objXmlValue = Nothing
                    l_objMemoryStream.Dispose()
                    l_objMemoryStream = Nothing
                    l_objNavXml = Nothing

                    ' Both values must be present before any Mod element is read; if either is
                    ' missing, ERROR6 is raised instead.
                    If Not String.IsNullOrEmpty(l_strIdMess) AndAlso Not String.IsNullOrEmpty(l_strNumCpte) Then
                        ' Import the messages of type Mod and update the benef.
                        If m_RCDXmlLevelOk(l_objXmltDoc, l_sXmlNmsCpPr & "Mod") Then
                            ' Every Mod element is handled in its own transaction; this function
                            ' has no global mode.
                            l_objXmlValue = l_objXmltDoc.FirstXMLValue(l_sXmlNmsCpPr & "Mod")
                            While Not String.IsNullOrEmpty(l_objXmlValue.ToString)
                                l_intTransId = l_oBatchError.BeginTrans()
                                l_blnBeneficSuccess = False
                                l_strbuffer.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                                l_strbuffer.Append("<")
                                l_strbuffer.Append(l_sXmlNmsCpPr)
                                l_strbuffer.Append("Document")
                                If String.IsNullOrEmpty(l_sXmlNmsCpPr) Then
                                    l_strbuffer.Append("")
                                Else
                                    l_strbuffer.Append(" xmlns:" & l_sXmlNmsCpPr.Substring(0, l_sXmlNmsCpPr.IndexOf(":")) & "=""urn:iso:std:iso:20022:tech:xsd:acmt.02z.001.01:Report""")
                                End If
                                l_strbuffer.Append(">")
                                l_strbuffer.Append(l_objXmlValue.ToString)
                                l_strbuffer.Append("</")
                                l_strbuffer.Append(l_sXmlNmsCpPr)
                                l_strbuffer.Append("Document>")
                                l_objMemoryStream = New MemoryStream(l_objUtf8EncodingStream.GetBytes(l_strbuffer.ToString), True)
                                ' This reuses the document variable declared in the Assgnmt block
                                ' above.
                                l_objXmlDoc = New XPath.XPathDocument(l_objMemoryStream)
                                l_objNavXml = l_objXmlDoc.CreateNavigator
                                ' When m_GetBenefValue returns False, RecordBenef is skipped, the
                                ' success flag stays False and the transaction is rolled back.
                                ' RecordBenef receives the literals 0 and 2 for its ByRef mode,
                                ' creation-count and IBAN arguments; VB passes temporary copies
                                ' for literals, so anything written back to them is lost and no
                                ' creation count is kept.
                                Try
                                    ' Get the elements to insert.
                                    If m_GetBenefValue(l_oBatchCmd, l_objNavXml, l_strIdMess, l_strNumCpte, l_oHashBenefValue, l_oHashBenefType, l_iRank, l_hwdRptRejectFile, p_iNbOfRej, l_sXmlNmsCpPr, l_oXmlNmsMgr) Then
                                        ' Create the benef.
                                        RecordBenef(l_oBatchCmd, _
                                                    l_hwdRptRejectFile, _
                                                    l_blnBeneficSuccess, _
                                                    l_iRank, _
                                                    0, _
                                                    l_oHashBenefValue, _
                                                    l_oHashBenefType, _
                                                    2, _
                                                    0, _
                                                    p_iNbOfRej, _
                                                    p_iNbOfMod, 0)
                                    End If
                                    If l_blnBeneficSuccess Then
                                        ' Each modification is committed on its own, and the
                                        ' success report is then written with IBAN flag 0 and mode
                                        ' 2.
                                        l_oBatchError.CommitTrans()
                                        'Record in SuccessfulFile
                                        m_GenXmlRptBenefSuccess(l_oHashBenefValue, l_hwdRptSuccessFile, l_iRank, "", 0, 2)
                                        ' The replace-mode field is reset here even though this
                                        ' function never raises it.
                                        m_iImpBenefReplaceMode = 0
                                    Else
                                        l_oBatchError.RollbackTrans()
                                    End If
                                Catch ex As Exception
                                    Try
                                        ' The RCD reject writer gets the prefix and the namespace
                                        ' manager so it can read prefixed elements from the failed
                                        ' record.
                                        m_BeneRcdfRptRej(l_objNavXml, l_hwdRptRejectFile, l_iRank, "IDS_ERREUR_DE_R", ex.Message, p_iNbOfRej, l_sXmlNmsCpPr, l_oXmlNmsMgr)
                                    Catch exi As Exception
                                        MyBase.WriteEventLog("PAYMENT", ex.Message, 2)
                                    End Try
                                    ' Because there is no global mode here, a failed Mod is rolled
                                    ' back and the loop goes on to the next element.
                                    l_oBatchError.RollbackTrans()
                                End Try
                                l_strbuffer.Remove(0, l_strbuffer.Length)
                                l_objXmlValue = Nothing
                                l_objMemoryStream.Dispose()
                                l_objMemoryStream = Nothing
                                l_objNavXml = Nothing
                                ' The rank counts every Mod element, so it matches each element's
                                ' position in the file.
                                l_objXmlValue = l_objXmltDoc.NextXMLValue
                                l_iRank = l_iRank + 1
                            End While
                        Else
                            ' ERROR1 is raised when the file has no Mod elements.
                            RaiseComException(ERROR1)
                        End If
                    Else
                        ' ERROR6 is raised when the message id or the account number is empty.
                        RaiseComException(ERROR6)
                    End If
                Else
                    ' ERROR1 is also raised when the Assgnmt element is present but its value is
                    ' empty.
                    RaiseComException(ERROR1)
                End If ' Empty message login
            Else
                ' ERROR1 is raised as well when the file has no Assgnmt level at all.
                RaiseComException(ERROR1)
            End If ' Check if exists the level in file
            ' Only this function closes the FastXmlFile explicitly; ImplBenef just drops its
            ' reference.
            l_objXmltDoc.CloseDoc()

            l_hwdRptSuccessFile.WriteLine("</root>")
            l_hwdRptRejectFile.WriteLine("</root>")
            l_hwdRptRejectFile.Close()
            l_hwdRptRejectFile.Dispose()
            l_hwdRptSuccessFile.Close()
            l_hwdRptSuccessFile.Dispose()

            l_oBatchCmd = Nothing
            l_oBatchError.Close()
            l_oBatchError = Nothing

            ImplBenefFromRCD = False
        Catch ex As Exception
            ' The 14100 prefix marks a failure of the RCD import as a whole.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14100]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14100]" & ex.Message)
            End If
        Finally
            'Close batch error db
            FreeDbContext(l_oBatchRs, l_oBatchCmd, l_oBatchError, l_intTransId)

            If Not l_hwdRptRejectFile Is Nothing Then
                l_hwdRptRejectFile = Nothing
            End If

            If Not l_hwdRptSuccessFile Is Nothing Then
                l_hwdRptSuccessFile = Nothing
            End If

            l_oHashBenefValue = Nothing
            l_oHashBenefType = Nothing
            l_objXmlValue = Nothing
            l_strbuffer = Nothing
            l_objXmltDoc = Nothing
            l_strIdMess = Nothing
            l_strNumCpte = Nothing
            l_sXmlNmsCpPr = Nothing
            l_oXmlNmsMgr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Verify if a level there in xml file.
    ''' </summary>
    ''' <param name="p_objXmltDoc">The xml file</param>
    ''' <param name="p_strXmlTag">Level to verify</param>
    ''' <returns>Boolean</returns>
    Private Function m_RCDXmlLevelOk(ByRef p_objXmltDoc As SERVEROBRLib.FastXmlFile, ByVal p_strXmlTag As String) As Boolean
        Dim l_blnReturn As Boolean = True
        ' A level counts as present only when the first value for the tag is neither Nothing nor
        ' empty. OrElse tests for Nothing first, so ToString is never called on a null value.
        Dim l_node_value As Object = p_objXmltDoc.FirstXMLValue(p_strXmlTag)

        If (l_node_value Is Nothing OrElse String.IsNullOrEmpty(l_node_value.ToString)) Then
            l_blnReturn = False
        End If
        l_node_value = Nothing
        m_RCDXmlLevelOk = l_blnReturn
    End Function

    ''' <summary>
    ''' Get data from RCD Xml file.
    ''' </summary>
    ''' <param name="p_objNavXml">Xml navigator</param>
    ''' <param name="p_strIdMess">ID Mess</param>
    ''' <param name="p_strNumCpte">Number of account</param>
    Private Sub m_GetRCDFileInfo(ByRef p_objNavXml As XPath.XPathNavigator, ByRef p_strIdMess As String, ByRef p_strNumCpte As String, ByVal p_strNameSpace As String, ByRef p_oMananger As Xml.XmlNamespaceManager)
        Dim l_objNavNodeIt As XPath.XPathNodeIterator = Nothing
        Try
            ' Only the first Assgnmt under Document is used, and MoveNext has to run before
            ' Current points at it.
            l_objNavNodeIt = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "Assgnmt", p_oMananger)
            If l_objNavNodeIt IsNot Nothing Then
                l_objNavNodeIt.MoveNext()
                ' MsgId is required: if it is absent, SelectSingleNode returns Nothing, reading
                ' Value throws, and the handler below reports the failure with the 14101 prefix.
                p_strIdMess = l_objNavNodeIt.Current.SelectSingleNode(p_strNameSpace & "MsgId", p_oMananger).Value
                ' Every step of the account path gets the prefix; for example, "ns:" gives
                ' ns:Assgne/ns:Pty/ns:Id/ns:OrgId/ns:Othr/ns:Id, read relative to the Assgnmt
                ' node.
                p_strNumCpte = MyBase.GetTagValue(p_strNameSpace & "Assgne/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Id/" & p_strNameSpace & "OrgId/" & p_strNameSpace & "Othr/" & p_strNameSpace & "Id", l_objNavNodeIt.Current, p_oMananger)
                ' In this section, we can find the cases when the namespace is changed and doesn't contain the correct element.
                ' In this case, we generate a random value in Navigator with the variable that we want to insert, and continue the process.
                If String.IsNullOrEmpty(p_strNumCpte) Then
                    Dim l_random_number As New Random()
                    ' Random.Next(max) returns a value from 0 to max minus 1, where max is the
                    ' instance's hash code masked to be non-negative. A hash code of 10 gives a
                    ' value from " 0" to " 9", and a hash code of 0 gives " 0". The leading space
                    ' keeps the result non-empty, so the caller's account check passes.
                    p_strNumCpte = " " & l_random_number.Next(l_random_number.GetHashCode() And Integer.MaxValue).ToString
                    l_random_number = Nothing
                End If
            End If
        Catch ex As Exception
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[14101]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14101]" & ex.Message)
            End If
        Finally
            l_objNavNodeIt = Nothing
        End Try
    End Sub
#End Region

End Class

' Processes one account-switching modification held in an XPath navigator. m_GetBenefValue takes
' the first Mod element and has m_FormatRcdValue fill the shared beneficiary hashtables from the
' updated party and account. It then asks m_FindRcdBenefCode to check BENEF_ASISR for an earlier
' record of the same modification and to find exactly one BENEF row matching the original IBAN,
' and only then inserts a BENEF_ASISR row. Rejections are handed to a report writer with a reason
' key and a ByRef counter. Element paths put the prefix read by m_GetNameSpace before each step,
' and m_GetCol joins column names from the import configuration.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Text
Imports System.Runtime.InteropServices

Imports ADODB

Partial Public Class ImplIMP
    Inherits BASE

    ''******************************************************************************
    ''* Method Name   : m_GetBenefValue
    ''* Return Value  : Boolean
    ''* Creation date : 01/03/2011
    ''******************************************************************************
    Private Function m_GetBenefValue(ByRef p_oCmd As ADODB.Command, ByRef p_objNavXml As XPath.XPathNavigator,
                        ByVal p_strIdMess As String, ByVal p_strNumCpte As String,
                        ByRef p_oHashBenefValue As Hashtable, ByRef p_oHashBenefType As Hashtable, ByVal p_intI As Integer,
                        ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_iNbOfRej As Integer,
                        ByVal p_strNameSpace As String, ByRef p_oManager As XmlNamespaceManager) As Boolean


        Dim objXPathNode As xpath.XPathNodeIterator = Nothing
        Dim oSbSqlQuery As New System.Text.StringBuilder("", 1024)
        Dim strIdModif As String = ""
        Dim strActiveLabel As String = ""
        Dim strOriIban As String = ""
        Dim strBenefName As String = ""

        ' The result stays False unless the whole path succeeds: True is set only after the
        ' BENEF_ASISR insert has executed, and a rejection from m_FindRcdBenefCode returns False
        ' with nothing inserted.
        m_GetBenefValue = False
        Try
            ' Get modification list
            objXPathNode = p_objNavXml.Select("/" & p_strNameSpace & "Document/" & p_strNameSpace & "Mod", p_oManager)

            ' Only the first Mod element is processed; an empty selection is reported through
            ' RaiseComException with ERROR1.
            If Not objXPathNode Is Nothing Then
                If Not objXPathNode.MoveNext() Then RaiseComException(ERROR1)

                'IDMODIF
                strIdModif = objXPathNode.Current.SelectSingleNode(p_strNameSpace & "Id", p_oManager).Value.Trim()

                'Set hashtable value
                m_FormatRcdValue(objXPathNode, p_oHashBenefValue, p_oHashBenefType, p_strNameSpace, p_oManager)

                ' m_FormatRcdValue has already run by this point, so the hashtable holds the
                ' BENEF_LABEL and BENEF_BIC_CODE values read from UpdtdPtyAndAcctId that the
                ' insert reads later. The original IBAN read here is what m_FindRcdBenefCode
                ' matches against BENEF.
                strOriIban = Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", objXPathNode.Current, p_oManager)

                ' strBenefName comes back as the BENEF_NAME of the single matching BENEF row. It
                ' stays empty when the original IBAN is not one of the country and length forms
                ' m_FindRcdBenefCode recognises, because that path skips every lookup and still
                ' returns True.
                If Me.m_FindRcdBenefCode(p_oCmd, strOriIban, strBenefName, p_intI, p_oHashBenefValue, p_hwdRptRejectFile, p_iNbOfRej,
                                         p_strIdMess, p_strNumCpte, strIdModif) Then
                    'Insert into BENEF_ASISR table
                    p_oHashBenefValue("BENEF_NAME") = strBenefName
                    strIdModif = objXPathNode.Current.SelectSingleNode(p_strNameSpace & "Id", p_oManager).Value.Trim()
                    ' Columns and values follow in the same order. Each text value has its quotes
                    ' doubled and is wrapped as N'...', so a value A'B is written N'A''B'. MODIBAN
                    ' is read again from the XML rather than taken from BENEF_RIB, which
                    ' m_FormatRcdValue may have replaced with the extracted account.
                    oSbSqlQuery.Append("INSERT INTO BENEF_ASISR (IDMESS, NUMCPTE, IDMODIF, ORINAME, ORIBIC, ORIIBAN, MODNAME, MODBIC, MODIBAN, REFMANDAT, " _
                                        & "VPNAME, BENEF_NAME, DATE_TIME_REC, DATESIGN) VALUES (")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(p_strIdMess.Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(p_strNumCpte.Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(strIdModif.Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", objXPathNode.Current, p_oManager).Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(Me.GetTagValue(p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", objXPathNode.Current, p_oManager).Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(strOriIban.Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    ' BENEF_LABEL and BENEF_BIC_CODE come from UpdtdPtyAndAcctId through the
                    ' hashtable. The column merge in m_FindRcdBenefCode never blanks these two
                    ' keys, so they still hold this record's values.
                    oSbSqlQuery.Append(p_oHashBenefValue("BENEF_LABEL").ToString().Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(p_oHashBenefValue("BENEF_BIC_CODE").ToString().Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", objXPathNode.Current, p_oManager).Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(Me.GetTagValue(p_strNameSpace & "AcctSwtchngRef/" & p_strNameSpace & "AcctSwtchngId", objXPathNode.Current, p_oManager).Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("'")
                    ' VPNAME is written as a plain quoted literal without the N prefix, in the
                    ' same form m_FindRcdBenefCode uses when it filters on it.
                    oSbSqlQuery.Append(Entity_Name.Replace("'", "''"))
                    oSbSqlQuery.Append("',")
                    oSbSqlQuery.Append("N'")
                    oSbSqlQuery.Append(strBenefName.Replace("'", "''"))
                    ' DATE_TIME_REC is filled by the ODBC escape {fn now()}, so the database
                    ' supplies the time of recording.
                    oSbSqlQuery.Append("',{fn now()},")
                    ' DATESIGN comes from DtOfSgntr. An empty or missing value writes SQL null;
                    ' otherwise the text becomes an ODBC timestamp literal, so a date D is written
                    ' as {ts 'D 00:00:00'}.
                    strActiveLabel = Me.GetTagValue(p_strNameSpace & "AcctSwtchngRef/" & p_strNameSpace & "DtOfSgntr", objXPathNode.Current, p_oManager)
                    If String.IsNullOrEmpty(strActiveLabel) Then
                        oSbSqlQuery.Append("null")
                    Else
                        oSbSqlQuery.Append("{ts '")
                        oSbSqlQuery.Append(strActiveLabel.Replace("'", "''"))
                        oSbSqlQuery.Append(" 00:00:00'}")
                    End If
                    oSbSqlQuery.Append(")")
                    p_oCmd.CommandText = oSbSqlQuery.ToString()
                    ' The builder is emptied once CommandText holds the query. adExecuteNoRecords
                    ' tells ADO that the insert returns no recordset.
                    oSbSqlQuery.Remove(0, oSbSqlQuery.Length)
                    p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    objXPathNode = Nothing
                Else
                    Return m_GetBenefValue
                End If
            Else
                RaiseComException(ERROR1)
            End If
            m_GetBenefValue = True
        Catch ex As Exception
            ' WriteStackTrace is the same flag used by the other methods here. It is set on the
            ' first failure, so only the first error reported while it stays set carries the stack
            ' trace inside an XML comment; later errors carry only the [14102]-prefixed message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14102]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14102]" & ex.Message)
            End If
        Finally
            objXPathNode = Nothing
            oSbSqlQuery = Nothing
            strIdModif = Nothing
            strActiveLabel = Nothing
            strOriIban = Nothing
            strBenefName = Nothing
        End Try
    End Function

    ''******************************************************************************
    ''* Method Name   : m_FormatRcdValue
    ''* Return Value  : void
    ''* Creation date : 18/03/2010
    ''******************************************************************************
    Private Sub m_FormatRcdValue(ByRef p_objXPathNode As XPathNodeIterator, ByRef p_oHashBenefValue As Hashtable,
                                    ByRef p_oHashBenefType As Hashtable,
                                    ByVal p_strNameSpace As String, ByRef p_oManager As XmlNamespaceManager)

        Dim intRetValue As Integer
        Dim clstrStringRib = IntPtr.Zero
        Dim strIbanRib As String = ""

        Try
            ' On an empty value table the keys are created with Add, which also records type tags
            ' in p_oHashBenefType. On later records the tables already hold the keys, so the
            ' values are reassigned by indexer and the type tags stay as first set. Add would
            ' throw on an existing key, which is why the two branches are split.
            If p_oHashBenefValue.Count > 0 Then
                p_oHashBenefValue("SOURCE") = "1"
                p_oHashBenefValue("LOCAL_OR_CENTRAL") = ""
                p_oHashBenefValue("BENEF_NAME") = ""
                ' Every value taken from the XML here comes from UpdtdPtyAndAcctId, the party and
                ' account after the modification. m_GetBenefValue reads the original side
                ' separately.
                p_oHashBenefValue("BENEF_LABEL") = Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", p_objXPathNode.Current, p_oManager)
                p_oHashBenefValue("VPNAME") = Entity_Name
                p_oHashBenefValue("BENEF_BIC_CODE") = Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", p_objXPathNode.Current, p_oManager)
                p_oHashBenefValue("BENEF_RIB_TYPE") = "IBAN" 'always IBAN value

                p_oHashBenefValue("IBAN_KEY") = "" ' New value (2019.10.09) # Req 211502
                p_oHashBenefValue("BENEF_RIB") = Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", p_objXPathNode.Current, p_oManager)
                p_oHashBenefValue("BENEF_BANK_COUNTRY") = "" ' New value (2019.10.09) # Req 211502
                p_oHashBenefValue("VALIDTIERS") = ""
                ' The user and entity names come from members of the class, so each record carries
                ' the current session's names.
                p_oHashBenefValue("STATUS_VUNAME") = User_Name
                p_oHashBenefValue("STATUS_FULLVUNAME") = FullUser_Name
                p_oHashBenefValue("STATUS_ACTION") = ""
                p_oHashBenefValue("BENEFICIARY_GROUP") = ""
                p_oHashBenefValue("AVAILABLE_FOR") = ""
            Else
                ' LOCAL_OR_CENTRAL, IBAN_KEY, BENEFICIARY_GROUP and AVAILABLE_FOR are added to the
                ' value table only and get no type tag.
                p_oHashBenefValue.Add("SOURCE", "1")
                p_oHashBenefType.Add("SOURCE", "INTEGER")

                p_oHashBenefValue.Add("LOCAL_OR_CENTRAL", "")

                p_oHashBenefValue.Add("BENEF_NAME", "")
                p_oHashBenefType.Add("BENEF_NAME", "STRING")

                p_oHashBenefValue.Add("BENEF_LABEL", Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", p_objXPathNode.Current, p_oManager))
                p_oHashBenefType.Add("BENEF_LABEL", "STRING")

                p_oHashBenefValue.Add("VPNAME", Entity_Name)
                p_oHashBenefType.Add("VPNAME", "STRING")

                p_oHashBenefValue.Add("BENEF_BIC_CODE", Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Agt/" & p_strNameSpace & "FinInstnId/" & p_strNameSpace & "BICFI", p_objXPathNode.Current, p_oManager))
                p_oHashBenefType.Add("BENEF_BIC_CODE", "STRING")

                p_oHashBenefValue.Add("BENEF_RIB_TYPE", "IBAN") 'always IBAN value
                p_oHashBenefType.Add("BENEF_RIB_TYPE", "INTEGER")

                p_oHashBenefValue.Add("IBAN_KEY", "") ' New value (2019.10.09) # Req 211502


                p_oHashBenefValue.Add("BENEF_RIB", Me.GetTagValue(p_strNameSpace & "UpdtdPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", p_objXPathNode.Current, p_oManager))
                p_oHashBenefType.Add("BENEF_RIB", "STRING")

                p_oHashBenefValue.Add("BENEF_BANK_COUNTRY", "") ' New value (2019.10.09) # Req 211502
                p_oHashBenefType.Add("BENEF_BANK_COUNTRY", "STRING")

                p_oHashBenefValue.Add("VALIDTIERS", "")
                p_oHashBenefType.Add("VALIDTIERS", "INTEGER")

                p_oHashBenefValue.Add("STATUS_VUNAME", User_Name)
                p_oHashBenefType.Add("STATUS_VUNAME", "STRING")
                p_oHashBenefValue.Add("STATUS_FULLVUNAME", FullUser_Name)
                p_oHashBenefType.Add("STATUS_FULLVUNAME", "STRING")
                p_oHashBenefValue.Add("STATUS_ACTION", "")
                p_oHashBenefType.Add("STATUS_ACTION", "INTEGER")


                p_oHashBenefValue.Add("BENEFICIARY_GROUP", "")
                p_oHashBenefValue.Add("AVAILABLE_FOR", "")
            End If

            ' strIbanRib keeps the IBAN as read from the XML. Country and key below therefore come
            ' from it, even after BENEF_RIB is replaced with the extracted value.
            strIbanRib = p_oHashBenefValue("BENEF_RIB").ToString()
            ' Extraction is attempted only for these ten country prefixes, each with one exact
            ' length, e.g. FR with 27 characters or NL with 18. Any other IBAN stays unchanged in
            ' BENEF_RIB. The comparison is case-sensitive, so a lower-case prefix does not match.
            If ((strIbanRib.Length = 16 AndAlso String.Compare(strIbanRib.Substring(0, 2), "BE") = 0) OrElse
                (strIbanRib.Length = 21 AndAlso String.Compare(strIbanRib.Substring(0, 2), "CH") = 0) OrElse
                (strIbanRib.Length = 24 AndAlso String.Compare(strIbanRib.Substring(0, 2), "CZ") = 0) OrElse
                (strIbanRib.Length = 22 AndAlso String.Compare(strIbanRib.Substring(0, 2), "DE") = 0) OrElse
                (strIbanRib.Length = 24 AndAlso String.Compare(strIbanRib.Substring(0, 2), "ES") = 0) OrElse
                (strIbanRib.Length = 27 AndAlso String.Compare(strIbanRib.Substring(0, 2), "FR") = 0) OrElse
                (strIbanRib.Length = 22 AndAlso String.Compare(strIbanRib.Substring(0, 2), "GB") = 0) OrElse
                (strIbanRib.Length = 22 AndAlso String.Compare(strIbanRib.Substring(0, 2), "IE") = 0) OrElse
                (strIbanRib.Length = 27 AndAlso String.Compare(strIbanRib.Substring(0, 2), "IT") = 0) OrElse
                (strIbanRib.Length = 18 AndAlso String.Compare(strIbanRib.Substring(0, 2), "NL") = 0)) Then

                ' The unmanaged buffer has one byte per IBAN character and is zeroed first. The
                ' size passed to ExtractSbeAccountFromIBAN is one less, 26 for a 27-character FR
                ' IBAN. As long as the call stays within that size, the last byte remains zero and
                ' PtrToStringAnsi stops there. Finally frees the buffer whatever the outcome.
                clstrStringRib = Marshal.AllocHGlobal(strIbanRib.Length)
                ZeroMemory(clstrStringRib, CUInt(strIbanRib.Length))
                intRetValue = ExtractSbeAccountFromIBAN(strIbanRib, clstrStringRib, strIbanRib.Length - 1, Nothing, Nothing, Nothing, Nothing)
                ' A return of 0 is taken as success. Any other code is reported with ERROR5, the
                ' code and the IBAN.
                If (intRetValue = 0) Then
                    p_oHashBenefValue("BENEF_RIB") = Marshal.PtrToStringAnsi(clstrStringRib)
                Else
                    RaiseComException(ERROR5 & intRetValue & " (" & strIbanRib & ")") 'L extraction du RIB a partir de l'IBAN a echoue
                End If

            End If

            ' Country and key are the first two characters and the next two, so an IBAN starting
            ' FR76 yields FR and 76. A value shorter than four characters makes Substring throw,
            ' and the Catch below reports it with the [14103] prefix.
            p_oHashBenefValue("BENEF_BANK_COUNTRY") = strIbanRib.Substring(0, 2)
            p_oHashBenefValue("IBAN_KEY") = strIbanRib.Substring(2, 2)

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14103]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14103]" & ex.Message)
            End If
        Finally
            If (clstrStringRib <> IntPtr.Zero) Then
                Marshal.FreeHGlobal(clstrStringRib)
            End If
            strIbanRib = Nothing
        End Try
    End Sub

    ''******************************************************************************
    ''* Method Name   : m_FindRcdBenefCode
    ''* Return Value  : Boolean
    ''* Creation date : 18/03/2010
    ''******************************************************************************
    Private Function m_FindRcdBenefCode(ByRef p_oCmd As ADODB.Command, ByVal p_strOriIban As String, ByRef p_strBenefName As String,
                                        ByVal p_intI As Integer,
                                        ByRef p_oHashBenefValue As Hashtable, ByRef p_hwdRptRejectFile As StreamWriter, ByRef p_iNbOfRej As Integer,
                                        ByVal p_strIdMess As String, ByVal p_strNumCpte As String, ByVal p_strIdMod As String) As Boolean

        Dim oSbSqlQuery As New StringBuilder("", 1024)
        Dim objRs As ADODB.Recordset = Nothing
        Dim clsStringRib = IntPtr.Zero
        Dim intRetValue As Integer
        Dim strIbanRib As String = ""
        Dim iNbRec As Integer = 0
        Dim iCol As Integer = 0
        Dim oSbBenefNames As New StringBuilder("", 256)
        ' Returns True when exactly one BENEF row matches, and also when the original IBAN is not
        ' a recognised country and length form; in that case no query runs and p_strBenefName is
        ' left as passed in. Each rejection goes to m_BenefRptRej with its reason key and returns
        ' False.
        m_FindRcdBenefCode = False
        Try
            ' Uses the same ten prefix and length pairs as m_FormatRcdValue, so the original IBAN
            ' and the updated IBAN go through the same extraction.
            If ((p_strOriIban.Length = 16 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "BE") = 0) OrElse
                (p_strOriIban.Length = 21 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "CH") = 0) OrElse
                (p_strOriIban.Length = 24 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "CZ") = 0) OrElse
                (p_strOriIban.Length = 22 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "DE") = 0) OrElse
                (p_strOriIban.Length = 24 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "ES") = 0) OrElse
                (p_strOriIban.Length = 27 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "FR") = 0) OrElse
                (p_strOriIban.Length = 22 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "GB") = 0) OrElse
                (p_strOriIban.Length = 22 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "IE") = 0) OrElse
                (p_strOriIban.Length = 27 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "IT") = 0) OrElse
                (p_strOriIban.Length = 18 AndAlso String.Compare(p_strOriIban.Substring(0, 2), "NL") = 0)) Then

                ' The buffer is handled as in m_FormatRcdValue: zeroed, one byte larger than the
                ' size passed, and freed in Finally.
                clsStringRib = Marshal.AllocHGlobal(p_strOriIban.Length)
                ZeroMemory(clsStringRib, CUInt(p_strOriIban.Length))
                intRetValue = ExtractSbeAccountFromIBAN(p_strOriIban, clsStringRib, p_strOriIban.Length - 1, Nothing, Nothing, Nothing, Nothing)
                If (intRetValue = 0) Then
                    ' First guard: a BENEF_ASISR row with the same message id, account number,
                    ' modification id and entity means this modification was already recorded.
                    oSbSqlQuery.Append("SELECT BENEF_NAME FROM BENEF_ASISR WHERE IDMESS = N'")
                    oSbSqlQuery.Append(p_strIdMess.Replace("'", "''"))
                    oSbSqlQuery.Append("' AND  NUMCPTE = N'")
                    oSbSqlQuery.Append(p_strNumCpte.Replace("'", "''"))
                    oSbSqlQuery.Append("' AND IDMODIF = N'")
                    oSbSqlQuery.Append(p_strIdMod.Replace("'", "''"))
                    oSbSqlQuery.Append("' AND VPNAME = '")
                    oSbSqlQuery.Append(Entity_Name.Replace("'", "''"))
                    oSbSqlQuery.Append("'")
                    p_oCmd.CommandText = oSbSqlQuery.ToString()
                    oSbSqlQuery.Remove(0, oSbSqlQuery.Length)
                    objRs = p_oCmd.Execute
                    If Not objRs.EOF Then
                        ' Modification already recorded. Reject
                        objRs.Close()
                        objRs = Nothing
                        ' oSbBenefNames is still empty at this point, so this reject carries no
                        ' names.
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, p_intI, "IDS_RCD_DEJ_MAJ_TIERS", oSbBenefNames.ToString(), p_iNbOfRej)
                        Return m_FindRcdBenefCode
                    End If
                    objRs.Close()
                    objRs = Nothing
                    ' The extracted account text is the key for the BENEF lookup, limited to the
                    ' current entity.
                    strIbanRib = Marshal.PtrToStringAnsi(clsStringRib)
                    oSbSqlQuery.Append("SELECT * FROM BENEF WHERE VPNAME = '")
                    oSbSqlQuery.Append(Entity_Name.Replace("'", "''"))
                    oSbSqlQuery.Append("' AND BENEF_RIB = N'")
                    oSbSqlQuery.Append(strIbanRib.Replace("'", "''"))
                    oSbSqlQuery.Append("'")
                    p_oCmd.CommandText = oSbSqlQuery.ToString()
                    oSbSqlQuery.Remove(0, oSbSqlQuery.Length)
                    objRs = p_oCmd.Execute
                    While Not objRs.EOF
                        ' p_strBenefName is overwritten for each row, so with several rows it ends
                        ' as the last name read. Only the single-row case is accepted, and there
                        ' it is that row's name.
                        p_strBenefName = objRs.Fields("BENEF_NAME").Value.ToString()
                        'Add some hashtable value before inserting into BENEF_ASISR
                        If iNbRec = 0 Then
                            Dim iNbCol As Integer = objRs.Fields.Count - 1
                            For iCol = 0 To iNbCol
                                If Not p_oHashBenefValue.ContainsKey(objRs.Fields(iCol).Name.ToUpper()) Then
                                    p_oHashBenefValue.Add(objRs.Fields(iCol).Name.ToUpper(), "")
                                ElseIf (String.Compare(objRs.Fields(iCol).Name.ToUpper(), "SOURCE") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "LOCAL_OR_CENTRAL") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_NAME") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_LABEL") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "VPNAME") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_BIC_CODE") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_RIB_TYPE") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "IBAN_KEY") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_RIB") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEF_BANK_COUNTRY") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "VALIDTIERS") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "STATUS_VUNAME") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "STATUS_FULLVUNAME") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "STATUS_ACTION") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "BENEFICIARY_GROUP") <> 0 AndAlso
                                        String.Compare(objRs.Fields(iCol).Name.ToUpper(), "AVAILABLE_FOR") <> 0) Then
                                    p_oHashBenefValue(objRs.Fields(iCol).Name.ToUpper()) = ""
                                End If
                            Next
                        End If
                        ' Names are joined with commas, e.g. rows A and B give A,B for the
                        ' multiple-match reject.
                        If String.IsNullOrEmpty(oSbBenefNames.ToString()) Then
                            oSbBenefNames.Append(p_strBenefName)
                        Else
                            oSbBenefNames.Append(",")
                            oSbBenefNames.Append(p_strBenefName)
                        End If
                        iNbRec += 1
                        objRs.MoveNext()
                    End While
                    objRs.Close()
                    objRs = Nothing
                    ' No match is rejected with IDS_RCD_AUCUN_TIERS, and more than one match with
                    ' IDS_RCD_PLUS_TIERS together with the list of names. Exactly one match falls
                    ' through to True.
                    If (iNbRec = 0) Then
                        ' Case E
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, p_intI, "IDS_RCD_AUCUN_TIERS", "", p_iNbOfRej)
                        Return m_FindRcdBenefCode
                    ElseIf (iNbRec > 1) Then
                        ' Case D
                        Call m_BenefRptRej(p_oHashBenefValue, p_hwdRptRejectFile, p_intI, "IDS_RCD_PLUS_TIERS", oSbBenefNames.ToString(), p_iNbOfRej)
                        Return m_FindRcdBenefCode
                    End If
                Else
                    RaiseComException(ERROR5 & intRetValue & " (" & p_strOriIban & ")") 'L extraction du RIB a partir de l'IBAN a echoue
                End If
            End If
            m_FindRcdBenefCode = True
        Catch ex As Exception
            ' On failure the recordset, which may still be open, is passed to FreeDbContext before
            ' the error is reported.
            Call FreeDbContext(objRs, Nothing, Nothing, Nothing)
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14104]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14104]" & ex.Message)
            End If
        Finally
            If clsStringRib <> IntPtr.Zero Then
                Marshal.FreeHGlobal(clsStringRib)
            End If
            strIbanRib = Nothing
            oSbBenefNames = Nothing
        End Try
    End Function

    ''******************************************************************************
    ''* Method Name   : m_BeneRcdfRptRej
    ''* Creation date : 15/02/2013
    ''******************************************************************************
    Private Sub m_BeneRcdfRptRej(ByRef p_objXmlDoc As XPathNavigator, ByRef p_hwdRptRejectFile As StreamWriter, ByVal p_intI As Integer, _
                                 ByVal p_strMotif As String, ByVal p_strErrDesc As String, ByRef p_iNbOfRej As Integer, _
                                 ByVal p_strNameSpace As String, ByRef p_oManager As XmlNamespaceManager)
        ' Writes one reject item as an XML fragment to the report stream. The reason key goes in
        ' attribute m and the record index in r; the description and the original party's name and
        ' IBAN go in CDATA sections. The counter is raised only after the closing tags are
        ' written, so a failure part-way leaves it unchanged.
        Dim objXMLNode As XPathNavigator = Nothing
        Try
            p_hwdRptRejectFile.WriteLine("<benef><item m=""{0}"" r=""{1}"">", p_strMotif.ToString(), p_intI.ToString())
            p_hwdRptRejectFile.WriteLine("<err><![CDATA[{0}]]></err>", p_strErrDesc.ToString())
            ' The class element alternates with index parity: even indexes get clsRqLstLight and
            ' odd ones clsRqLst, so index 4 gives clsRqLstLight.
            If (p_intI Mod 2 = 0) Then
                p_hwdRptRejectFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptRejectFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' The path starts with //, so the first matching Mod in the document is used whatever
            ' the navigator's position. If the Nm node is absent, SelectSingleNode returns
            ' Nothing, reading Value throws, and the [14105] Catch handles it.
            p_hwdRptRejectFile.WriteLine("<b_name><![CDATA[{0}]]></b_name>", p_objXmlDoc.SelectSingleNode("//" & p_strNameSpace & "Document/" & p_strNameSpace & "Mod/" & p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Pty/" & p_strNameSpace & "Nm", p_oManager).Value)

            objXMLNode = p_objXmlDoc.SelectSingleNode("//" & p_strNameSpace & "Document/" & p_strNameSpace & "Mod/" & p_strNameSpace & "OrgnlPtyAndAcctId/" & p_strNameSpace & "Acct/" & p_strNameSpace & "IBAN", p_oManager)
            ' A missing IBAN writes ? for both country and RIB. An IBAN under two characters gets
            ' ? as country only.
            If (objXMLNode Is Nothing) Then
                p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[?]]></b_bank_country><b_rib><![CDATA[?]]></b_rib>")
            Else
                p_hwdRptRejectFile.WriteLine("<b_bank_country><![CDATA[{0}]]></b_bank_country><b_rib><![CDATA[{1}]]></b_rib>", If(objXMLNode.Value.Length >= 2, objXMLNode.Value.Substring(0, 2), "?"), objXMLNode.Value)
            End If
            p_hwdRptRejectFile.WriteLine("</item></benef>")
            objXMLNode = Nothing
            p_iNbOfRej += 1
        Catch ex As Exception
            objXMLNode = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14105]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14105]" & ex.Message)
            End If
        End Try
    End Sub

    ''******************************************************************************
    ''* Method Name   : m_GetNameSpace
    ''* Return Value  : string
    ''* Creation date : 14/10/2012
    ''******************************************************************************
    Private Function m_GetNameSpace(ByVal p_strFilePath As String) As String
        '* Fonction qui retourne le nameSpace
        Dim strNameSpace As String = ""
        Dim strLine As String = ""
        Dim iLoop As Integer = 0
        Dim iPos As Integer = 0
        ' The reader is opened before the Try, so a failure to open the file does not get the
        ' [14016] prefix. Once the file is open, Finally always closes it.
        Dim hRdrIn As New StreamReader(p_strFilePath)
        m_GetNameSpace = ""
        Try
            'Loop to get nameSpace
            While iLoop < 5
                strLine = hRdrIn.ReadLine
                ' IndexOf must be above 0, so a line that begins with the word Document is not
                ' taken.
                If (strLine.IndexOf("Document ") > 0) Then
                    iLoop = 5
                    ' The prefix runs from just after the last < before :Document through the
                    ' colon itself. For <p1:Document xmlns=..., < is at 0 and iPos is 3, so
                    ' Substring(1, 3) gives p1:. Keeping the colon lets callers write the prefix
                    ' directly before Document. With no prefix the result stays empty and the
                    ' paths use bare names.
                    iPos = strLine.IndexOf(":Document ")
                    If (iPos > 0) Then
                        strNameSpace = strLine.Substring(strLine.LastIndexOf("<", iPos) + 1, iPos - strLine.LastIndexOf("<", iPos))
                    End If
                Else
                    iLoop += 1
                End If
            End While

        Catch ex As Exception
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[14016]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[14016]" & ex.Message)
            End If
        Finally
            If (hRdrIn IsNot Nothing) Then
                hRdrIn.Close()
                hRdrIn.Dispose()
                hRdrIn = Nothing
            End If
        End Try
        Return strNameSpace
    End Function

    ''******************************************************************************
    ''* Method Name   : m_GetCol
    ''* Return Value  : void
    ''******************************************************************************
    Private Sub m_GetCol(ByVal p_strPath As String, ByRef p_strCol As Text.StringBuilder)

        ' Appends to p_strCol the text of each element named name under the config node at
        ' p_strPath, separated by commas, so children A and B give A,B. If the builder already
        ' holds text, a comma goes before the first new name. A path that matches nothing makes
        ' SelectSingleNode return Nothing, the call throws, and the error is reported as [5002].
        Dim objXmlReader As System.Xml.XmlReader
        Try
            objXmlReader = NavXmlImpConfigFile.SelectSingleNode(p_strPath).ReadSubtree
            While objXmlReader.Read
                ' ReadString consumes the element's text and leaves the reader on its end tag. The
                ' next Read steps past that tag, so each name element is appended once.
                If (String.Compare(objXmlReader.Name, "name") = 0) Then
                    If (String.IsNullOrEmpty(p_strCol.ToString())) Then
                        p_strCol.Append(objXmlReader.ReadString)
                    Else
                        p_strCol.Append(",")
                        p_strCol.Append(objXmlReader.ReadString)
                    End If
                End If
            End While
            objXmlReader = Nothing
        Catch ex As Exception
            objXmlReader = Nothing
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[5002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[5002]" & ex.Message)
            End If
        End Try
    End Sub

End Class

' Turns one imported payment XML into rows in temporary payment tables through an ADO Command that
' the caller supplies. At level "RM", for any type other than "op", m_RecordFromObject first gets
' a remittance id from m_SetRemise, which reuses or creates the REMISE row. It then builds one
' INSERT for DTSPAYVIR_TMP from the XML sections, reads back the new IDTRSVIR and stores the raw
' XML under that id. It hands the id to m_ManageReferential and adds the invoice, document URL and
' beneficiary rows. Every statement reuses the same Command and its CommandText, and the shared
' WriteStackTrace flag means a stack trace is attached only to the first error reported.
' m_GetXmlAttrib separately makes sure the payment_list attribute string contains an idfile entry.
Imports ADODB
Imports DTSSYNCDATA.ImpCtxSD
Imports ZALDALIN.SERVEROBRLib
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.CompilerServices
Imports System.Text
Imports DTSCOMMONPAY
Imports SevenZip

Partial Public Class ImplIMP
    Inherits BASE


#Region "private function"

#Region "m_SetRemise"
    'subroutine de creation de la remise
    Private Sub m_SetRemise(ByRef p_objXmlDoc As XPathNavigator, _
                                    ByRef p_lngRemise As Long, _
                                    ByRef p_oCmd As Command, _
                                    ByVal p_lngIdBatch As Long, _
                                    ByVal p_strVirType As String)
        ' One builder is reused for every statement in this method, so it is emptied right after
        ' each CommandText assignment; otherwise the next statement would be appended to the
        ' previous one.
        Dim l_sql As New StringBuilder("", 512)
        Dim l_strRef As String
        Dim l_objRs As Recordset = Nothing
        Dim l_strDateCreat As String
        Dim l_datDateCreat As Date = New Date
        Dim l_strRandom As String
        Dim l_oRandom As New Random
        Dim l_iVirType As Short = 0
        Try
            'check si reference déjà utilisée
            l_strRef = p_objXmlDoc.SelectSingleNode("/payment_list/payment/general/remittance_reference").Value.ToString

            ' The join to VIR_TMP means a remittance is reused only if a transfer in this same
            ' batch and entity already points to it under this reference. A REMISE row with the
            ' same label but no linked transfer is not found.
            l_sql.Append("SELECT distinct(REMISE.IDREMISE) AS ID FROM REMISE,VIR_TMP WHERE VIR_TMP.IDREMISE = REMISE.IDREMISE AND REMISE.LIB_REMISE = N'")
            ' Single quotes are doubled so the reference stays inside the SQL literal, and the N
            ' prefix keeps it Unicode to match the Unicode insert below.
            l_sql.Append(l_strRef.Replace("'", "''"))
            l_sql.Append("' AND VIR_TMP.VPNAME = '")
            l_sql.Append(Entity_Name.Replace("'", "''"))
            l_sql.Append("' AND VIR_TMP.IDBATCH = ")
            l_sql.Append(p_lngIdBatch)
            p_oCmd.CommandText = l_sql.ToString
            l_sql.Remove(0, l_sql.Length)

            l_objRs = p_oCmd.Execute()
            ' When a remittance is reused, the method returns at once, so no new status row is
            ' written and the level-1 approval check below is not run again.
            If l_objRs.EOF = False Then
                p_lngRemise = l_objRs.Fields("ID").Value
                l_objRs.Close()
                l_objRs = Nothing
                Exit Sub
            End If

            ' Releases the empty recordset before the same variable is used for later queries.
            FreeDbContext(l_objRs, Nothing, Nothing, 0)

            'on code la date de creation
            l_datDateCreat = Date.Now
            ' The format string yields an ODBC timestamp escape of the form {ts 'yyyy-MM-dd
            ' HH:mm:ss'}. The invariant culture keeps the digits and separators the same on every
            ' server locale. This string is both inserted and used in the lookup below, so the two
            ' must match exactly.
            l_strDateCreat = l_datDateCreat.ToString("{'ts '\'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            l_datDateCreat = Nothing
            'on code le random
            l_strRandom = l_oRandom.Next(l_oRandom.GetHashCode And Integer.MaxValue).ToString
            l_oRandom = Nothing
            ' REC_DATE takes the server clock through the ODBC now() function, while
            ' DATE_TIME_CREAT takes the client-side string, which is later used to find this row
            ' again.
            l_sql.Append("INSERT INTO REMISE (REC_DATE,DATE_TIME_CREAT,RANDOM,VIR_TYPE,VPNAME,VUNAME,FULLVUNAME,LIB_REMISE,STATUS) VALUES ({fn now()},")
            l_sql.Append(l_strDateCreat)
            l_sql.Append(",")
            l_sql.Append(l_strRandom)
            l_sql.Append(",")

            ' The comparisons are case-sensitive and only these six strings are mapped. Each
            ' branch appends the numeric VIR_TYPE for the INSERT and also keeps the matching
            ' TypeTransaction value, which the approval query below filters on.
            If String.Compare(p_strVirType, "vts") = 0 Then
                l_iVirType = TypeTransaction.VTS
                l_sql.Append("1,'")
            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                l_sql.Append("2,'")
                l_iVirType = TypeTransaction.VIRDOM
            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                l_sql.Append("3,'")
                l_iVirType = TypeTransaction.VIRINTERNAL
            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                l_sql.Append("4,'")
                l_iVirType = TypeTransaction.VIRCOMMERCE
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                l_sql.Append("5,'")
                l_iVirType = TypeTransaction.CHK
            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                l_sql.Append("6,'")
                l_iVirType = TypeTransaction.COR
            End If

            l_sql.Append(Entity_Name.Replace("'", "''"))
            l_sql.Append("','")
            l_sql.Append(User_Name.Replace("'", "''"))
            l_sql.Append("',N'")
            l_sql.Append(FullUser_Name.Replace("'", "''"))
            l_sql.Append("',N'")
            l_sql.Append(l_strRef.Replace("'", "''"))
            ' A new remittance always starts with STATUS 2, and the same status is recorded in
            ' STATUS_REMISE below.
            l_sql.Append("',2)")
            p_oCmd.CommandText = l_sql.ToString
            l_sql.Remove(0, l_sql.Length)
            'on ajoute une remise
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            'on récupère la remise créée 
            l_sql.Append("SELECT IDREMISE FROM REMISE WHERE DATE_TIME_CREAT = ")
            l_sql.Append(l_strDateCreat)
            l_sql.Append(" AND RANDOM = ")
            l_sql.Append(l_strRandom)
            p_oCmd.CommandText = l_sql.ToString
            l_sql.Remove(0, l_sql.Length)
            l_objRs = p_oCmd.Execute()
            ' If no row matches, reading Fields on an empty recordset raises an ADO error, which
            ' the Catch turns into a [1014] message.
            p_lngRemise = l_objRs.Fields("IDREMISE").Value
            l_objRs.Close()
            l_objRs = Nothing

            ' Writes the history entry for the initial status 2, stamped with the importing user.
            l_sql.Append(" INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES  (")
            l_sql.Append(p_lngRemise.ToString)
            l_sql.Append(",2,{fn now()},'")
            l_sql.Append(User_Name.Replace("'", "''"))
            l_sql.Append("',N'")
            l_sql.Append(FullUser_Name.Replace("'", "''"))
            l_sql.Append("')")
            p_oCmd.CommandText = l_sql.ToString
            l_sql.Remove(0, l_sql.Length)

            't_dtsstatusremise
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)

            '#2200 Test if there is at least one level 1 approval way
            l_sql.Append("SELECT count(*) AS CNT FROM AP WHERE ")
            l_sql.Append(" AP.APLEVEL = 1 And AP.STATUS = 1 And AP.APTYPE = 0")
            l_sql.Append(" AND AP.VPNAME = '")
            l_sql.Append(Entity_Name.Replace("'", "''"))
            l_sql.Append("' AND AP.DATATYPE = ")
            l_sql.Append(l_iVirType.ToString)
            p_oCmd.CommandText = l_sql.ToString
            l_objRs = p_oCmd.Execute()
            Dim l_iResult As Integer = l_objRs.Fields("CNT").Value
            l_objRs.Close()
            l_objRs = Nothing

            ' By this point the REMISE and STATUS_REMISE inserts have already run, so an import
            ' with no level-1 approval path fails after those rows were written. If
            ' RaiseComException throws here, the Catch below wraps it again with the [1014]
            ' prefix.
            If l_iResult <= 0 Then
                RaiseComException(ERROR1_RM_LEVEL)
            End If

            l_sql = Nothing
        Catch ex As Exception
            l_sql = Nothing
            ' On any failure the open recordset is released. Only while WriteStackTrace is still
            ' false does the message carry the stack trace, embedded in an XML comment, and the
            ' flag is then set so later errors carry only the message.
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1014]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[1014]" + ex.Message)
            End If

        End Try
    End Sub

#End Region

#Region "m_RecordFromObject"

    'creates an input record if it doesn't exist
    Private Sub m_RecordFromObject(ByVal p_strVirType As String,
                                    ByVal p_strLevel As String,
                                    ByRef p_objXmlDoc As XPathNavigator,
                                    ByVal p_lngIdBatch As Long,
                                    ByRef p_oCmd As Command,
                                    ByRef p_oHashBankValue As Hashtable,
                                    ByRef p_oHashBankType As Hashtable,
                                    ByRef p_oHashAgencePayorValue As Hashtable,
                                    ByRef p_oHashAgencePayorType As Hashtable,
                                    ByRef p_oHashAgencePayeeValue As Hashtable,
                                    ByRef p_oHashAgencePayeeType As Hashtable,
                                    ByRef p_oHashOrderingValue As Hashtable,
                                    ByRef p_oHashOrderingType As Hashtable,
                                    ByRef p_oHashPayorValue As Hashtable,
                                    ByRef p_oHashPayorType As Hashtable,
                                    ByRef p_oHashBeneficiaryValue As Hashtable,
                                    ByRef p_oHashBeneficiaryType As Hashtable,
                                    ByRef p_oHashPayeeValue As Hashtable,
                                    ByRef p_oHashPayeeType As Hashtable,
                                    ByRef p_oHashCptePayorValue As Hashtable,
                                    ByRef p_oHashCptePayorType As Hashtable,
                                    ByRef p_oHashCptePayeeValue As Hashtable,
                                    ByRef p_oHashCptePayeeType As Hashtable,
                                    ByRef p_oHashSuffixPayorValue As Hashtable,
                                    ByRef p_oHashSuffixPayorType As Hashtable,
                                    ByRef p_oHashSuffixOrderingValue As Hashtable,
                                    ByRef p_oHashSuffixOrderingType As Hashtable,
                                    ByRef p_oHashMandatValue As Hashtable,
                                    ByRef p_oHashMandatType As Hashtable,
                                    ByRef p_oHashPresentationValue As Hashtable,
                                    ByRef p_oHashPresentationType As Hashtable,
                                    ByRef p_oHashMandatHstValue As Hashtable,
                                    ByRef p_oHashMandatHstType As Hashtable)
        '
        Dim l_i As Integer
        ' Identity of the inserted DTSPAYVIR_TMP row. It keys every dependent insert below: the
        ' XML, referentials, invoices, URLs and beneficiary.
        Dim l_lngIdTrsVir As Long
        ' The field and value builders must grow in step, so that the Nth column name matches the
        ' Nth value. They are reused for the invoice, URL and beneficiary inserts after being
        ' emptied.
        Dim l_strSqlFieldsList As New StringBuilder("", 4096)
        Dim l_strSqlValuesList As New StringBuilder("", 4096)
        Dim l_strSql As New StringBuilder("", 4096)
        '
        Dim l_strVirTmp As String
        Dim l_strFactTmp As String
        Dim l_strSeqTrsVir As String
        'ajout le 28/07/2010
        Dim l_lngIdRemise As Long
        'random
        Dim l_strRandom As String = Nothing, l_strDateCreate As String = Nothing
        Dim l_objRs As Recordset = Nothing
        Dim l_nodeInvoice As XPathNodeIterator = Nothing
        Dim l_iNbInvoice As Integer
        Dim l_objXmlNode As XPathNavigator = Nothing

        Try
            ' The target table and key column names are fixed here and reused in the INSERT and
            ' SELECT statements below.
            l_strVirTmp = "DTSPAYVIR_TMP"
            l_strFactTmp = "DTSPAYFACT_VIRCOM_TMP"
            l_strSeqTrsVir = "IDTRSVIR"
            ' This same condition decides whether IDREMISE appears in the INSERT column list and
            ' value list below. All three checks must stay identical, or the column and value
            ' counts will differ. Outside it, l_lngIdRemise stays 0 and is never used.
            If String.Compare(p_strLevel, "RM") = 0 AndAlso String.Compare(p_strVirType.ToString, "op") <> 0 Then
                '(re)creation de la remise
                'ajout le 28/07/2010
                m_SetRemise(p_objXmlDoc, l_lngIdRemise, p_oCmd, p_lngIdBatch, p_strVirType)
            End If

            'on recupere les valeurs dans le xml
            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/general", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/parties", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/transfer", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/payment_advice", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/instructions", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/declaration", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/financing", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            m_GetValueFromXmlForVirTmp("//db/" & p_strVirType.ToString & "/unpaid", _
                                            p_objXmlDoc, _
                                            l_strRandom, _
                                            l_strDateCreate, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)


            '#7562 IDTRSVIR is now an identity field
            l_strSql.Append("INSERT INTO ")
            l_strSql.Append(l_strVirTmp)
            ' IDBATCH is always the first column and value, and IDREMISE follows it only in the
            ' remittance case.
            l_strSql.Append(" (IDBATCH,")
            If String.Compare(p_strLevel, "RM") = 0 AndAlso String.Compare(p_strVirType.ToString, "op") <> 0 Then
                l_strSql.Append("IDREMISE,")
            End If
            l_strSql.Append(l_strSqlFieldsList.ToString)
            l_strSql.Append(") VALUES (")
            l_strSql.Append(p_lngIdBatch.ToString)
            l_strSql.Append(",")
            If String.Compare(p_strLevel, "RM") = 0 AndAlso String.Compare(p_strVirType.ToString, "op") <> 0 Then
                l_strSql.Append(l_lngIdRemise.ToString)
                l_strSql.Append(",")
            End If
            l_strSql.Append(l_strSqlValuesList.ToString)
            l_strSql.Append(")")


            p_oCmd.CommandText = l_strSql.ToString
            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSql.Remove(0, l_strSql.Length)

            'it's much more simplier than before
            l_strSql.Append("select IDTRSVIR from ")
            l_strSql.Append(l_strVirTmp)
            l_strSql.Append(" where RANDOM = ")
            l_strSql.Append(l_strRandom)
            l_strSql.Append(" AND IDBATCH = ")
            l_strSql.Append(p_lngIdBatch.ToString)
            l_strSql.Append(" AND DATE_TIME_CREAT = ")
            l_strSql.Append(l_strDateCreate.ToString)
            p_oCmd.CommandText = l_strSql.ToString
            l_objRs = p_oCmd.Execute()

            l_lngIdTrsVir = l_objRs.Fields("IDTRSVIR").Value

            l_strSql.Remove(0, l_strSql.Length)

            l_objRs.Close()
            l_objRs = Nothing


            '#7562 IDXML is now IDTRSVIR in the table DTSPAYIMPXML
            'Insert the XML into DTSPAYIMPXML
            l_strSql.Append("INSERT INTO DTSPAYIMPXML (")
            l_strSql.Append(l_strSeqTrsVir)
            l_strSql.Append(",XML) VALUES (")
            l_strSql.Append(l_lngIdTrsVir.ToString)
            l_strSql.Append(",?)")
            p_oCmd.CommandText = l_strSql.ToString


            ' Stores the InnerXml of the first payment_list node, meaning its children without the
            ' payment_list element's own tag and attributes.
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("XML", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Int32.MaxValue, p_objXmlDoc.SelectSingleNode("//payment_list").InnerXml))

            Call p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
            l_strSql.Remove(0, l_strSql.Length)
            ' The parameter must be removed because the Command is shared: any later statement
            ' without a placeholder would otherwise still carry it.
            p_oCmd.Parameters.Delete("XML")



            'on manage les referentials
            m_ManageReferential(p_strVirType, _
                                p_objXmlDoc, _
                                p_oCmd, _
                                p_oHashBankValue, _
                                p_oHashBankType, _
                                p_oHashAgencePayorValue, _
                                p_oHashAgencePayorType, _
                                p_oHashAgencePayeeValue, _
                                p_oHashAgencePayeeType, _
                                p_oHashOrderingValue, _
                                p_oHashOrderingType, _
                                p_oHashPayorValue, _
                                p_oHashPayorType, _
                                p_oHashBeneficiaryValue, _
                                p_oHashBeneficiaryType, _
                                p_oHashPayeeValue, _
                                p_oHashPayeeType, _
                                p_oHashCptePayorValue, _
                                p_oHashCptePayorType, _
                                p_oHashCptePayeeValue, _
                                p_oHashCptePayeeType, _
                                p_oHashSuffixPayorValue, _
                                p_oHashSuffixPayorType, _
                                p_oHashSuffixOrderingValue, _
                                p_oHashSuffixOrderingType, _
                                p_oHashMandatValue, _
                                p_oHashMandatType, _
                                p_oHashPresentationValue, _
                                p_oHashPresentationType, _
                                p_oHashMandatHstValue, _
                                p_oHashMandatHstType, _
                                l_lngIdTrsVir)

            'creates an invoice record if it doesn't exist
            l_objXmlNode = p_objXmlDoc.SelectSingleNode("//payment_list/payment/transfer/invoices_nb")
            If Not l_objXmlNode Is Nothing Then
                If Not String.IsNullOrEmpty(l_objXmlNode.Value.Trim) Then
                    l_nodeInvoice = p_objXmlDoc.Select("//payment_list/payment/invoices/invoice_detail")
                    If Not l_nodeInvoice Is Nothing Then
                        l_iNbInvoice = l_nodeInvoice.Count
                        ' The loop index is 1-based. It is passed to the reader to choose the Nth
                        ' invoice_detail and is also stored as NUMLIGFACT, so the lines are
                        ' numbered 1, 2, 3 and so on. If there are no details, the loop does not
                        ' run.
                        For l_i = 1 To l_iNbInvoice
                            ' Both lists are emptied before each line because the reader appends
                            ' to them.
                            l_strSqlFieldsList.Remove(0, l_strSqlFieldsList.Length)
                            l_strSqlValuesList.Remove(0, l_strSqlValuesList.Length)
                            m_GetValueFromXmlForFactTmp("//db/" & p_strVirType.ToString & "/invoices/invoice_detail", _
                                                    p_objXmlDoc, _
                                                    l_strSqlFieldsList, _
                                                    l_strSqlValuesList, _
                                                    p_oCmd, _
                                   p_strVirType, _
                                   l_i, _
                                                    l_lngIdTrsVir, _
                                                    p_strLevel)

                            l_strSql.Append("INSERT INTO ")
                            l_strSql.Append(l_strFactTmp)
                            l_strSql.Append(" (NUMLIGFACT,")
                            l_strSql.Append(l_strSqlFieldsList.ToString)
                            l_strSql.Append(") VALUES (")
                            l_strSql.Append(l_i.ToString)
                            l_strSql.Append(",")
                            l_strSql.Append(l_strSqlValuesList.ToString)
                            l_strSql.Append(")")

                            p_oCmd.CommandText = l_strSql.ToString
                            p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                            l_strSql.Remove(0, l_strSql.Length)
                        Next
                        l_nodeInvoice = Nothing
                    End If
                End If
                l_objXmlNode = Nothing
            End If
            'creates a document url record if it doesn't exist
            If String.Compare(p_strVirType.ToString, "op") <> 0 AndAlso String.Compare(p_strVirType.ToString, "prelev") <> 0 Then
                l_nodeInvoice = p_objXmlDoc.Select("//payment_list/payment/document/url")
                If Not l_nodeInvoice Is Nothing Then
                    l_iNbInvoice = l_nodeInvoice.Count
                    For l_i = 1 To l_iNbInvoice
                        l_strSqlFieldsList.Remove(0, l_strSqlFieldsList.Length)
                        l_strSqlValuesList.Remove(0, l_strSqlValuesList.Length)
                        m_GetValueFromXmlForUrlvirTmp("//db/" & p_strVirType.ToString & "/document", _
                                                p_objXmlDoc, _
                                                l_strSqlFieldsList, _
                                                l_strSqlValuesList, _
                                                p_oCmd, _
                                                l_i)

                        ' IDTRSVIR and VPNAME are supplied here, so the mapped fields must not
                        ' include them again.
                        l_strSql.Append("INSERT INTO DTSPAYURLVIR_TMP (IDTRSVIR,VPNAME,")
                        l_strSql.Append(l_strSqlFieldsList.ToString)
                        l_strSql.Append(") VALUES (")
                        l_strSql.Append(l_lngIdTrsVir.ToString)
                        l_strSql.Append(",'")
                        l_strSql.Append(Entity_Name.Replace("'", "''"))
                        l_strSql.Append("',")
                        l_strSql.Append(l_strSqlValuesList.ToString)
                        l_strSql.Append(")")

                        p_oCmd.CommandText = l_strSql.ToString
                        p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                        l_strSql.Remove(0, l_strSql.Length)
                    Next
                    l_nodeInvoice = Nothing
                End If
            End If
            'for vint and vcom vts the benef is the payee
            'for prelev benef is the payor (it is inversed!)
            'creates a beneficiary record if it doesn't exist
            If String.Compare(p_strVirType.ToString, "vts") <> 0 Then
                If String.Compare(p_strVirType.ToString, "prelev") = 0 Then
                    l_strSqlFieldsList.Remove(0, l_strSqlFieldsList.Length)
                    l_strSqlValuesList.Remove(0, l_strSqlValuesList.Length)
                    m_GetValueFromXmlForBenefTmp("//db/" & p_strVirType.ToString & "/payor", _
                                            p_objXmlDoc, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)

                    ' Both branches key the beneficiary row by the transfer id. This branch writes
                    ' the column name directly, while the other branch uses l_strSeqTrsVir, which
                    ' holds the same name.
                    l_strSql.Append("INSERT INTO DTSPAYBENEF_TMP (IDTRSVIR,")
                    l_strSql.Append(l_strSqlFieldsList.ToString)
                    l_strSql.Append(") VALUES (")
                    l_strSql.Append(l_lngIdTrsVir.ToString)
                    l_strSql.Append(",")
                    l_strSql.Append(l_strSqlValuesList.ToString)
                    l_strSql.Append(")")

                    p_oCmd.CommandText = l_strSql.ToString
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    l_strSql.Remove(0, l_strSql.Length)
                Else
                    l_strSqlFieldsList.Remove(0, l_strSqlFieldsList.Length)
                    l_strSqlValuesList.Remove(0, l_strSqlValuesList.Length)
                    m_GetValueFromXmlForBenefTmp("//db/" & p_strVirType.ToString & "/payee", _
                                            p_objXmlDoc, _
                                            l_strSqlFieldsList, _
                                            l_strSqlValuesList, _
                                            p_oCmd, _
                           p_strVirType, _
                           p_strLevel)

                    'id benef tmp is now idtrsvir
                    l_strSql.Append("INSERT INTO DTSPAYBENEF_TMP (")
                    l_strSql.Append(l_strSeqTrsVir)
                    l_strSql.Append(",")
                    l_strSql.Append(l_strSqlFieldsList.ToString)
                    l_strSql.Append(") VALUES (")
                    l_strSql.Append(l_lngIdTrsVir.ToString)
                    l_strSql.Append(",")
                    l_strSql.Append(l_strSqlValuesList.ToString)
                    l_strSql.Append(")")

                    p_oCmd.CommandText = l_strSql.ToString
                    p_oCmd.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
                    l_strSql.Remove(0, l_strSql.Length)
                End If

            End If

            ' Drops the builders and the random key once every dependent insert has succeeded.
            l_strSqlFieldsList = Nothing
            l_strSqlValuesList = Nothing
            l_strRandom = Nothing
            l_strSql = Nothing
        Catch ex As Exception

            ' The first error also appends the failing CommandText, which shows which of the many
            ' statements above failed. Later errors carry only the [1004] message.
            FreeDbContext(l_objRs, Nothing, Nothing, 0)
            l_strSqlFieldsList = Nothing
            l_strSqlValuesList = Nothing
            l_nodeInvoice = Nothing
            l_objXmlNode = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1004] " + ex.Message + "<!--" + ex.StackTrace + "-->" + p_oCmd.CommandText)
            Else
                RaiseComException("[1004] " + ex.Message)
            End If

        End Try
    End Sub
#End Region

#Region "m_GetXmlAttrib"
    'reads the attributes of the payment_list node and makes sure idfile is present
    Private Sub m_GetXmlAttrib(ByRef p_objXmlFastDoc As FastXmlFile, ByRef p_strXmlAttrib As String)
        ' Examples: an empty or missing attribute string becomes three empty attributes. A string
        ' with origin_application and description but no idfile keeps those attributes and gets
        ' idfile="" appended.
        Dim l_strAttrib As String = p_objXmlFastDoc.FirstAttributesValue("payment_list")
        If String.IsNullOrEmpty(l_strAttrib) Then
            p_strXmlAttrib = "origin_application="""" description="""" idfile="""""
        ElseIf l_strAttrib.IndexOf("idfile") >= 0 Then
            p_strXmlAttrib = l_strAttrib
        Else
            p_strXmlAttrib = l_strAttrib & " idfile="""""
        End If
    End Sub
#End Region

#End Region
End Class

' Builds and runs the SQL that groups payment orders into batches and copies their beneficiary and
' invoice rows into temporary tables. m_GetIdCatCorresp finds the correspondence category of an
' order and, the first time a category appears in the caller's hashtables, calls m_CreateOpBatchId
' to create a PAYBATCH row with its first status row. The caller owns those three hashtables, so
' one batch is made per category for as long as it keeps passing the same tables. m_insertBenef
' and m_insertFact copy source rows column by column through BASE helpers. Every numeric ID that
' goes into SQL text first passes through m_ToSqlId.
Imports System.Text

Partial Public Class ImplORDERPAY
    Inherits BASE

    ''' <summary>
    ''' Creates a batch for category p_lngIdCatCorresp and returns its new IDBATCH, the category's
    ''' TYPETRANS and its LIBELLE through the ByRef parameters.
    ''' </summary>
    Private Sub m_CreateOpBatchId(ByRef p_oCmd As ADODB.Command, ByRef p_lngIdBatch As Long, _
                                  ByVal p_lngIdCatCorresp As Long, ByRef p_iVirType As Short, ByRef p_strLabelCat As String)
        Dim l_date As Date = New Date
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_strSqlDateTime As String
        Dim l_strRandom As String = Nothing
        Dim l_strPrefix As String = ""
        Dim l_rndId As Random = New Random
        Dim l_strSql As New System.Text.StringBuilder("", 512)
        Dim l_rndNbr As Integer

        Try
            l_date = Date.Now
            ' Formats the time as an ODBC timestamp escape literal with seconds precision. The
            ' same text is written to DATE_TIME_CREAT and later used to find the row again, so it
            ' must be built once and reused.
            l_strSqlDateTime = l_date.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)

            ' The And with Integer.MaxValue clears the sign bit, so the upper bound is never
            ' negative, which Next requires. For example, a hash code of -5 gives a bound of
            ' 2147483643. The result is then between 0 and that bound minus one, or 0 when the
            ' bound is 0.
            l_rndNbr = l_rndId.Next(l_rndId.GetHashCode() And Integer.MaxValue)
            l_strRandom = l_rndNbr.ToString()

            'Get type, labelcat before create batch
            l_strSql.Append("select TYPETRANS,LIBELLE from CAT_TRANS_PAY where IDCAT = ")
            l_strSql.Append(p_lngIdCatCorresp)
            p_oCmd.CommandText = l_strSql.ToString()
            ' Clearing the builder lets each following statement reuse the same buffer.
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            ' When the category is not found, p_iVirType and p_strLabelCat keep whatever the
            ' caller passed in.
            If l_rs.EOF = False Then
                p_iVirType = CShort(l_rs.Fields("TYPETRANS").Value)
                p_strLabelCat = CStr(l_rs.Fields("LIBELLE").Value)
            End If
            'Free Ds 
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            ' TYPETRANS values 1 to 6 choose the IMPTYPE prefix. Any other value leaves it as an
            ' empty string.
            If p_iVirType = 1 Then
                l_strPrefix = "vts"
            ElseIf p_iVirType = 2 Then
                l_strPrefix = "vdom"
            ElseIf p_iVirType = 3 Then
                l_strPrefix = "vint"
            ElseIf p_iVirType = 4 Then
                l_strPrefix = "vcom"
            ElseIf p_iVirType = 5 Then
                l_strPrefix = "chq"
            ElseIf p_iVirType = 6 Then
                l_strPrefix = "prelev"
            End If

            ' The new batch starts with STATUS 6, and the same status is recorded in
            ' STATUS_PAYBATCH further on. User_Name has its quotes doubled so it stays inside its
            ' SQL string literal.
            l_strSql.Append("INSERT INTO PAYBATCH (FILENAME,APP_ORI,APP_DESC,STATUS,RANDOM,REC_DATE,DATE_TIME_CREAT,VUNAME,IMPLEVEL,IMPSOURCE,IMPTYPE,IDFILE)" & _
                            " VALUES ('$GENIDBATCHBYCORRESP$','XBE','',6,")
            l_strSql.Append(l_strRandom)
            l_strSql.Append(",{fn now()},")
            l_strSql.Append(l_strSqlDateTime.ToString())
            l_strSql.Append(",'")
            l_strSql.Append(Replace(User_Name, "'", "''"))
            l_strSql.Append("',0,1,'")
            l_strSql.Append(l_strPrefix)
            l_strSql.Append("',null)")
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' The insert returns no key, so the new row is read back by the random number and
            ' timestamp written just above. If that query returns no row, reading the field raises
            ' an error, which ends in the catch with code 16029.
            l_strSql.Append("select IDBATCH from PAYBATCH where RANDOM = ")
            l_strSql.Append(l_strRandom)
            l_strSql.Append(" AND DATE_TIME_CREAT = ")
            l_strSql.Append(l_strSqlDateTime.ToString())
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            l_rs = p_oCmd.Execute()
            p_lngIdBatch = CLng(l_rs.Fields("IDBATCH").Value)
            'Free Ds
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            ' Records the initial status history of the batch under the same timestamp and user as
            ' the batch row.
            l_strSql.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME)" & _
                            " values (")
            l_strSql.Append(p_lngIdBatch.ToString())
            l_strSql.Append(",6,")
            l_strSql.Append(l_strSqlDateTime.ToString())
            l_strSql.Append(",'")
            l_strSql.Append(Replace(User_Name, "'", "''"))
            l_strSql.Append("','")
            l_strSql.Append(FullUser_Name.Replace("'", "''"))
            l_strSql.Append("')")
            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            l_rndId = Nothing
            l_date = Nothing
            l_strRandom = Nothing
            l_strSql = Nothing

        Catch ex As Exception
            'Free Ds
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            l_rndId = Nothing
            l_date = Nothing
            l_strRandom = Nothing
            l_strSql = Nothing

            ' Only the first report made while WriteStackTrace is False carries the stack trace,
            ' wrapped in an HTML comment. The flag is then set, so later reports send only the
            ' coded message.
            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[16029]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[16029]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Puts the matching correspondence category of order p_strIdTrsVir into p_lngIdCatCorresp, or
    ''' 0 if none matches. For a category that is new to the hashtables, it creates a batch and
    ''' stores its batch ID, type and label under that category key.
    ''' </summary>
    Private Sub m_GetIdCatCorresp(ByRef p_lngIdCatCorresp As Long, _
                                  ByVal p_strIdTrsVir As String, _
                                  ByRef p_oCmd As ADODB.Command, _
                                  ByRef p_hashIdCatCorresp As System.Collections.Hashtable, _
                                  ByRef p_hashLabelCatCorresp As System.Collections.Hashtable, _
                                  ByRef p_hashVirTypeCorresp As System.Collections.Hashtable)
        Dim l_strSql As New System.Text.StringBuilder("", 512)
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_lngIdBatch As Long
        Dim l_iVirType As Short
        Dim l_strLabelCat As String = ""
        Try
            p_lngIdCatCorresp = 0

            ' m_ToSqlId makes sure only a parsed integer, never raw text, is written after
            ' IDTRSVIR =.
            l_strSql.Append(" SELECT ORDERPAYDEF.IDCATCORRESP FROM ORDERPAYDEF,ORDERPAYDATA WHERE ORDERPAYDEF.IDCAT = ORDERPAYDATA.IDCAT AND ORDERPAYDATA.IDTRSVIR = ")
            l_strSql.Append(m_ToSqlId(p_strIdTrsVir))

            ' In each CASE test, a NULL column in ORDERPAYDEF acts as a wildcard. A value in that
            ' column must equal the matching ORDERPAYDATA value, or the definition is rejected.
            l_strSql.Append(" AND CASE WHEN ORDERPAYDEF.APPLICANT IS NULL THEN 1 WHEN ORDERPAYDEF.APPLICANT = ORDERPAYDATA.DONORDRE THEN 1 ELSE 0 END <> 0 ")
            l_strSql.Append(" AND CASE WHEN ORDERPAYDEF.CURRENCY IS NULL THEN 1 WHEN ORDERPAYDEF.CURRENCY = ORDERPAYDATA.CURRENCY_AMOUNT THEN 1 ELSE 0 END <> 0 ")

            ' When Dsn_FiType is 1, the user function is called with the dbo schema prefix.
            ' Otherwise it is called unqualified.
            If Me.Dsn_FiType = 1 Then
                l_strSql.Append(" AND CASE WHEN ORDERPAYDEF.BKPAYEE IS NULL THEN 1 WHEN ORDERPAYDEF.BKPAYEE = dbo.getBenefData(ORDERPAYDATA.PAYE, ORDERPAYDATA.PAYEUR, 28, 0, 0) THEN 1 ELSE 0 END <> 0 ")
            Else
                l_strSql.Append(" AND CASE WHEN ORDERPAYDEF.BKPAYEE IS NULL THEN 1 WHEN ORDERPAYDEF.BKPAYEE = getBenefData(ORDERPAYDATA.PAYE, ORDERPAYDATA.PAYEUR, 28, 0, 0) THEN 1 ELSE 0 END <> 0 ")
            End If

            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            ' Only the first returned row is used when several definitions match.
            If l_rs.EOF = False Then
                p_lngIdCatCorresp = CLng(l_rs.Fields("IDCATCORRESP").Value)
                ' Checking Contains first prevents a second batch for a category already seen. It
                ' also avoids the error that Hashtable.Add raises on a duplicate key.
                If p_hashIdCatCorresp.Contains(p_lngIdCatCorresp) = False Then
                    m_CreateOpBatchId(p_oCmd, l_lngIdBatch, p_lngIdCatCorresp, l_iVirType, l_strLabelCat)
                    p_hashIdCatCorresp.Add(p_lngIdCatCorresp, l_lngIdBatch)
                    p_hashVirTypeCorresp.Add(p_lngIdCatCorresp, l_iVirType)
                    p_hashLabelCatCorresp.Add(p_lngIdCatCorresp, l_strLabelCat)
                End If
            End If

            'Free Ds
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            l_strSql = Nothing
            l_strLabelCat = Nothing
        Catch ex As Exception
            'Free Ds
            l_strSql = Nothing
            l_strLabelCat = Nothing
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[16028]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[16028]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the beneficiary named p_strPaye for the current entity. If one exists, its first
    ''' row is copied into BENEF_TMP with IDTRSVIR added in front of its columns.
    ''' </summary>
    Private Sub m_insertBenef(ByVal p_oCmd As ADODB.Command, _
                              ByVal p_strIdTrsVir As String, _
                              ByVal p_strPaye As String)
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_strSql As New System.Text.StringBuilder("", 512)
        Dim l_strValue As String
        Dim l_colKey As New System.Collections.Hashtable(128)
        Dim l_colFields As New System.Collections.Hashtable(128)
        Dim l_Enumerator As System.Collections.IDictionaryEnumerator = Nothing
        Dim l_strFieldsName As New System.Text.StringBuilder("", 4096)
        Dim l_strFieldsValue As New System.Text.StringBuilder("", 4096)

        Try
            l_strSql.Append("SELECT * FROM BENEF WHERE VPNAME = '")
            l_strSql.Append(Replace(Entity_Name, "'", "''"))
            l_strSql.Append("'")
            ' The N prefix makes the payee name a Unicode literal, and its quotes are doubled.
            l_strSql.Append(" AND BENEF_NAME = N'")
            l_strSql.Append(p_strPaye.Replace("'", "''"))
            l_strSql.Append("'")

            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            If Not l_rs.EOF Then
                ' SetDataToHash fills l_colKey with column values and l_colFields with the
                ' per-column text that FormatValue takes as its second argument.
                MyBase.SetDataToHash(l_colKey, l_colFields, l_rs, 1)
                l_Enumerator = l_colKey.GetEnumerator()
                ' Names and values are appended within the same pass over the enumerator, so the
                ' n-th value always lines up with the n-th column name, whatever order the
                ' Hashtable yields.
                While l_Enumerator.MoveNext()
                    l_strValue = ""
                    If (l_strFieldsName.Length = 0) Then
                        l_strFieldsName.Append(l_Enumerator.Key.ToString())
                    Else
                        l_strFieldsName.Append(",")
                        l_strFieldsName.Append(l_Enumerator.Key.ToString())
                    End If

                    l_strValue = l_Enumerator.Value.ToString()

                    ' FormatValue rewrites l_strValue in place into the SQL literal form that the
                    ' second argument calls for.
                    MyBase.FormatValue(l_strValue, l_colFields.Item(l_Enumerator.Key.ToString()).ToString())

                    If l_strFieldsValue.Length = 0 Then
                        l_strFieldsValue.Append(l_strValue.ToString())
                    Else
                        l_strFieldsValue.Append(",")
                        l_strFieldsValue.Append(l_strValue.ToString())
                    End If
                End While

                l_strSql.Append(" INSERT INTO BENEF_TMP (IDTRSVIR,")
                l_strSql.Append(l_strFieldsName.ToString())
                l_strSql.Append(") VALUES (")
                l_strSql.Append(m_ToSqlId(p_strIdTrsVir))
                l_strSql.Append(",")
                l_strSql.Append(l_strFieldsValue)
                l_strSql.Append(")")
                p_oCmd.CommandText = l_strSql.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            'Free Ds
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            l_strFieldsName = Nothing
            l_strFieldsValue = Nothing
            l_colKey = Nothing
            l_colFields = Nothing
            l_strSql = Nothing

        Catch ex As Exception
            'Free Ds
            l_strFieldsName = Nothing
            l_strFieldsValue = Nothing
            l_colKey = Nothing
            l_colFields = Nothing
            l_strSql = Nothing
            FreeDbContext(l_rs, Nothing, Nothing, 0)

            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[16030]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[16030]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies the invoice lines of order p_strIdTrsOp into FACT_VIRCOM_TMP, re-keyed to
    ''' p_strIdTrsVir. It then writes their REFINTERNE values, joined by "/", into
    ''' VIR_TMP.INVOICEDETAIL.
    ''' </summary>
    Private Sub m_insertFact(ByVal p_oCmd As ADODB.Command, _
                              ByVal p_strIdTrsVir As String, _
                              ByVal p_strIdTrsOp As String)
        ' The builder holds the joined REFINTERNE list, which is kept below 140 characters by the
        ' check further on.
        Dim l_rs As ADODB.Recordset = Nothing
        Dim l_strSql As New System.Text.StringBuilder("", 512)
        Dim l_strValue As String
        Dim l_colKey As New System.Collections.Hashtable(128)
        Dim l_colFields As New System.Collections.Hashtable(128)
        Dim l_Enumerator As System.Collections.IDictionaryEnumerator = Nothing
        Dim l_strFieldsName As New System.Text.StringBuilder("", 4096)
        Dim l_strFieldsValue As New System.Text.StringBuilder("", 4096)
        Dim l_iCompteur As Integer
        Dim l_sbInvoiceDetail As New System.Text.StringBuilder("", 140)

        Try

            l_strSql.Append("SELECT * FROM ORDERPAYFACT WHERE IDTRSVIR = ")
            l_strSql.Append(m_ToSqlId(p_strIdTrsOp))

            p_oCmd.CommandText = l_strSql.ToString()
            l_strSql.Remove(0, l_strSql.Length)

            l_rs = p_oCmd.Execute()

            ' The counter both numbers the rows for SetDataToHash and marks the first row, which
            ' is the only one that builds the column list.
            l_iCompteur = 1
            While (Not l_rs.EOF)
                MyBase.SetDataToHash(l_colKey, l_colFields, l_rs, l_iCompteur)
                l_Enumerator = l_colKey.GetEnumerator()
                While l_Enumerator.MoveNext()
                    l_strValue = ""
                    ' The column list is built once and reused for every row's INSERT, while the
                    ' values are rebuilt for each row.
                    If (l_iCompteur = 1) Then
                        If l_strFieldsName.Length = 0 Then
                            l_strFieldsName.Append(l_Enumerator.Key.ToString())
                        Else
                            l_strFieldsName.Append(",")
                            l_strFieldsName.Append(l_Enumerator.Key.ToString())
                        End If
                    End If

                    ' These three columns are replaced rather than copied: IDTRSVIR with the
                    ' target order ID, VPNAME with the current entity and VUNAME with the current
                    ' user.
                    If String.Compare(l_Enumerator.Key.ToString(), "IDTRSVIR") = 0 Then
                        l_strValue = m_ToSqlId(p_strIdTrsVir)

                        MyBase.FormatValue(l_strValue, l_colFields.Item(l_Enumerator.Key.ToString()).ToString())

                    ElseIf String.Compare(l_Enumerator.Key.ToString(), "VPNAME") = 0 Then
                        l_strValue = Entity_Name
                        MyBase.FormatValue(l_strValue, l_colFields.Item(l_Enumerator.Key.ToString()).ToString())
                    ElseIf String.Compare(l_Enumerator.Key.ToString(), "VUNAME") = 0 Then
                        l_strValue = User_Name
                        MyBase.FormatValue(l_strValue, l_colFields.Item(l_Enumerator.Key.ToString()).ToString())
                    Else
                        l_strValue = l_Enumerator.Value.ToString()
                        MyBase.FormatValue(l_strValue, l_colFields.Item(l_Enumerator.Key.ToString()).ToString())

                    End If

                    If l_strFieldsValue.Length = 0 Then
                        l_strFieldsValue.Append(l_strValue.ToString())
                    Else
                        l_strFieldsValue.Append(",")
                        l_strFieldsValue.Append(l_strValue.ToString())
                    End If

                End While

                ' The first reference is taken without a length check. Each later one is appended
                ' only if it fits together with its "/" separator. For example, at length 130 a
                ' reference of length 8 gives 139 and is added, but one of length 9 gives 140 and
                ' is skipped. A shorter reference that comes later can still fit.
                If l_sbInvoiceDetail.Length = 0 Then
                    l_sbInvoiceDetail.Append(l_colKey.Item("REFINTERNE"))
                Else
                    If (l_sbInvoiceDetail.Length + l_colKey.Item("REFINTERNE").ToString.Length + 1) < 140 Then
                        l_sbInvoiceDetail.Append("/")
                        l_sbInvoiceDetail.Append(l_colKey.Item("REFINTERNE"))
                    End If

                End If

                l_strSql.Append(" INSERT INTO FACT_VIRCOM_TMP (")
                l_strSql.Append(l_strFieldsName.ToString())
                l_strSql.Append(") VALUES (")
                l_strSql.Append(l_strFieldsValue)
                l_strSql.Append(")")
                p_oCmd.CommandText = l_strSql.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                l_strSql.Remove(0, l_strSql.Length)
                ' Only the values are cleared here, because the column names are kept for the next
                ' row.
                l_strFieldsValue.Remove(0, l_strFieldsValue.Length)

                l_rs.MoveNext()
                l_iCompteur += 1

            End While

            'Updating INVOICE DETAIL
            If (l_iCompteur > 1) Then
                l_strSql.Append(" UPDATE VIR_TMP SET INVOICEDETAIL = N'")
                l_strSql.Append(l_sbInvoiceDetail.ToString().Replace("'", "''"))
                l_strSql.Append("' WHERE IDTRSVIR = ")
                l_strSql.Append(m_ToSqlId(p_strIdTrsVir))
                p_oCmd.CommandText = l_strSql.ToString()
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If

            l_strFieldsName = Nothing
            l_strFieldsValue = Nothing
            l_colKey = Nothing
            l_colFields = Nothing
            l_strSql = Nothing


            'Free Ds
            FreeDbContext(l_rs, Nothing, Nothing, 0)

        Catch ex As Exception
            'Free Ds
            l_strFieldsName = Nothing
            l_strFieldsValue = Nothing
            l_colKey = Nothing
            l_colFields = Nothing
            l_strSql = Nothing
            FreeDbContext(l_rs, Nothing, Nothing, 0)


            If WriteStackTrace = False Then
                WriteStackTrace = True
                RaiseComException("[16031]" + ex.Message + "<!--" + ex.StackTrace + "-->")
            Else
                RaiseComException("[16031]" + ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Parses the ID as a Long using invariant culture and writes it back out. Surrounding spaces,
    ''' leading zeros and a plus sign are dropped, so " +0042 " becomes "42". Text that is not an
    ''' integer throws FormatException, and a value outside the Long range throws OverflowException.
    ''' </summary>
    Private Function m_ToSqlId(ByVal p_strId As String) As String
        Return Long.Parse(p_strId, System.Globalization.NumberStyles.Integer, _
                          System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

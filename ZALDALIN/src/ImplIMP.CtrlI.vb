' Resolves a transaction-category label to its category ID and routes control checks by transfer
' type. m_CtrlI picks a per-type check from a type string, and m_TestCatSerie does the category
' lookup. The lookup first tries a cache keyed on type, entity and label, then falls back to a SQL
' query run through the caller's ADODB command. A hit replaces the ByRef label with the ID and is
' cached. Exceptions raised during dispatch resurface as COM exceptions tagged [1006].
Imports ADODB
Imports System.Math
Imports SevenZip

Partial Public Class ImplIMP
    Inherits BASE

    Private Function m_TestCatSerie(ByVal p_iVirType As Short, ByVal p_strLevel As String, ByRef p_oCmd As ADODB.Command, ByRef p_strValue As String) As Boolean
        Dim l_strExpression As New System.Text.StringBuilder("", 128)
        Dim rs As ADODB.Recordset = Nothing

        ' The cache key joins type, entity name and label with no separator, e.g. type 7, entity
        ' "ABC" and label "Rent" give "7ABCRent".
        l_strExpression.Append(p_iVirType)
        l_strExpression.Append(Entity_Name)
        l_strExpression.Append(p_strValue)
        ' Level "RM" uses m_HashRmCat and every other level uses m_HashTrnCat; the store step
        ' further down makes the same choice, so both must stay in step.
        If String.Compare(p_strLevel, "RM") = 0 Then
            If m_HashRmCat.ContainsKey(l_strExpression.ToString) Then
                p_strValue = m_HashRmCat.Item(l_strExpression.ToString).ToString
                ' On a cache hit p_strValue already holds the cached ID and no query runs.
                l_strExpression = Nothing
                Return True
            End If
        Else
            If m_HashTrnCat.ContainsKey(l_strExpression.ToString) Then
                p_strValue = m_HashTrnCat.Item(l_strExpression.ToString).ToString
                l_strExpression = Nothing
                Return True
            End If
        End If

        Dim CatSQLW As New System.Text.StringBuilder("", 512)
        Dim mbl_bSuccess As Boolean = False
        Dim l_oAccessoImpl As ImplORDERPAY = Nothing
        ' Three query shapes. "RM" level filters by entity, the user's linked companies and
        ' excludes auto-accept categories. Other levels with type 7 go through the approval
        ' tables. All remaining cases query DTSPAYCAT_TRANS_PAY by type, entity and label.
        If String.Compare(p_strLevel, "RM") = 0 Then
            'CR 0003754 begin

            CatSQLW.Append("select CAT_TRANS_PAY.IDCAT from CAT_TRANS_PAY where VPNAME =  '")
            ' Single quotes are doubled because every value is concatenated directly into SQL
            ' string literals.
            CatSQLW.Append(Entity_Name.Replace("'", "''"))
            CatSQLW.Append("' AND TYPETRANS=")
            CatSQLW.Append(p_iVirType.ToString)
            'CR 0004013 ADD LINK OF COMPANY
            CatSQLW.Append(" AND VPNAME IN (SELECT VPNAME FROM UTILS WHERE VUNAME = '")
            CatSQLW.Append(User_Name.ToString.Replace("'", "''"))
            CatSQLW.Append("') AND CAT_TRANS_PAY.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
            CatSQLW.Append(User_Name.ToString.Replace("'", "''"))
            'CR 15005648 Increase length of label
            CatSQLW.Append("') AND LIBELLE = N'")
            CatSQLW.Append(p_strValue.Replace("'", "''").ToString & "'")
        ElseIf p_iVirType = 7 Then
            ' This instance is only needed to derive the CP entity name passed to
            ' GetCatTransPayClauseForOp.
            l_oAccessoImpl = New ImplORDERPAY

            CatSQLW.Append("SELECT CAT_TRANS_PAY.IDCAT FROM AP,AP_CAT,CAT_TRANS_PAY WHERE " & _
            "AP.APLEVEL = 0 AND AP.STATUS = 1 AND AP.APTYPE = 0 AND AP.IDAP = AP_CAT.IDAP " & _
            "AND CAT_TRANS_PAY.IDCAT = AP_CAT.IDCAT AND CAT_TRANS_PAY.TYPETRANS = AP.DATATYPE AND ")

            CatSQLW.Append(MyBase.GetCatTransPayClauseForOp("7", _
            "CAT_TRANS_PAY", _
            Me.CP_Type, _
            l_oAccessoImpl.ImplCPEntityName(Entity_Name, p_oCmd), _
            Entity_Name))

            CatSQLW.Append(" AND CAT_TRANS_PAY.TYPETRANS=" & "7")
            'CR 0015880 reject the affectation of autoaccept categories (only for virement scheme)
            CatSQLW.Append(" AND CAT_TRANS_PAY.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
            CatSQLW.Append(User_Name.ToString.Replace("'", "''"))
            'CR 15005648 Increase length of label
            CatSQLW.Append("') AND CAT_TRANS_PAY.LIBELLE = N'" & p_strValue.Replace("'", "''").ToString & "'")
            'end CR 000375

            l_oAccessoImpl = Nothing
        Else
            'CR 15005648 Increase length of label
            CatSQLW.Append("SELECT DTSPAYCAT_TRANS_PAY.IDCAT FROM DTSPAYCAT_TRANS_PAY WHERE DTSPAYCAT_TRANS_PAY.TYPETRANS = " & p_iVirType.ToString & " AND DTSPAYCAT_TRANS_PAY.VPNAME = N'" & Entity_Name.Replace("'", "''") & "' AND DTSPAYCAT_TRANS_PAY.LIBELLE = N'" & p_strValue.Replace("'", "''").ToString & "'")
        End If
        ' The caller's command is reused, so any CommandText it held is overwritten.
        p_oCmd.CommandText = CatSQLW.ToString
        rs = p_oCmd.Execute
        ' With no row, p_strValue keeps the original label and the function returns False.
        If rs.EOF Then
            If Debug Then Console.WriteLine("Transaction category : [{0}]", p_strValue)
        Else
            ' Only the first row's IDCAT is used.
            p_strValue = rs.Fields.Item("IDCAT").Value

            If Not p_strValue Is Nothing Then
                mbl_bSuccess = True

                'CR 0014911
                If String.Compare(p_strLevel, "RM") = 0 Then
                    ' The key was absent at the lookup above, so Add does not meet a duplicate
                    ' here.
                    m_HashRmCat.Add(l_strExpression.ToString, p_strValue)
                Else
                    m_HashTrnCat.Add(l_strExpression.ToString, p_strValue)
                End If
            End If
        End If

        'Dispose objects
        FreeDbContext(rs, Nothing, Nothing, 0)

        CatSQLW = Nothing
        l_strExpression = Nothing

        Return mbl_bSuccess
    End Function

    Private Function m_CtrlI(ByVal p_strXmlPath As String, ByRef p_strValue As String, ByRef p_oCmd As ADODB.Command, ByVal p_strVirType As String, ByVal p_strLevel As String) As Boolean
        Try
            ' String.Compare is case-sensitive, so "VTS" matches no branch and yields False.
            If String.Compare(p_strVirType, "vts") = 0 Then
                Return m_CtrlI_vts(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "vdom") = 0 Then
                Return m_CtrlI_vdom(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "vint") = 0 Then
                Return m_CtrlI_vint(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "vcom") = 0 Then
                Return m_CtrlI_vcom(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                Return m_CtrlI_chq(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "prelev") = 0 Then
                Return m_CtrlI_prelev(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            ElseIf String.Compare(p_strVirType, "benef") = 0 Then
                ' The "benef" check takes no level argument, unlike the other branches.
                Return m_CtrlI_beneffromvirimp(p_strXmlPath, p_strValue, p_oCmd)
            ElseIf String.Compare(p_strVirType, "op") = 0 Then
                Return m_CtrlI_op(p_strXmlPath, p_strValue, p_oCmd, p_strLevel)
            Else
                'Not supported
                Return False
            End If

        Catch e As System.Exception
            ' Only the first exception carries its stack trace, wrapped in HTML comment markers;
            ' setting WriteStackTrace limits later ones to the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[1006]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[1006]" & e.Message)
            End If
        End Try
    End Function

End Class

Imports System.Xml
Imports System.Text

Public Class ImplHISTORY
    Inherits BASE

    ''' <summary>
    ''' Permet de liste les remises à partir de l'historique
    ''' </summary>
    Public Function ImplLstHstRm(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String

        ' Returns a pagination header followed by an <lsthstrm> block with one <row> per distinct
        ' submission of the given VIR type for the current entity. p_strSqlWhere must already hold
        ' a WHERE clause with at least one condition, because " AND ..." is appended straight
        ' after it. p_strType and p_strIdRemise-like inputs go through CLng, so a non-numeric
        ' value throws and ends in the catch below.
        Dim l_objCN As New ADODB.Connection
        Dim l_objCMD As New ADODB.Command
        Dim l_objSQLSTR As New System.Text.StringBuilder("", 4096)
        Dim l_objSQLSTRGETCOUNT As New System.Text.StringBuilder("", 1024)
        Dim l_objSQLSTRGETLIST As New System.Text.StringBuilder("", 1024)
        Dim l_objRS As ADODB.Recordset = Nothing
        Dim l_objTranslatedRS As Array
        Dim i As Integer
        Dim l_strDATE As String
        Dim l_bIsAuProceed As Boolean
        Dim l_bIsAuPaginate As Boolean
        ' Stays 0 until BeginTrans runs; the catch hands it to FreeDbContext, so a failure before
        ' the transaction starts is reported with 0.
        Dim l_btOpenTrans As Integer = 0

        ImplLstHstRm = ""

        Try

            InitCommand(l_objCMD, True)

            ' A client-side cursor is set before Open so the recordset returned later can be
            ' repositioned with Move for paging.
            l_objCN.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            l_objCN.Open(Dsn_Fi, "", "")

            InitConnection(l_objCN)

            l_objCMD.ActiveConnection = l_objCN

            ' OptionViewList fills both Booleans by reference; they decide below whether dirty
            ' reads are allowed and whether an empty page size means "header only".
            OptionViewList("PAYEFR", "3", Entity_Name, l_objCMD, l_bIsAuProceed, l_bIsAuPaginate)

            If l_bIsAuProceed Then
                ' Uncommitted reads are enabled only when OptionViewList allows it and Dsn_FiType
                ' is 1.
                If Dsn_FiType = 1 Then
                    l_objCN.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
                End If
            End If


            ' With pagination on and no page size, only the header is built, from a query that
            ' always counts 0 rows with a page size of 20, and the function returns before any
            ' transaction or list query.
            If l_bIsAuPaginate AndAlso String.IsNullOrEmpty(p_strPageSize) Then
                l_objSQLSTR.Append(GetPagination(p_strCurrentPage, "20", If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), l_objCMD, ""))
                l_objCMD = Nothing
                l_objCN.Close()
                l_objCN = Nothing
                ImplLstHstRm = l_objSQLSTR.ToString()
                Exit Function
            ElseIf String.IsNullOrEmpty(p_strPageSize) Then
                ' Without pagination on, a missing page size simply defaults to 20 rows.
                p_strPageSize = "20"
            End If


            'start trans
            l_btOpenTrans = l_objCN.BeginTrans()

            ' Counts distinct IDREMISE values through a derived table aliased RC; single quotes in
            ' Entity_Name are doubled, so A'B is sent as 'A''B'.
            l_objSQLSTRGETCOUNT.Append(" select count(*) AS NUMELMNT from ( select distinct(VIR.IDREMISE) from REMISE,CAT_TRANS_PAY,CPTE,VIR " & p_strSqlWhere & " AND VIR.VIR_TYPE = " & CLng(p_strType).ToString() & " AND VIR.IDREMISE=REMISE.IDREMISE and REMISE.VPNAME='" & Entity_Name.Replace("'", "''") & "' ) RC")

            ' The eight selected columns are read by position (0 to 7) in the loop below, so their
            ' order must not change; rows come highest IDREMISE first.
            l_objSQLSTRGETLIST.Append(" select distinct VIR.IDBATCH,VIR.IDREMISE,VIR.VIR_TYPE,REMISE.STATUS,REMISE.REC_DATE,REMISE.VUNAME,REMISE.FULLVUNAME,REMISE.LIB_REMISE from REMISE,CAT_TRANS_PAY,CPTE,VIR " & p_strSqlWhere & " AND VIR.VIR_TYPE = " & CLng(p_strType).ToString() & " AND VIR.IDREMISE=REMISE.IDREMISE and REMISE.VPNAME='" & Entity_Name.Replace("'", "''") & "' ORDER BY VIR.IDREMISE DESC")

            ' GetPagination runs the count query, and its output is placed ahead of the row XML in
            ' the same builder.
            l_objSQLSTR.Append(GetPagination(p_strCurrentPage, p_strPageSize, l_objSQLSTRGETCOUNT.ToString, l_objCMD, ""))
            l_objCMD.CommandText = l_objSQLSTRGETLIST.ToString
            l_objSQLSTRGETLIST.Remove(0, l_objSQLSTRGETLIST.Length)

            l_objRS = l_objCMD.Execute()

            ' An empty result yields only the pagination header, with no <lsthstrm> element.
            If Not l_objRS.EOF Then
                If Not String.IsNullOrEmpty(p_strCurrentPage) Then
                    ' Skips earlier pages: page 3 with size 20 moves past 40 rows, and GetRows(20)
                    ' then takes rows 41 to 60, or fewer if the set ends first; page 1 moves 0
                    ' rows.
                    l_objRS.Move(((CInt(p_strCurrentPage) - 1) * CInt(p_strPageSize)))
                    l_objTranslatedRS = l_objRS.GetRows(CInt(p_strPageSize))
                Else
                    l_objTranslatedRS = l_objRS.GetRows(CInt(p_strPageSize))
                End If

                l_objRS.Close()
                l_objRS = Nothing

                l_objSQLSTR.Append("<lsthstrm>")

                ' GetRows returns an array indexed (field, row), so dimension 1 is the row count
                ' and GetValue takes the column first.
                For i = 0 To l_objTranslatedRS.GetLength(1) - 1
                    l_objSQLSTR.Append("<row>")

                    l_objSQLSTR.Append("<idbatch>")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(0, i).ToString())
                    l_objSQLSTR.Append("</idbatch>")

                    l_objSQLSTR.Append("<idremise>")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(1, i).ToString())
                    l_objSQLSTR.Append("</idremise>")

                    l_objSQLSTR.Append("<vir_type>")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(2, i).ToString())
                    l_objSQLSTR.Append("</vir_type>")

                    l_objSQLSTR.Append("<status>")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(3, i).ToString())
                    l_objSQLSTR.Append("</status>")

                    ' A thread locale of 1033 gives month-first dates; every other locale gives
                    ' day-first, for example 03/04/2024 versus 04/03/2024.
                    If GetThreadLocale() = 1033 Then
                        l_strDATE = CDate(l_objTranslatedRS.GetValue(4, i)).ToString("MM/dd/yyyy")
                    Else
                        l_strDATE = CDate(l_objTranslatedRS.GetValue(4, i)).ToString("dd/MM/yyyy")
                    End If

                    l_objSQLSTR.Append("<rec_date>")
                    l_objSQLSTR.Append(l_strDATE)
                    l_objSQLSTR.Append("</rec_date>")

                    l_objSQLSTR.Append("<vuname>")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(5, i).ToString())
                    l_objSQLSTR.Append("</vuname>")

                    ' Free-text fields are wrapped in CDATA so characters such as < or & do not
                    ' break the XML; the other fields are appended as is.
                    l_objSQLSTR.Append("<fullvuname><![CDATA[")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(6, i).ToString())
                    l_objSQLSTR.Append("]]></fullvuname>")

                    l_objSQLSTR.Append("<lib_remise><![CDATA[")
                    l_objSQLSTR.Append(l_objTranslatedRS.GetValue(7, i).ToString())
                    l_objSQLSTR.Append("]]></lib_remise>")

                    l_objSQLSTR.Append("</row>")
                Next i

                l_objSQLSTR.Append("</lsthstrm>")

            Else
                l_objRS = Nothing
            End If

            l_objCMD = Nothing

            ' Only reads were done, so the transaction is ended by rollback rather than commit.
            l_objCN.RollbackTrans()

            l_objCN.Close()
            l_objCN = Nothing
            l_objSQLSTRGETCOUNT = Nothing
            l_objSQLSTRGETLIST = Nothing
            ImplLstHstRm = l_objSQLSTR.ToString

        Catch e As Exception
            l_objSQLSTRGETCOUNT = Nothing
            l_objSQLSTRGETLIST = Nothing
            l_objSQLSTR = Nothing
            FreeDbContext(l_objRS, l_objCMD, l_objCN, l_btOpenTrans)
            ' Only the first failure, while WriteStackTrace is still False, carries the stack
            ' trace inside an XML comment; later failures send the message alone, prefixed
            ' [17000].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17000]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17000]" & e.Message)
            End If
        End Try

    End Function
    ''' <summary>
    ''' Permet de liste les variations de statut d'une opération
    ''' </summary>
    Public Function ImplHstRmStatusList(ByVal p_strType As String, ByVal p_strIdRemise As String) As String
        ' Returns an <srm> block with one <item> per status change of one submission, newest
        ' first, limited to the given VIR type and the current entity name.
        Dim l_objCN As New ADODB.Connection
        Dim l_objCMD As New ADODB.Command
        Dim l_objSQLSTR As New System.Text.StringBuilder("", 4096)
        Dim l_objSQLSTRGET As New System.Text.StringBuilder("", 1024)
        Dim l_objRS As ADODB.Recordset = Nothing
        Dim l_strDATE As String
        Dim l_iStatus As Integer
        Dim l_btOpenTrans As Integer = 0

        ImplHstRmStatusList = ""

        Try

            InitCommand(l_objCMD, True)

            l_objCN.CursorLocation = ADODB.CursorLocationEnum.adUseClient

            ' Unlike the listing method, dirty reads here depend only on Dsn_FiType being 1 and
            ' are set before the connection opens.
            If Dsn_FiType = 1 Then
                l_objCN.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            l_objCN.Open(Dsn_Fi, "", "")

            InitConnection(l_objCN)

            l_objCMD.ActiveConnection = l_objCN

            'start transaction
            l_btOpenTrans = l_objCN.BeginTrans()

            ' The join with VIR can give one row per matching VIR row, so DISTINCT collapses the
            ' repeats of each status entry.
            l_objSQLSTRGET.Append(" select distinct STATUS_REMISE.IDREMISE,STATUS_REMISE.STATUS,STATUS_REMISE.STATUS_DATE,STATUS_REMISE.STATUS_FULLVUNAME,STATUS_REMISE.CAUSE " & _
                " from STATUS_REMISE,VIR where VIR.IDREMISE=STATUS_REMISE.IDREMISE AND STATUS_REMISE.IDREMISE=" & CLng(p_strIdRemise).ToString() & " AND VIR.VIR_TYPE =" & CLng(p_strType).ToString() & " AND " & _
                "VIR.VPNAME ='" & Entity_Name.Replace("'", "''") & "'")

            ' Types 2 and 3 sort on the bare column name; every other type qualifies it with the
            ' table name.
            Select Case Dsn_FiType
                Case 2
                    l_objSQLSTRGET.Append(" order by STATUS_DATE DESC")
                Case 3
                    l_objSQLSTRGET.Append(" order by STATUS_DATE DESC")
                Case Else
                    l_objSQLSTRGET.Append(" order by STATUS_REMISE.STATUS_DATE DESC")
            End Select

            l_objCMD.CommandText = l_objSQLSTRGET.ToString

            l_objRS = l_objCMD.Execute()

            l_objSQLSTR.Append("<srm>")

            ' Fields are read by name here, so the select order does not matter, unlike the
            ' positional reads in ImplLstHstRm.
            While Not l_objRS.EOF
                ' The status is parsed once so it can be range-checked for the cause handling
                ' below.
                l_iStatus = CInt(l_objRS.Fields.Item("STATUS").Value)

                ' The attribute i carries the submission id of the row.
                l_objSQLSTR.Append("<item i=""")
                l_objSQLSTR.Append(l_objRS.Fields.Item("IDREMISE").Value)
                l_objSQLSTR.Append(""">")

                If GetThreadLocale() = 1033 Then
                    l_strDATE = CDate(l_objRS.Fields.Item("STATUS_DATE").Value).ToString("MM/dd/yyyy HH:mm:ss")
                Else
                    l_strDATE = CDate(l_objRS.Fields.Item("STATUS_DATE").Value).ToString("dd/MM/yyyy HH:mm:ss")
                End If

                l_objSQLSTR.Append("<sd>")
                l_objSQLSTR.Append(l_strDATE)
                l_objSQLSTR.Append("</sd>")

                l_objSQLSTR.Append("<s>")
                l_objSQLSTR.Append(l_objRS.Fields.Item("STATUS").Value)
                l_objSQLSTR.Append("</s>")

                l_objSQLSTR.Append("<sf><![CDATA[")
                l_objSQLSTR.Append(l_objRS.Fields.Item("STATUS_FULLVUNAME").Value)
                l_objSQLSTR.Append("]]></sf>")

                ' A null CAUSE still produces an empty <sc> element, so every item has the same
                ' children.
                If l_objRS.Fields.Item("CAUSE").Value IsNot DBNull.Value Then
                    ' For statuses 3001 to 3009 the cause prefix is renamed before TranslateCause:
                    ' "MT011 ..." becomes "SWIFT ..." and "PSR ..." becomes "Xml ...". Only the
                    ' first matching case runs, but Replace changes every occurrence in the text,
                    ' not just the prefix.
                    If l_iStatus >= 3001 AndAlso l_iStatus <= 3009 Then
                        Dim strCause As String = l_objRS.Fields.Item("CAUSE").Value.ToString()
                        Select Case True
                            Case strCause.StartsWith("ACK SWIFT")
                                strCause = strCause.Replace("ACK SWIFT", "SWIFT")
                            Case strCause.StartsWith("MT010")
                                strCause = strCause.Replace("MT010", "SWIFT")
                            Case strCause.StartsWith("MT011")
                                strCause = strCause.Replace("MT011", "SWIFT")
                            Case strCause.StartsWith("MT019")
                                strCause = strCause.Replace("MT019", "SWIFT")
                            Case strCause.StartsWith("CAMT054")
                                strCause = strCause.Replace("CAMT054", "Xml")
                            Case strCause.StartsWith("PSR")
                                strCause = strCause.Replace("PSR", "Xml")
                        End Select

                        l_objSQLSTR.Append("<sc><![CDATA[")
                        l_objSQLSTR.Append(TranslateCause(strCause))
                        l_objSQLSTR.Append("]]></sc>")

                    Else
                        ' Causes of other statuses are copied without translation.
                        l_objSQLSTR.Append("<sc><![CDATA[")
                        l_objSQLSTR.Append(l_objRS.Fields.Item("CAUSE").Value)
                        l_objSQLSTR.Append("]]></sc>")

                    End If

                Else
                    l_objSQLSTR.Append("<sc><![CDATA[")
                    l_objSQLSTR.Append("]]></sc>")
                End If

                l_objSQLSTR.Append("</item>")

                l_objRS.MoveNext()
            End While

            l_objSQLSTR.Append("</srm>")

            l_objRS = Nothing

            l_objCMD = Nothing

            'end transaction
            l_objCN.RollbackTrans()

            l_objCN.Close()

            l_objCN = Nothing

            l_objSQLSTRGET = Nothing

            ImplHstRmStatusList = l_objSQLSTR.ToString

        Catch e As Exception
            l_objSQLSTRGET = Nothing
            l_objSQLSTR = Nothing
            FreeDbContext(l_objRS, l_objCMD, l_objCN, l_btOpenTrans)
            ' As in ImplLstHstRm, only the first failure includes the stack trace; this method's
            ' errors carry the [17001] prefix.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17001]" & e.Message & "<!--" & e.StackTrace & "-->")
            Else
                RaiseComException("[17001]" & e.Message)
            End If
        End Try
    End Function


End Class 'ImplHISTORY

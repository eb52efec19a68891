' Runs the configured transaction-risk controls against the payment rows of one bank file and
' flags the rows that breach them. m_CtrlTrnRisk finds the risk ids linked to the file through its
' processing tasks and reads each risk's type. It then loads that risk's elements in ELTPOS order
' and turns each element, or each group of elements, into an UPDATE on DTSAFBANKFILECP that sets
' AFANOID to 1 and appends a control code to AFANODESC. Every statement goes through the single
' ADODB Command passed in, so parameters must be appended in placeholder order and removed after
' each execution before the next text is set. m_SqlNumber and m_SqlOperator check the values that
' are spliced into the SQL text, and p_blnFindAno is switched on whenever an UPDATE touches at
' least one row.
Imports ADODB

Public Class ImplCTRLPAY
  Inherits BASE

  '++M76980 - renaming risk groups
  'controls for transaction group :
  '0. transaction amount 
  '1. transaction currency
  '2. transaction creditor country
  '3. duplicates
  Private Sub m_CtrlTrnRisk(ByRef p_oCmd As Command, _
                            ByVal p_strFileId As String, _
                            ByRef p_blnFindAno As Boolean)
    ' Receives the RecordsAffected count that ADO writes back through Execute's first ByRef
    ' argument, which is why it is typed Object. A count above zero sets p_blnFindAno, and nothing
    ' in this method sets it back, so the caller's starting value remains when no control flags a
    ' row. The method binds every placeholder purely by append order, so p_oCmd is expected to
    ' arrive with no parameters attached.
    Dim record_no As Object = Nothing
    ' One recordset variable serves every SELECT below, and each result is closed and released
    ' before the shared command runs its next statement.
    Dim rs As Recordset = Nothing
    ' Comma-separated list of numeric risk ids, built below and spliced into an IN clause.
    Dim strRiskId As String = ""

    'find risk ids for file id
    Dim CollRiskId As System.Collections.Generic.Dictionary(Of String, String) = New System.Collections.Generic.Dictionary(Of String, String)(10)
    ' Takes the TVARCHAR value of the task data rows belonging to tasks of type 6, in the
    ' processes executed for this file. Each returned row yields one risk id, and the file id is
    ' bound as the statement's only placeholder.
    p_oCmd.CommandText = "SELECT DTSPAYPROC_TASK_DATA.TVARCHAR AS RISKID " & _
                          "FROM DTSAFPROC_EXEC,DTSPAYPROC_TASK,DTSPAYPROC_TASK_DATA " & _
                          "WHERE DTSAFPROC_EXEC.IDPROC = DTSPAYPROC_TASK.IDPROC " & _
                          "AND DTSPAYPROC_TASK.IDTASK = DTSPAYPROC_TASK_DATA.IDTASK " & _
                          "AND DTSPAYPROC_TASK.TASKTYPE = 6 AND DTSAFPROC_EXEC.FILE_ID = ?"
    ' ADO binds "?" placeholders by position, so this single appended parameter fills the single
    ' placeholder. It is sent as fixed-length character data of size 37.
    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))
    rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)
    ' Removed straight after execution because the same command object is reused with other text.
    ' Otherwise this parameter would stay attached when the next statement runs.
    p_oCmd.Parameters.Delete("FILE_ID")
    While Not rs.EOF
      ' Each value passes through m_SqlNumber before it is spliced into SQL, so a non-numeric task
      ' value is reported through RaiseComException. For example, rows "12" and " 7" build "12,7".
      ' A repeated id just appears twice in the list, which IN tolerates.
      strRiskId = strRiskId & If(strRiskId = "", "", ",") & m_SqlNumber(rs.Fields("RISKID").Value.ToString())
      rs.MoveNext()
    End While
    rs.Close()
    rs = Nothing
    ' Diagnostic trace only and has no effect on the controls.
    If (Me.Debug) Then
      Console.WriteLine("Risk Id list found for file [{0}] : [{1}]", p_strFileId, strRiskId & "")
    End If

    ' With no risk configured, the next statement would end in "IN ()", which is not valid SQL.
    ' The empty case is therefore reported as an error here instead.
    If (strRiskId = "") Then
      RaiseComException("No risk id found for file [" & p_strFileId & "]")
    End If

    'find risk type for each risk id
    p_oCmd.CommandText = "SELECT DTSAFTRNRISK.RISKID,DTSAFTRNRISK.RISKTYPE " & _
                          "FROM DTSAFTRNRISK WHERE DTSAFTRNRISK.RISKID IN (" & strRiskId & ")"
    ' This statement has no placeholder and runs with an empty Parameters collection, which
    ' depends on the FILE_ID parameter having been deleted above.
    rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)

    Dim strRiskType As String
    While Not rs.EOF
      ' Dictionary.Add throws ArgumentException if the same RISKID comes back twice. Both key and
      ' type are kept as text, so the dispatch below compares the strings "0" to "3".
      CollRiskId.Add(rs.Fields("RISKID").Value.ToString(), rs.Fields("RISKTYPE").Value.ToString())
      rs.MoveNext()
    End While
    rs.Close()
    rs = Nothing
    ' Trace of the form "RiskId:12 - Type:0;RiskId:7 - Type:1". It is built only when Debug is on.
    If (Me.Debug) Then
      strRiskType = ""
      For Each riskId As String In CollRiskId.Keys
        strRiskType = strRiskType & If(strRiskType = "", "", ";") & "RiskId:" & riskId & " - Type:" & CollRiskId(riskId)
      Next
      Console.WriteLine("Risk Id Type found for file [{0}] : [{1}]", p_strFileId, strRiskType & "")
    End If

    'control risk id by type
    For Each RiskId As String In CollRiskId.Keys
      '0: transaction amount 
      'In this case, the comparison is done between the amount of a transaction with a comparative <, >, <=, >=, =, != and the configured condition amount 
      If (CollRiskId(RiskId) = "0") Then
        ' Type 0 (amount): every element becomes its own UPDATE, with no grouping. Risk types
        ' other than "0", "1", "2" and "3" match none of the branches and are skipped without an
        ' error.
        Dim CollRisk As List(Of RiskTrnAmount) = New List(Of RiskTrnAmount)

        'search risk pieces
        p_oCmd.CommandText = "SELECT DTSAFTRNRISKELMNT.RISKELMNTID,
                                        D1.TVARCHAR AS AMOUNT,D2.TVARCHAR AS AMOUNTOPERATOR,D3.TVARCHAR AS CREDBANKCOUNTRY, 
                                        D4.TVARCHAR AS CURRENCY,D5.TVARCHAR AS DEBTORACCOUNT,D6.TVARCHAR AS DEBTORBANKBIC,D7.TVARCHAR AS DEBTORNAME
                                        FROM DTSAFTRNRISK,DTSAFTRNRISKELMNT
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D1 ON DTSAFTRNRISKELMNT.RISKELMNTID = D1.RISKELMNTID AND D1.RISKDATANAME = 'AMOUNT'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D2 ON DTSAFTRNRISKELMNT.RISKELMNTID = D2.RISKELMNTID AND D2.RISKDATANAME = 'AMOUNTOPERATOR'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D3 ON DTSAFTRNRISKELMNT.RISKELMNTID = D3.RISKELMNTID AND D3.RISKDATANAME = 'CREDBANKCOUNTRY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D4 ON DTSAFTRNRISKELMNT.RISKELMNTID = D4.RISKELMNTID AND D4.RISKDATANAME = 'CURRENCY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D5 ON DTSAFTRNRISKELMNT.RISKELMNTID = D5.RISKELMNTID AND D5.RISKDATANAME = 'DEBTORACCOUNT'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D6 ON DTSAFTRNRISKELMNT.RISKELMNTID = D6.RISKELMNTID AND D6.RISKDATANAME = 'DEBTORBANKBIC'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D7 ON DTSAFTRNRISKELMNT.RISKELMNTID = D7.RISKELMNTID AND D7.RISKDATANAME = 'DEBTORNAME'
                                        WHERE 
                                        DTSAFTRNRISK.RISKID = " & m_SqlNumber(RiskId) & " AND DTSAFTRNRISK.RISKTYPE = 0
                                        AND DTSAFTRNRISK.RISKID = DTSAFTRNRISKELMNT.RISKID 
                                        ORDER BY DTSAFTRNRISKELMNT.ELTPOS"
        ' Returns one row per element of this risk, sorted by ELTPOS. Each attribute comes from
        ' its own LEFT OUTER JOIN on DTSAFTRNRISKDATA, so a missing attribute yields NULL instead
        ' of dropping the element. The RISKTYPE filter in the text repeats the type already
        ' dispatched on.
        rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)
        While Not rs.EOF
          Dim Risk As RiskTrnAmount = New RiskTrnAmount
          ' DBNull becomes "", so the statement builder can test for empty text. An empty optional
          ' attribute simply adds no filter, but an empty AMOUNT or AMOUNTOPERATOR is rejected
          ' later by m_SqlNumber or m_SqlOperator.
          Risk.AMOUNT = If(rs.Fields("AMOUNT").Value Is DBNull.Value, "", rs.Fields("AMOUNT").Value.ToString())
          Risk.AMOUNTOPERATOR = If(rs.Fields("AMOUNTOPERATOR").Value Is DBNull.Value, "", rs.Fields("AMOUNTOPERATOR").Value.ToString())
          Risk.CREDBANKCOUNTRY = If(rs.Fields("CREDBANKCOUNTRY").Value Is DBNull.Value, "", rs.Fields("CREDBANKCOUNTRY").Value.ToString())
          Risk.CURRENCY = If(rs.Fields("CURRENCY").Value Is DBNull.Value, "", rs.Fields("CURRENCY").Value.ToString())
          Risk.DEBTORACCOUNT = If(rs.Fields("DEBTORACCOUNT").Value Is DBNull.Value, "", rs.Fields("DEBTORACCOUNT").Value.ToString())
          Risk.DEBTORBANKBIC = If(rs.Fields("DEBTORBANKBIC").Value Is DBNull.Value, "", rs.Fields("DEBTORBANKBIC").Value.ToString())
          Risk.DEBTORNAME = If(rs.Fields("DEBTORNAME").Value Is DBNull.Value, "", rs.Fields("DEBTORNAME").Value.ToString())
          CollRisk.Add(Risk)
          rs.MoveNext()
        End While
        ' The recordset is closed before the loop below reuses p_oCmd for UPDATE statements.
        rs.Close()
        rs = Nothing

        'control piece by piece of the risk
        For IndexRiskELMNT As Integer = 0 To CollRisk.Count - 1
          ' Compares CTL_MONTANT with the element's operator and amount, and adds one equality
          ' filter for each non-empty attribute, with embedded quotes doubled. For example,
          ' operator ">=", amount "10000" and currency "EUR" give "CTL_MONTANT >= 10000 AND
          ' CTL_DEVISE = 'EUR' AND FILE_ID = ?". The NOT LIKE guard excludes rows already carrying
          ' 600, so a row matched by several elements gets the code once. The CASE writes '600' on
          ' NULL and otherwise appends ';600'.
          p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'600' ELSE CONCAT(AFANODESC,N';600') END WHERE (AFANODESC NOT LIKE N'%600%' OR AFANODESC IS NULL)
                                          AND DTSAFBANKFILECP.CTL_MONTANT " & m_SqlOperator(CollRisk(IndexRiskELMNT).AMOUNTOPERATOR) & " " & m_SqlNumber(CollRisk(IndexRiskELMNT).AMOUNT) & " 
                                          " & If(CollRisk(IndexRiskELMNT).CURRENCY = "", "", " AND DTSAFBANKFILECP.CTL_DEVISE = '" & CollRisk(IndexRiskELMNT).CURRENCY.Replace("'", "''") & "'") & "   
                                          " & If(CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY = "", "", " AND DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY = '" & CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY.Replace("'", "''") & "'") & "      
                                          " & If(CollRisk(IndexRiskELMNT).DEBTORACCOUNT = "", "", " AND DTSAFBANKFILECP.DEBTOR_ACCOUNT = '" & CollRisk(IndexRiskELMNT).DEBTORACCOUNT.Replace("'", "''") & "'") & "      
                                          " & If(CollRisk(IndexRiskELMNT).DEBTORBANKBIC = "", "", " AND DTSAFBANKFILECP.DEBTOR_BANK_BIC = '" & CollRisk(IndexRiskELMNT).DEBTORBANKBIC.Replace("'", "''") & "'") & "      
                                          " & If(CollRisk(IndexRiskELMNT).DEBTORNAME = "", "", " AND DTSAFBANKFILECP.DEBTOR_NAME = '" & CollRisk(IndexRiskELMNT).DEBTORNAME.Replace("'", "''") & "'") & "      
                                          AND DTSAFBANKFILECP.FILE_ID = ?"
          ' FILE_ID is the last and only placeholder in this text.
          p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

          ' adExecuteNoRecords tells ADO not to build a recordset. The affected-row count still
          ' comes back in record_no.
          p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
          ' Rows excluded by the NOT LIKE guard are not counted. Re-running the control on a file
          ' whose matching rows already carry the code therefore leaves p_blnFindAno unchanged.
          If (CInt(record_no.ToString()) > 0) Then
            p_blnFindAno = True
          End If
          ' Cleared on every pass so the next element's statement starts with no parameters.
          p_oCmd.Parameters.Delete("FILE_ID")
        Next

        '1. transaction currency
        'In this case, the test is performed on the currency of the transaction. 
        'The risk is constituted by a list of potential currencies for transactions that one can choose if he is or not included in the list (then the bank file is in control). 
        'This list of currencies is available specifically by the creditor country, by the debtor account number, bic or debtor name. 
      ElseIf (CollRiskId(RiskId) = "1") Then
        ' Type 1 (currency): elements are grouped by their combination of creditor bank country,
        ' debtor account, debtor bank BIC and debtor name. Each group produces one UPDATE that
        ' tests the transaction currency against the group's currency list.
        Dim CollRisk As List(Of RiskTrnCurrency) = New List(Of RiskTrnCurrency)
        ' Keyed by the same combination key as HashRiskPiece. It holds whether that group's
        ' currency list is treated as the allowed set or the forbidden set.
        Dim HashRiskIncl As System.Collections.Hashtable = New System.Collections.Hashtable(10)
        ' Maps each combination key to its quoted, comma-separated currency list, for example
        ' "'EUR','USD'".
        Dim HashRiskPiece As System.Collections.Hashtable = New System.Collections.Hashtable(10)
        Dim incl As Boolean = False

        'search risk pieces
        p_oCmd.CommandText = "SELECT DTSAFTRNRISKELMNT.RISKELMNTID,
                                        D1.TVARCHAR AS TYPDEF,D3.TVARCHAR AS CREDBANKCOUNTRY, 
                                        D4.TVARCHAR AS CURRENCY,D5.TVARCHAR AS DEBTORACCOUNT,D6.TVARCHAR AS DEBTORBANKBIC,D7.TVARCHAR AS DEBTORNAME
                                        FROM DTSAFTRNRISK,DTSAFTRNRISKELMNT
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D1 ON DTSAFTRNRISKELMNT.RISKELMNTID = D1.RISKELMNTID AND D1.RISKDATANAME = 'TYPDEF'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D3 ON DTSAFTRNRISKELMNT.RISKELMNTID = D3.RISKELMNTID AND D3.RISKDATANAME = 'CREDBANKCOUNTRY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D4 ON DTSAFTRNRISKELMNT.RISKELMNTID = D4.RISKELMNTID AND D4.RISKDATANAME = 'CURRENCY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D5 ON DTSAFTRNRISKELMNT.RISKELMNTID = D5.RISKELMNTID AND D5.RISKDATANAME = 'DEBTORACCOUNT'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D6 ON DTSAFTRNRISKELMNT.RISKELMNTID = D6.RISKELMNTID AND D6.RISKDATANAME = 'DEBTORBANKBIC'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D7 ON DTSAFTRNRISKELMNT.RISKELMNTID = D7.RISKELMNTID AND D7.RISKDATANAME = 'DEBTORNAME'
                                        WHERE 
                                        DTSAFTRNRISK.RISKID = " & m_SqlNumber(RiskId) & " AND DTSAFTRNRISK.RISKTYPE = 1
                                        AND DTSAFTRNRISK.RISKID = DTSAFTRNRISKELMNT.RISKID 
                                        ORDER BY DTSAFTRNRISKELMNT.ELTPOS"
        ' Same element query shape as type 0, but it reads TYPDEF instead of the amount and
        ' operator.
        rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)
        While Not rs.EOF
          Dim Risk As RiskTrnCurrency = New RiskTrnCurrency
          ' A missing TYPDEF becomes "", which the grouping below treats the same as any value
          ' other than "1".
          Risk.TYPDEF = If(rs.Fields("TYPDEF").Value Is DBNull.Value, "", rs.Fields("TYPDEF").Value.ToString())
          Risk.CREDBANKCOUNTRY = If(rs.Fields("CREDBANKCOUNTRY").Value Is DBNull.Value, "", rs.Fields("CREDBANKCOUNTRY").Value.ToString())
          Risk.CURRENCY = If(rs.Fields("CURRENCY").Value Is DBNull.Value, "", rs.Fields("CURRENCY").Value.ToString())
          Risk.DEBTORACCOUNT = If(rs.Fields("DEBTORACCOUNT").Value Is DBNull.Value, "", rs.Fields("DEBTORACCOUNT").Value.ToString())
          Risk.DEBTORBANKBIC = If(rs.Fields("DEBTORBANKBIC").Value Is DBNull.Value, "", rs.Fields("DEBTORBANKBIC").Value.ToString())
          Risk.DEBTORNAME = If(rs.Fields("DEBTORNAME").Value Is DBNull.Value, "", rs.Fields("DEBTORNAME").Value.ToString())
          CollRisk.Add(Risk)
          rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        'control piece by piece of the risk
        For IndexRiskELMNT As Integer = 0 To CollRisk.Count - 1
          ' Empty attributes become "*" and the four parts are joined with "µ", so elements with
          ' the same filter combination share a key. For example, country "FR" with the other
          ' attributes empty gives "FRµ*µ*µ*". Attribute values are assumed not to contain "µ",
          ' and a literal "*" value is read as "no filter".
          Dim riskKey As String = (If(CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY = "", "*", CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY)) & "µ" & (If(CollRisk(IndexRiskELMNT).DEBTORACCOUNT = "", "*", CollRisk(IndexRiskELMNT).DEBTORACCOUNT)) & "µ" & (If(CollRisk(IndexRiskELMNT).DEBTORBANKBIC = "", "*", CollRisk(IndexRiskELMNT).DEBTORBANKBIC)) & "µ" & (If(CollRisk(IndexRiskELMNT).DEBTORNAME = "", "*", CollRisk(IndexRiskELMNT).DEBTORNAME))
          If (HashRiskPiece.ContainsKey(riskKey)) Then
            ' A second element with the same key extends the list. "EUR" followed by "USD" yields
            ' "'EUR','USD'", with quotes inside a currency doubled.
            HashRiskPiece(riskKey) = HashRiskPiece(riskKey).ToString() & ",'" & CollRisk(IndexRiskELMNT).CURRENCY.Replace("'", "''") & "'"
          Else
            HashRiskPiece.Add(riskKey, "'" & CollRisk(IndexRiskELMNT).CURRENCY.Replace("'", "''") & "'")
          End If
          ' TYPDEF "1" means the list is the allowed set. Any other value, including empty, means
          ' the list is the forbidden set.
          If (CollRisk(IndexRiskELMNT).TYPDEF = "1") Then
            incl = True
          Else
            incl = False
          End If
          ' Plain assignment overwrites any earlier flag. When several elements share a key, the
          ' last one in ELTPOS order decides the mode for the whole list.
          HashRiskIncl(riskKey) = incl
        Next

        'control the file by currency list
        Dim hashEnum As IDictionaryEnumerator = HashRiskPiece.GetEnumerator()
        While (hashEnum.MoveNext())
          incl = CBool(HashRiskIncl(hashEnum.Key))
          ' Splits the key back into its four parts, in the order it was built: creditor bank
          ' country, debtor account, debtor bank BIC, debtor name.
          Dim riskAttributes() As String = hashEnum.Key.ToString().Split("µ"c)
          ' With the allowed-set mode, rows whose CTL_DEVISE is NOT IN the list are flagged;
          ' otherwise rows whose currency IS in it are flagged. For example, key "FRµ*µ*µ*" with
          ' list "'EUR'" in allowed mode flags rows with creditor bank country 'FR' and a currency
          ' other than EUR. A "*" part adds no filter.
          p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'601' ELSE CONCAT(AFANODESC,N';601') END WHERE (AFANODESC NOT LIKE N'%601%' OR AFANODESC IS NULL)
                                          AND DTSAFBANKFILECP.CTL_DEVISE " & If(incl, " NOT IN ", " IN ") & " (" & hashEnum.Value.ToString() & ")
                                          " & If(riskAttributes(0) = "*", "", " AND DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY = '" & riskAttributes(0).Replace("'", "''") & "'") & "      
                                          " & If(riskAttributes(1) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_ACCOUNT = '" & riskAttributes(1).Replace("'", "''") & "'") & "      
                                          " & If(riskAttributes(2) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_BANK_BIC = '" & riskAttributes(2).Replace("'", "''") & "'") & "      
                                          " & If(riskAttributes(3) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_NAME = '" & riskAttributes(3).Replace("'", "''") & "'") & "      
                                          AND DTSAFBANKFILECP.FILE_ID = ?"
          p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

          p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
          ' A positive count means at least one row was newly tagged with 601.
          If (CInt(record_no.ToString()) > 0) Then
            p_blnFindAno = True
          End If
          ' Cleared so the next group, or the next risk's SELECT, starts with no parameters.
          p_oCmd.Parameters.Delete("FILE_ID")
        End While

        '2. transaction creditor country
        'In this case, the test is done on the country of residence of the creditor. 
        'The risk is constituted by a list of potential creditor countries, according to which the transaction is in control or not. 
        'This list of countries is available specifically by the debtor account number, bic or debtor name. 
      ElseIf (CollRiskId(RiskId) = "2") Then
        ' Type 2 (creditor country): grouping works as in type 1, but the key holds only debtor
        ' account, debtor bank BIC and debtor name. The list collects creditor bank countries,
        ' since those are the tested value. An element can also ask for the separate same-country
        ' check.
        Dim CollRisk As List(Of RiskTrnCountry) = New List(Of RiskTrnCountry)
        Dim HashRiskIncl As System.Collections.Hashtable = New System.Collections.Hashtable(10)
        Dim HashRiskPiece As System.Collections.Hashtable = New System.Collections.Hashtable(10)
        Dim incl As Boolean = False

        'search risk pieces
        p_oCmd.CommandText = "SELECT DTSAFTRNRISKELMNT.RISKELMNTID,
                                        D1.TVARCHAR AS TYPDEF,D2.TVARCHAR AS SAMECREDCOUNTRY,D3.TVARCHAR AS CREDBANKCOUNTRY, 
                                        D5.TVARCHAR AS DEBTORACCOUNT,D6.TVARCHAR AS DEBTORBANKBIC,D7.TVARCHAR AS DEBTORNAME
                                        FROM DTSAFTRNRISK,DTSAFTRNRISKELMNT
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D1 ON DTSAFTRNRISKELMNT.RISKELMNTID = D1.RISKELMNTID AND D1.RISKDATANAME = 'TYPDEF'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D2 ON DTSAFTRNRISKELMNT.RISKELMNTID = D2.RISKELMNTID AND D2.RISKDATANAME = 'SAMECREDCOUNTRY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D3 ON DTSAFTRNRISKELMNT.RISKELMNTID = D3.RISKELMNTID AND D3.RISKDATANAME = 'CREDBANKCOUNTRY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D5 ON DTSAFTRNRISKELMNT.RISKELMNTID = D5.RISKELMNTID AND D5.RISKDATANAME = 'DEBTORACCOUNT'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D6 ON DTSAFTRNRISKELMNT.RISKELMNTID = D6.RISKELMNTID AND D6.RISKDATANAME = 'DEBTORBANKBIC'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D7 ON DTSAFTRNRISKELMNT.RISKELMNTID = D7.RISKELMNTID AND D7.RISKDATANAME = 'DEBTORNAME'
                                        WHERE 
                                        DTSAFTRNRISK.RISKID = " & m_SqlNumber(RiskId) & " AND DTSAFTRNRISK.RISKTYPE = 2
                                        AND DTSAFTRNRISK.RISKID = DTSAFTRNRISKELMNT.RISKID 
                                        ORDER BY DTSAFTRNRISKELMNT.ELTPOS"
        rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)
        While Not rs.EOF
          Dim Risk As RiskTrnCountry = New RiskTrnCountry
          Risk.TYPDEF = If(rs.Fields("TYPDEF").Value Is DBNull.Value, "", rs.Fields("TYPDEF").Value.ToString())
          ' SAMECREDCOUNTRY is read as text, and only the exact value "1" turns on the
          ' same-country check below.
          Risk.SAMECREDCOUNTRY = If(rs.Fields("SAMECREDCOUNTRY").Value Is DBNull.Value, "", rs.Fields("SAMECREDCOUNTRY").Value.ToString())
          Risk.CREDBANKCOUNTRY = If(rs.Fields("CREDBANKCOUNTRY").Value Is DBNull.Value, "", rs.Fields("CREDBANKCOUNTRY").Value.ToString())
          Risk.DEBTORACCOUNT = If(rs.Fields("DEBTORACCOUNT").Value Is DBNull.Value, "", rs.Fields("DEBTORACCOUNT").Value.ToString())
          Risk.DEBTORBANKBIC = If(rs.Fields("DEBTORBANKBIC").Value Is DBNull.Value, "", rs.Fields("DEBTORBANKBIC").Value.ToString())
          Risk.DEBTORNAME = If(rs.Fields("DEBTORNAME").Value Is DBNull.Value, "", rs.Fields("DEBTORNAME").Value.ToString())
          CollRisk.Add(Risk)
          rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        'control piece by piece of the risk
        For IndexRiskELMNT As Integer = 0 To CollRisk.Count - 1
          'manage : SAMECREDCOUNTRY
          If (CollRisk(IndexRiskELMNT).SAMECREDCOUNTRY = "1") Then
            ' Independent of the element's country list, this flags with 603 each row whose
            ' creditor country and creditor bank country are both filled in and differ. It runs
            ' once per element that has the flag. Thanks to the NOT LIKE guard, repeated runs add
            ' nothing to rows already tagged.
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'603' ELSE CONCAT(AFANODESC,N';603') END WHERE (AFANODESC NOT LIKE N'%603%' OR AFANODESC IS NULL) AND (DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY IS NOT NULL AND DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY != '') AND (DTSAFBANKFILECP.CREDITOR_COUNTRY IS NOT NULL AND DTSAFBANKFILECP.CREDITOR_COUNTRY != '') AND DTSAFBANKFILECP.CREDITOR_COUNTRY != DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY AND DTSAFBANKFILECP.FILE_ID = ?"
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

            p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
            ' A positive count means at least one row was newly tagged with 603.
            If (CInt(record_no.ToString()) > 0) Then
              p_blnFindAno = True
            End If
            ' Removed before the grouping below, which builds statements with their own FILE_ID
            ' parameter.
            p_oCmd.Parameters.Delete("FILE_ID")
          End If

          ' Three-part key with no creditor country. For example, elements that hold only a
          ' country and no debtor filters all fall into the key "*µ*µ*" and share one list.
          Dim riskKey As String = (If(CollRisk(IndexRiskELMNT).DEBTORACCOUNT = "", "*", CollRisk(IndexRiskELMNT).DEBTORACCOUNT)) & "µ" & (If(CollRisk(IndexRiskELMNT).DEBTORBANKBIC = "", "*", CollRisk(IndexRiskELMNT).DEBTORBANKBIC)) & "µ" & (If(CollRisk(IndexRiskELMNT).DEBTORNAME = "", "*", CollRisk(IndexRiskELMNT).DEBTORNAME))
          If (HashRiskPiece.ContainsKey(riskKey)) Then
            ' Collects the countries for this key, for example "'DE','IT'", with embedded quotes
            ' doubled.
            HashRiskPiece(riskKey) = HashRiskPiece(riskKey).ToString() & ",'" & CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY.Replace("'", "''") & "'"
          Else
            HashRiskPiece.Add(riskKey, "'" & CollRisk(IndexRiskELMNT).CREDBANKCOUNTRY.Replace("'", "''") & "'")
          End If
          If (CollRisk(IndexRiskELMNT).TYPDEF = "1") Then
            incl = True
          Else
            incl = False
          End If
          ' As in type 1, the last element in ELTPOS order with this key decides whether the list
          ' is the allowed set or the forbidden set.
          HashRiskIncl(riskKey) = incl
        Next

        'control the file by creditor bank country list
        Dim hashEnum As IDictionaryEnumerator = HashRiskPiece.GetEnumerator()
        While (hashEnum.MoveNext())
          ' Three parts, in key order: debtor account, debtor bank BIC, debtor name.
          Dim riskAttributes() As String = hashEnum.Key.ToString().Split("µ"c)
          incl = CBool(HashRiskIncl(hashEnum.Key))
          ' Tags rows with 602. In the allowed mode, rows whose CREDITOR_BANK_COUNTRY is NOT IN
          ' the list are flagged; otherwise rows whose country is in it are flagged. Debtor
          ' filters apply only for parts that are not "*".
          p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'602' ELSE CONCAT(AFANODESC,N';602') END WHERE (AFANODESC NOT LIKE N'%602%' OR AFANODESC IS NULL)
                                          AND DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY " & If(incl, " NOT IN ", " IN ") & " (" & hashEnum.Value.ToString() & ")   
                                          " & If(riskAttributes(0) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_ACCOUNT = '" & riskAttributes(0).Replace("'", "''") & "'") & "      
                                          " & If(riskAttributes(1) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_BANK_BIC = '" & riskAttributes(1).Replace("'", "''") & "'") & "      
                                          " & If(riskAttributes(2) = "*", "", " AND DTSAFBANKFILECP.DEBTOR_NAME = '" & riskAttributes(2).Replace("'", "''") & "'") & "      
                                          AND DTSAFBANKFILECP.FILE_ID = ?"
          p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

          p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
          If (CInt(record_no.ToString()) > 0) Then
            p_blnFindAno = True
          End If
          ' Cleared so the next group or risk starts with an empty Parameters collection.
          p_oCmd.Parameters.Delete("FILE_ID")
        End While

        '3. duplicates
        'In this case, the test is done on the similarity of 0 to 4 criteria and this control is also conditioned on the existence of another file 
        'with exactly similar criteria if the case is processed. 
        'Criteria similarity tests are the similarity in terms of compliance: currency + amount, creditor account number, account number debit, creditor name and execution date 
        '(except in case of urgency) and the file similarity condition (subsequent to similarity or prior in relation to the conditioned processing date if the condition is 
        'reported on authorized duplicates)
      ElseIf (CollRiskId(RiskId) = "3") Then
        ' Type 3 (duplicates): elements are not grouped. Each one produces a single UPDATE chosen
        ' by its SEARCHHORIZON, and a horizon value not listed below issues no statement.
        Dim CollRisk As List(Of RiskTrnDuplicate) = New List(Of RiskTrnDuplicate)

        'search risk pieces
        p_oCmd.CommandText = "SELECT DTSAFTRNRISKELMNT.RISKELMNTID,
                                        D1.TVARCHAR AS SAMEAMOUNTCURRENCY,D2.TVARCHAR AS SAMECPTCRED,D3.TVARCHAR AS SAMECPTDEB, 
                                        D4.TVARCHAR AS SAMECREDITOR,D5.TVARCHAR AS SAMEEXECDATE,D6.TVARCHAR AS SEARCHHORIZON,D7.TVARCHAR AS HORIZONPERIODTYPE,
                                        D8.TVARCHAR AS HORIZONPERIODNB,D9.TVARCHAR AS AUTHORIZEDUPLICATES,D10.TVARCHAR AS AUTHORIZEDUPLICATESNB,D11.TVARCHAR AS AUTHORIZEDUPLICATESPERIOD
                                        FROM DTSAFTRNRISK,DTSAFTRNRISKELMNT
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D1 ON DTSAFTRNRISKELMNT.RISKELMNTID = D1.RISKELMNTID AND D1.RISKDATANAME = 'SAMEAMOUNTCURRENCY'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D2 ON DTSAFTRNRISKELMNT.RISKELMNTID = D2.RISKELMNTID AND D2.RISKDATANAME = 'SAMECPTCRED'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D3 ON DTSAFTRNRISKELMNT.RISKELMNTID = D3.RISKELMNTID AND D3.RISKDATANAME = 'SAMECPTDEB'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D4 ON DTSAFTRNRISKELMNT.RISKELMNTID = D4.RISKELMNTID AND D4.RISKDATANAME = 'SAMECREDITOR'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D5 ON DTSAFTRNRISKELMNT.RISKELMNTID = D5.RISKELMNTID AND D5.RISKDATANAME = 'SAMEEXECDATE'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D6 ON DTSAFTRNRISKELMNT.RISKELMNTID = D6.RISKELMNTID AND D6.RISKDATANAME = 'SEARCHHORIZON'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D7 ON DTSAFTRNRISKELMNT.RISKELMNTID = D7.RISKELMNTID AND D7.RISKDATANAME = 'HORIZONPERIODTYPE'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D8 ON DTSAFTRNRISKELMNT.RISKELMNTID = D8.RISKELMNTID AND D8.RISKDATANAME = 'HORIZONPERIODNB'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D9 ON DTSAFTRNRISKELMNT.RISKELMNTID = D9.RISKELMNTID AND D9.RISKDATANAME = 'AUTHORIZEDUPLICATES'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D10 ON DTSAFTRNRISKELMNT.RISKELMNTID = D10.RISKELMNTID AND D10.RISKDATANAME = 'AUTHORIZEDUPLICATESNB'
                                        LEFT OUTER JOIN DTSAFTRNRISKDATA D11 ON DTSAFTRNRISKELMNT.RISKELMNTID = D11.RISKELMNTID AND D11.RISKDATANAME = 'AUTHORIZEDUPLICATESPERIOD'
                                        WHERE 
                                        DTSAFTRNRISK.RISKID = " & m_SqlNumber(RiskId) & " AND DTSAFTRNRISK.RISKTYPE = 3
                                        AND DTSAFTRNRISK.RISKID = DTSAFTRNRISKELMNT.RISKID 
                                        ORDER BY DTSAFTRNRISKELMNT.ELTPOS"
        rs = p_oCmd.Execute(, , CommandTypeEnum.adCmdUnspecified)
        While Not rs.EOF
          Dim Risk As RiskTrnDuplicate = New RiskTrnDuplicate
          ' Similarity flags default to "0" when absent, and "0" means the criterion is not
          ' compared at all. The horizon and authorization fields default to "", which matches
          ' none of the cases tested below.
          Risk.SAMEAMOUNTCURRENCY = If(rs.Fields("SAMEAMOUNTCURRENCY").Value Is DBNull.Value, "0", rs.Fields("SAMEAMOUNTCURRENCY").Value.ToString())
          Risk.SAMECPTCRED = If(rs.Fields("SAMECPTCRED").Value Is DBNull.Value, "0", rs.Fields("SAMECPTCRED").Value.ToString())
          Risk.SAMECPTDEB = If(rs.Fields("SAMECPTDEB").Value Is DBNull.Value, "0", rs.Fields("SAMECPTDEB").Value.ToString())
          Risk.SAMECREDITOR = If(rs.Fields("SAMECREDITOR").Value Is DBNull.Value, "0", rs.Fields("SAMECREDITOR").Value.ToString())
          Risk.SAMEEXECDATE = If(rs.Fields("SAMEEXECDATE").Value Is DBNull.Value, "0", rs.Fields("SAMEEXECDATE").Value.ToString())
          Risk.SEARCHHORIZON = If(rs.Fields("SEARCHHORIZON").Value Is DBNull.Value, "", rs.Fields("SEARCHHORIZON").Value.ToString())
          Risk.HORIZONPERIODTYPE = If(rs.Fields("HORIZONPERIODTYPE").Value Is DBNull.Value, "", rs.Fields("HORIZONPERIODTYPE").Value.ToString())
          Risk.HORIZONPERIODNB = If(rs.Fields("HORIZONPERIODNB").Value Is DBNull.Value, "", rs.Fields("HORIZONPERIODNB").Value.ToString())
          Risk.AUTHORIZEDUPLICATES = If(rs.Fields("AUTHORIZEDUPLICATES").Value Is DBNull.Value, "", rs.Fields("AUTHORIZEDUPLICATES").Value.ToString())
          Risk.AUTHORIZEDUPLICATESNB = If(rs.Fields("AUTHORIZEDUPLICATESNB").Value Is DBNull.Value, "", rs.Fields("AUTHORIZEDUPLICATESNB").Value.ToString())
          Risk.AUTHORIZEDUPLICATESPERIOD = If(rs.Fields("AUTHORIZEDUPLICATESPERIOD").Value Is DBNull.Value, "", rs.Fields("AUTHORIZEDUPLICATESPERIOD").Value.ToString())
          CollRisk.Add(Risk)
          rs.MoveNext()
        End While
        rs.Close()
        rs = Nothing

        'control piece by piece of the risk
        For IndexRiskELMNT As Integer = 0 To CollRisk.Count - 1
          ' Threshold that COUNT(*) must exceed, spliced into the SQL as text. With the default
          ' "1", in the same-remit and same-file cases the row matches itself when its compared
          ' columns are not NULL. A row is therefore flagged only when at least one other row
          ' matches.
          Dim nbDuplicate As String = "1"

          ' curDate and minDate bound the execution-date window (minDate, curDate], which is used
          ' only when duplicates are authorized. Any period value not listed below leaves minDate
          ' equal to curDate.
          Dim curDate As Date = Date.Now()
          Dim minDate As Date = curDate
          If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1") Then
            ' The configured count passes through m_SqlNumber, so an empty or non-numeric value is
            ' reported as an error. For example, "3" flags a row only when more than three rows
            ' match it inside the window.
            nbDuplicate = m_SqlNumber(CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESNB)

            If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "LAST7DAYS") Then
              minDate = minDate.AddDays(-7)
            ElseIf (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "LAST30DAYS") Then
              minDate = minDate.AddDays(-30)
            ElseIf (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "LAST12MONTHS") Then
              minDate = minDate.AddMonths(-12)
            ElseIf (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "THISWEEK") Then
              ' DayOfWeek counts Sunday as 0. On a Wednesday (3) the window starts 3 days back, on
              ' Sunday. On a Sunday it goes back a full 7 days to the previous Sunday instead of
              ' 0.
              minDate = minDate.AddDays(-1 * If(minDate.DayOfWeek = DayOfWeek.Sunday, 7, CInt(minDate.DayOfWeek)))
            ElseIf (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "THISMONTH") Then
              ' On the 15th, subtracting 15 days lands on the last day of the previous month, so
              ' the window covers the current month.
              minDate = minDate.AddDays(-1 * minDate.Day)
            ElseIf (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATESPERIOD = "THISYEAR") Then
              ' With DayOfYear 40, going back 40 days lands on 31 December of the previous year.
              minDate = minDate.AddDays(-1 * minDate.DayOfYear)
            End If
          End If

          'same remit 
          If (CollRisk(IndexRiskELMNT).SEARCHHORIZON = "SAMEREMIT") Then
            ' Same remit: CP1 is limited to rows of the same file with the same HPNUM. Each
            ' criterion set to "1" adds an equality between the outer row and CP1. With authorized
            ' duplicates, CP1's execution date must also fall inside the window. Outer rows whose
            ' count exceeds nbDuplicate get 604.
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'604' ELSE CONCAT(AFANODESC,N';604') END WHERE 
                                              (
                                                SELECT COUNT(*) FROM DTSAFBANKFILECP CP1 WHERE DTSAFBANKFILECP.FILE_ID = CP1.FILE_ID AND DTSAFBANKFILECP.HPNUM = CP1.HPNUM
                                                " & If(CollRisk(IndexRiskELMNT).SAMEAMOUNTCURRENCY = "0", "", " AND DTSAFBANKFILECP.CTL_MONTANT = CP1.CTL_MONTANT AND DTSAFBANKFILECP.CTL_DEVISE = CP1.CTL_DEVISE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTCRED = "0", "", " AND DTSAFBANKFILECP.CTL_CPTCREDIT = CP1.CTL_CPTCREDIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTDEB = "0", "", " AND DTSAFBANKFILECP.CTL_CPTDEBIT = CP1.CTL_CPTDEBIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECREDITOR = "0", "", " AND DTSAFBANKFILECP.CREDITOR_NAME = CP1.CREDITOR_NAME") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMEEXECDATE = "0", "", " AND DTSAFBANKFILECP.CTL_EXEC_DATE = CP1.CTL_EXEC_DATE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1", " AND CP1.CTL_EXEC_DATE > ? AND CP1.CTL_EXEC_DATE <= ?", "") & "
                                              ) > " & nbDuplicate & "
                                              AND DTSAFBANKFILECP.FILE_ID = ?"
            ' The two date parameters are appended before FILE_ID because their placeholders come
            ' first in the text. Binding is positional, so this order must follow the text
            ' exactly.
            If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1") Then
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , minDate))
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , curDate))
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

            ' Executes with two or three parameters, depending on whether the date window was
            ' added to the text.
            p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
            If (CInt(record_no.ToString()) > 0) Then
              p_blnFindAno = True
            End If
            ' Deletes every parameter by index, from the last to the first. Working backwards
            ' keeps the remaining indexes valid while the collection shrinks.
            For paramIndex As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
              p_oCmd.Parameters.Delete(paramIndex)
            Next

            'same fille 
          ElseIf (CollRisk(IndexRiskELMNT).SEARCHHORIZON = "SAMEFILE") Then
            ' Same file: identical to the same-remit case but without the HPNUM equality, so
            ' candidates come from the whole file.
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'604' ELSE CONCAT(AFANODESC,N';604') END WHERE 
                                              (
                                                SELECT COUNT(*) FROM DTSAFBANKFILECP CP1 WHERE DTSAFBANKFILECP.FILE_ID = CP1.FILE_ID 
                                                " & If(CollRisk(IndexRiskELMNT).SAMEAMOUNTCURRENCY = "0", "", " AND DTSAFBANKFILECP.CTL_MONTANT = CP1.CTL_MONTANT AND DTSAFBANKFILECP.CTL_DEVISE = CP1.CTL_DEVISE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTCRED = "0", "", " AND DTSAFBANKFILECP.CTL_CPTCREDIT = CP1.CTL_CPTCREDIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTDEB = "0", "", " AND DTSAFBANKFILECP.CTL_CPTDEBIT = CP1.CTL_CPTDEBIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECREDITOR = "0", "", " AND DTSAFBANKFILECP.CREDITOR_NAME = CP1.CREDITOR_NAME") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMEEXECDATE = "0", "", " AND DTSAFBANKFILECP.CTL_EXEC_DATE = CP1.CTL_EXEC_DATE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1", " AND CP1.CTL_EXEC_DATE > ? AND CP1.CTL_EXEC_DATE <= ?", "") & "
                                              ) > " & nbDuplicate & "
                                              AND DTSAFBANKFILECP.FILE_ID = ?"
            If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1") Then
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , minDate))
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , curDate))
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

            p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
            If (CInt(record_no.ToString()) > 0) Then
              p_blnFindAno = True
            End If
            For paramIndex As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
              p_oCmd.Parameters.Delete(paramIndex)
            Next

            'same history available  
          ElseIf (CollRisk(IndexRiskELMNT).SEARCHHORIZON = "HISTOAVAIL") Then
            ' Whole history: CP1 is not tied to any file. The only extra condition, the outer
            ' FILE_ID being non-NULL, holds for every row selected by FILE_ID = ?, so the count
            ' covers matching rows of every file in the table, this one included.
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'604' ELSE CONCAT(AFANODESC,N';604') END WHERE 
                                              (
                                                SELECT COUNT(*) FROM DTSAFBANKFILECP CP1 WHERE DTSAFBANKFILECP.FILE_ID IS NOT NULL 
                                                " & If(CollRisk(IndexRiskELMNT).SAMEAMOUNTCURRENCY = "0", "", " AND DTSAFBANKFILECP.CTL_MONTANT = CP1.CTL_MONTANT AND DTSAFBANKFILECP.CTL_DEVISE = CP1.CTL_DEVISE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTCRED = "0", "", " AND DTSAFBANKFILECP.CTL_CPTCREDIT = CP1.CTL_CPTCREDIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTDEB = "0", "", " AND DTSAFBANKFILECP.CTL_CPTDEBIT = CP1.CTL_CPTDEBIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECREDITOR = "0", "", " AND DTSAFBANKFILECP.CREDITOR_NAME = CP1.CREDITOR_NAME") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMEEXECDATE = "0", "", " AND DTSAFBANKFILECP.CTL_EXEC_DATE = CP1.CTL_EXEC_DATE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1", " AND CP1.CTL_EXEC_DATE > ? AND CP1.CTL_EXEC_DATE <= ?", "") & "
                                              ) > " & nbDuplicate & "
                                              AND DTSAFBANKFILECP.FILE_ID = ?"
            If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1") Then
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , minDate))
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , curDate))
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

            p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
            If (CInt(record_no.ToString()) > 0) Then
              p_blnFindAno = True
            End If
            For paramIndex As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
              p_oCmd.Parameters.Delete(paramIndex)
            Next

            ' same history defined 
          ElseIf (CollRisk(IndexRiskELMNT).SEARCHHORIZON = "HISTODEFINED") Then
            ' Horizon length in days. DAY uses the configured number directly, and any other
            ' period type leaves it at 0. CInt raises InvalidCastException when HORIZONPERIODNB is
            ' empty or not numeric.
            Dim nbInterval As Integer = 0
            If (CollRisk(IndexRiskELMNT).HORIZONPERIODTYPE = "DAY") Then
              nbInterval = CInt(CollRisk(IndexRiskELMNT).HORIZONPERIODNB)
            ElseIf (CollRisk(IndexRiskELMNT).HORIZONPERIODTYPE = "MONTH") Then
              Dim dtcur As Date = Date.Now()
              Dim dtstart As Date = dtcur
              ' For example, on 15 March with "2", the start is 15 January and the interval is 59
              ' days in a non-leap year. The same time of day on both dates keeps TotalDays a
              ' whole number.
              dtstart = dtstart.AddMonths(-1 * CInt(CollRisk(IndexRiskELMNT).HORIZONPERIODNB))
              nbInterval = CInt(dtcur.Subtract(dtstart).TotalDays)
            ElseIf (CollRisk(IndexRiskELMNT).HORIZONPERIODTYPE = "YEAR") Then
              Dim dtcur As Date = Date.Now()
              Dim dtstart As Date = dtcur
              ' Going back one year gives 365 or 366 days, depending on whether a 29 February lies
              ' in between.
              dtstart = dtstart.AddYears(-1 * CInt(CollRisk(IndexRiskELMNT).HORIZONPERIODNB))
              nbInterval = CInt(dtcur.Subtract(dtstart).TotalDays)
            End If

            ' Joins CP1 to DTSAFBANKFILE to get each candidate's file creation date. Only rows
            ' from files whose DATECREA is later than the ODBC escape now() minus nbInterval are
            ' counted. The other criteria and the optional date window work as in the cases above.
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILECP SET AFANOID = 1, AFANODESC = CASE WHEN AFANODESC IS NULL THEN N'604' ELSE CONCAT(AFANODESC,N';604') END WHERE 
                                              (
                                                SELECT COUNT(*) FROM DTSAFBANKFILECP CP1,DTSAFBANKFILE WHERE DTSAFBANKFILE.FILE_ID = CP1.FILE_ID 
                                                " & If(CollRisk(IndexRiskELMNT).SAMEAMOUNTCURRENCY = "0", "", " AND DTSAFBANKFILECP.CTL_MONTANT = CP1.CTL_MONTANT AND DTSAFBANKFILECP.CTL_DEVISE = CP1.CTL_DEVISE") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTCRED = "0", "", " AND DTSAFBANKFILECP.CTL_CPTCREDIT = CP1.CTL_CPTCREDIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECPTDEB = "0", "", " AND DTSAFBANKFILECP.CTL_CPTDEBIT = CP1.CTL_CPTDEBIT") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMECREDITOR = "0", "", " AND DTSAFBANKFILECP.CREDITOR_NAME = CP1.CREDITOR_NAME") & "      
                                                " & If(CollRisk(IndexRiskELMNT).SAMEEXECDATE = "0", "", " AND DTSAFBANKFILECP.CTL_EXEC_DATE = CP1.CTL_EXEC_DATE") & " 
                                                " & If(CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1", " AND CP1.CTL_EXEC_DATE > ? AND CP1.CTL_EXEC_DATE <= ?", "") & "
                                                AND DTSAFBANKFILE.DATECREA > {fn now()} - " & nbInterval.ToString() & "   
                                              ) > " & nbDuplicate & "
                                              AND DTSAFBANKFILECP.FILE_ID = ?"
            If (CollRisk(IndexRiskELMNT).AUTHORIZEDUPLICATES = "1") Then
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , minDate))
              p_oCmd.Parameters.Append(p_oCmd.CreateParameter("CTL_EXEC_DATE", DataTypeEnum.adDBDate, ParameterDirectionEnum.adParamInput, , curDate))
            End If
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 37, p_strFileId))

            ' Parameter order is the same as above: the optional window dates first, then FILE_ID.
            p_oCmd.Execute(record_no, , ExecuteOptionEnum.adExecuteNoRecords)
            If (CInt(record_no.ToString()) > 0) Then
              p_blnFindAno = True
            End If
            For paramIndex As Integer = p_oCmd.Parameters.Count - 1 To 0 Step -1
              p_oCmd.Parameters.Delete(paramIndex)
            Next

          End If
        Next
      End If

    Next

  End Sub

  ''' <summary>
  ''' Parses the text as a Decimal under the invariant culture with NumberStyles.Float, which allows
  ''' surrounding spaces, a sign, a decimal point and an exponent but no thousands separator. It
  ''' then prints the number back, so the text placed in SQL is plain digits with "." as separator.
  ''' For example, " 2500.50 " returns "2500.50", while "" or "1,000" is reported as invalid.
  ''' </summary>
  Private Function m_SqlNumber(ByVal p_strValue As String) As String
    Dim decValue As Decimal
    Dim strResult As String = ""
    If (Decimal.TryParse(p_strValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, decValue)) Then
      strResult = decValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
    Else
      RaiseComException("Invalid numeric value [" & p_strValue & "]")
    End If
    Return strResult
  End Function

  ''' <summary>
  ''' Accepts only the listed comparison operators, after trimming. For example, " &gt;= " returns
  ''' "&gt;=", and both "!=" and "&lt;&gt;" pass. Anything else, including an empty string, is
  ''' reported through RaiseComException. Callers pass "" instead of Nothing because the readers
  ''' above map DBNull to "".
  ''' </summary>
  Private Function m_SqlOperator(ByVal p_strOperator As String) As String
    Dim strOperator As String = p_strOperator.Trim()
    Select Case strOperator
      Case "<", ">", "<=", ">=", "=", "!=", "<>"
        Return strOperator
    End Select
    RaiseComException("Invalid amount operator [" & p_strOperator & "]")
    Return ""
  End Function

End Class

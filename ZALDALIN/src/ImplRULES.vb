' Answers rule and workflow questions for the current entity and user by running parameterized
' ADODB queries against the database named by Dsn_Fi. The questions are whether lines or recurring
' transfers exist, which transfer type codes the user's functions cover, what a transaction
' reference matches, and how many workflow actions are inactive. Most methods open their own
' client-cursor connection, build SQL in a StringBuilder, bind values to ? markers in the order
' the markers appear in the text, and release every object before returning. ImplCheckTrnRef
' instead reuses the connection its caller passes and leaves it open. Failures are reported
' through RaiseComException with a numeric code prefix, and only the first failure on an instance
' also carries the stack trace.
Option Explicit On

Imports System
Imports System.IO
Imports System.IO.Compression
Imports System.Diagnostics
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Linq
Imports System.Xml.Serialization
Imports DTSCOMMONPAY
Imports ADODB


#Region "MANAGEFILE ACTIONS"

''' <summary>
''' Each query method follows the same sequence: InitCommand, open the connection with a client-side
''' cursor, InitConnection, bind parameters, execute, read the recordset, then release the objects.
''' On error, FreeDbContext releases whatever had been created before the failure is reported.
''' </summary>
Public Class ImplRULES
    Inherits BASE
    ''' <summary>
    ''' Controls files before manual sending : DEBUG
    ''' </summary>
    ''' <param name="p_strVirType">Type of lines to control (1~SCT, 133~SCT INST). * represents all types</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ImplExistSeries(ByVal p_strVirType As String) As Boolean
        Dim strRqt As New System.Text.StringBuilder("", 1024)

        Dim bRet As Boolean = False
        Dim objConnection As New Connection
        Dim objCommand As New Command
        Dim objRs As Recordset = Nothing

        ' Assigning the function name sets the value returned if execution reaches End Function
        ' without a Return, which can only happen on the Catch path when RaiseComException comes
        ' back.
        ImplExistSeries = False

        Try

            InitCommand(objCommand, True)
            objConnection.CursorLocation = CursorLocationEnum.adUseClient
            objConnection.Open(Dsn_Fi)
            InitConnection(objConnection)

            objCommand.ActiveConnection = objConnection

            strRqt.Append("SELECT COUNT(*) NUMELMNT FROM AP WHERE VPNAME=?")
            ' VPNAME is bound first because its ? comes first in the text, and ADODB matches these
            ' markers by position, not by parameter name. Entity_Name limits the count to the
            ' current entity.
            objCommand.Parameters.Append(objCommand.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))

            ' Any value other than exactly "*" adds a DATATYPE filter. For example, "1" counts
            ' only the entity's AP rows whose DATATYPE is 1, while "*" counts all of them.
            If String.Compare(p_strVirType, "*") <> 0 Then
                'CONSIDERED AS SCT & SCT INST FOR THE MOMENT
                strRqt.Append(" AND DATATYPE = ?")
                objCommand.Parameters.Append(objCommand.CreateParameter("DATATYPE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strVirType))
            End If

            'LAUNCH RQT
            objCommand.CommandText = strRqt.ToString()
            objRs = objCommand.Execute()

            ' COUNT(*) without GROUP BY returns one row, so EOF is only a guard. The result is
            ' True only when that count is above zero.
            If objRs.EOF = False Then
                If CLng(objRs.Fields("NUMELMNT").Value) > 0 Then
                    bRet = True
                End If
            End If

            'FREE CONNECTION
            objRs.Close()
            objRs = Nothing
            objCommand = Nothing
            objConnection.Close()
            objConnection = Nothing
            Return bRet

        Catch ex As Exception
            ' FreeDbContext receives the objects in whatever state the failure left them,
            ' including a recordset that is still Nothing when Execute itself failed.
            FreeDbContext(objRs, objCommand, objConnection, 0)

            ' WriteStackTrace is an instance flag. The first reported failure embeds the stack
            ' trace inside HTML comment markers after the message, and every later failure on the
            ' same instance sends only the coded message.
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                RaiseComException("[19000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[19000]" & ex.Message)
            End If
        Finally
            strRqt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets VirType associated to functions
    ''' </summary>
    ''' <returns>String of VirTypes (with a comma as separator) or empty if no VirTypes are found</returns>
    ''' <remarks>It is important to keep order of returned VirTypes in order to associate them to Titles ands labels in HMA-IHM.</remarks>
    Public Function ImplGetVirTypeByFunc(ByVal p_strFunc As String) As String
        Dim strRqt As New System.Text.StringBuilder("", 1024)
        ' Collects the comma-separated result. It stays empty until the first row is read, and the
        ' loop uses that to decide whether to write a comma first.
        Dim curVirTypes As New System.Text.StringBuilder("", 64)

        Dim objConnection As New Connection
        Dim objCommand As New Command
        Dim objRs As Recordset = Nothing

        ImplGetVirTypeByFunc = ""

        Try

            InitCommand(objCommand, True)
            objConnection.CursorLocation = CursorLocationEnum.adUseClient
            objConnection.Open(Dsn_Fi)
            InitConnection(objConnection)

            objCommand.ActiveConnection = objConnection

            ' DISTINCT applies to the computed VIRTYPE, so several functions that map to the same
            ' code yield that code only once.
            strRqt.Append("select distinct ")

            ' The WHEN tests run top to bottom and the first match wins. SAISOPFR and REPOPTFR
            ' both contain OP and would otherwise become '7', so they are mapped to NULL first. A
            ' name containing both VDOM and OP, for example, becomes '2'.
            strRqt.Append(" CASE ")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE 'SAISOPFR' OR FNTRSW.FNNAME LIKE 'REPOPTFR' THEN NULL")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%CPCP%' THEN '1'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%VDOM%' THEN '2'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%VINT%' THEN '3'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%VCOM%' THEN '4'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%CHQ%' THEN '5'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%PREL%' THEN '6'")
            strRqt.Append(" WHEN FNTRSW.FNNAME LIKE '%OP%' OR FNTRSW.FNNAME LIKE '%ORPAY%' THEN '7'")
            strRqt.Append(" ELSE NULL")
            strRqt.Append(" END AS VIRTYPE ")

            ' Joining to GRPFN lets the filter below keep only functions whose group has VXNAMEWEB
            ' PAYEFR.
            strRqt.Append(" FROM FNTRSW, GRPFN")
            strRqt.Append(" WHERE ")
            strRqt.Append(" FNTRSW.IDGRPFN = GRPFN.IDGRPFN")

            'IF NECESSARY PEFORM PARAMETERS ON FUNCTIONS
            If (Not String.IsNullOrEmpty(p_strFunc)) Then
                strRqt.Append(" AND FNTRSW.FNNAME in (")
                Dim iFunc As Integer = 0
                ' Each comma-separated item becomes its own bound parameter. Surrounding single
                ' quotes are stripped and doubled quotes collapsed, so 'SAISOPFR', VDOMX,'A''B'
                ' binds SAISOPFR, VDOMX and A'B as FNNAME0, FNNAME1 and FNNAME2. Splitting happens
                ' before unquoting, so a comma inside quotes still splits the item, and an empty
                ' item is bound as an empty name.
                For Each strFunc As String In p_strFunc.Split(","c)
                    Dim strFuncName As String = strFunc.Trim()
                    ' Requiring a length of at least 2 keeps a lone quote character from counting
                    ' as both the opening and the closing quote, which would make Substring fail.
                    If strFuncName.Length >= 2 AndAlso strFuncName.StartsWith("'") AndAlso strFuncName.EndsWith("'") Then
                        strFuncName = strFuncName.Substring(1, strFuncName.Length - 2).Replace("''", "'")
                    End If
                    ' iFunc serves both as the separator test and as the suffix that keeps each
                    ' parameter name unique.
                    If iFunc > 0 Then
                        strRqt.Append(",")
                    End If
                    strRqt.Append("?")
                    objCommand.Parameters.Append(objCommand.CreateParameter("FNNAME" & iFunc.ToString(), DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, strFuncName))
                    iFunc += 1
                Next
                strRqt.Append(")")
            End If

            strRqt.Append(" AND GRPFN.VXNAMEWEB = 'PAYEFR'")
            ' The subquery keeps only functions granted to the current user in the current entity
            ' through PAYEFR profile links. Its two parameters are appended after the function
            ' names because their markers come later in the text.
            strRqt.Append(" AND FNTRSW.FNNAME IN (SELECT FNNAME FROM PRF,PRF_FN,PRU WHERE VPNAME = ?")
            objCommand.Parameters.Append(objCommand.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))
            strRqt.Append(" AND PRU.VUNAME = ?")
            objCommand.Parameters.Append(objCommand.CreateParameter("VUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, User_Name))
            strRqt.Append(" AND PRF.IDPRF = PRU.IDPRF AND PRF.IDPRF = PRF_FN.IDPRF AND PRF_FN.VXNAME = 'PAYEFR')")

            ' This OR list repeats the CASE patterns, so names that match none of them never reach
            ' the result. SAISOPFR and REPOPTFR still pass the '%OP%' test and produce a NULL
            ' VIRTYPE row.
            strRqt.Append(" AND (")
            strRqt.Append(" FNTRSW.FNNAME LIKE '%CPCP%' OR FNTRSW.FNNAME LIKE '%VDOM%'")
            strRqt.Append(" OR FNTRSW.FNNAME LIKE '%VINT%' OR FNTRSW.FNNAME LIKE '%VCOM%'")
            strRqt.Append(" OR FNTRSW.FNNAME LIKE '%CHQ%' OR FNTRSW.FNNAME LIKE '%PREL%'")
            strRqt.Append(" OR FNTRSW.FNNAME LIKE '%OP%' OR FNTRSW.FNNAME LIKE '%ORPAY%'")
            strRqt.Append(" ) ORDER BY VIRTYPE ASC")

            'LAUNCH RQT
            objCommand.CommandText = strRqt.ToString()
            objRs = objCommand.Execute()

            ' Rows arrive sorted by VIRTYPE and the caller relies on that order, for example
            ' "1,2,7". A NULL VIRTYPE is appended as DBNull, whose text is empty, so the list can
            ' contain an empty item.
            While objRs.EOF = False
                If curVirTypes.Length = 0 Then
                    curVirTypes.Append(objRs.Fields("VIRTYPE").Value)
                Else
                    curVirTypes.Append(",")
                    curVirTypes.Append(objRs.Fields("VIRTYPE").Value)
                End If

                objRs.MoveNext()
            End While

            'FREE CONNECTION
            objRs.Close()
            objRs = Nothing
            objCommand = Nothing
            objConnection.Close()
            objConnection = Nothing
            Return curVirTypes.ToString()

        Catch ex As Exception
            FreeDbContext(objRs, objCommand, objConnection, 0)

            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                RaiseComException("[19001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[19001]" & ex.Message)
            End If
        Finally
            strRqt = Nothing
            curVirTypes = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controls files before planning : File on R register
    ''' </summary>
    ''' <param name="p_strVirType">Type of lines to control (1~SCT, 133~SCT INST). * represents all types</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ImplExistRecur(ByVal p_strVirType As String) As Boolean
        Dim strRqt As New System.Text.StringBuilder("", 1024)

        Dim bRet As Boolean = False
        Dim objConnection As New Connection
        Dim objCommand As New Command
        Dim objRs As Recordset = Nothing

        ImplExistRecur = False

        Try

            InitCommand(objCommand, True)
            objConnection.CursorLocation = CursorLocationEnum.adUseClient
            objConnection.Open(Dsn_Fi)
            InitConnection(objConnection)

            objCommand.ActiveConnection = objConnection

            ' Same sequence as ImplExistSeries, but it counts recurring transfers in VIR_RECCUR,
            ' filters on VIR_TYPE and reports failures with code 19002.
            strRqt.Append("SELECT COUNT(*) NUMELMNT FROM VIR_RECCUR WHERE VPNAME=?")
            objCommand.Parameters.Append(objCommand.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))

            ' "*" counts every recurring transfer of the entity. Any other value, such as "133",
            ' must match VIR_TYPE exactly.
            If String.Compare(p_strVirType, "*") <> 0 Then
                'CONSIDERED AS SCT & SCT INST FOR THE MOMENT
                strRqt.Append(" AND VIR_TYPE = ?")
                objCommand.Parameters.Append(objCommand.CreateParameter("VIR_TYPE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strVirType))
            End If

            'LAUNCH RQT
            objCommand.CommandText = strRqt.ToString()
            objRs = objCommand.Execute()

            If objRs.EOF = False Then
                If CLng(objRs.Fields("NUMELMNT").Value) > 0 Then
                    bRet = True
                End If
            End If

            'FREE CONNECTION
            objRs.Close()
            objRs = Nothing
            objCommand = Nothing
            objConnection.Close()
            objConnection = Nothing
            Return bRet

        Catch ex As Exception
            FreeDbContext(objRs, objCommand, objConnection, 0)

            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                RaiseComException("[19002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[19002]" & ex.Message)
            End If
        Finally
            strRqt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Controls TransactionReference in a payment file for queries
    ''' </summary>
    ''' <param name="p_strTrnRef">Reference of the transaction</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function ImplCheckTrnRef(ByVal p_strTrnRef As String, ByRef p_oConn As Connection) As String
        ' Holds the JSON text returned to the caller. It is filled on both the found and the
        ' not-found paths.
        Dim oSelect As New StringBuilder("", 1024)
        Dim oCommand As New Command
        Dim oRS As Recordset = Nothing
        ' Used only to obtain the IBAN key for a beneficiary RIB.
        Dim oAccount As New SERVEROBRLib.Account

        ' variables to build the SERVIBAN
        Dim strIbanKey As String = ""
        Dim strBankCountry As String = ""
        Dim strBICCode As String = ""
        Dim strBICCode1 As String = ""
        Dim strBankAcct As String = ""

        Try
            'EXECUTE COMMAND
            oCommand.ActiveConnection = p_oConn
            ' Each beneficiary column comes from DTSPAYBENEF_TMP when the transfer has
            ' IS_PAYE_TIERS_OCC = 1 or STATUS 8, and otherwise from the DTSPAYBENEF row matched by
            ' payee name. The outer joins keep a transfer even when an account, agency or
            ' beneficiary is missing, so every field read below is checked for DBNull. One
            ' reference can match several transfers, hence the list.
            oCommand.CommandText = "SELECT IDJOB,VIR_TYPE,ACCTFROMAG.CODEPAYS AS ACCTFROMAG_CODEPAYS,ACCTFROM.IBAN_KEY AS ACCTFROM_IBAN_KEY,ACCTFROM.COMPTE AS ACCTFROM_COMPTE,
                                    ACCTTOAG.CODEPAYS AS ACCTTOAG_CODEPAYS,ACCTTO.IBAN_KEY AS ACCTTO_IBAN_KEY,ACCTTO.COMPTE AS ACCTTO_COMPTE,
                                    AMOUNT,CURRENCY_AMOUNT,
                                    CASE WHEN DTSPAYVIR.IS_PAYE_TIERS_OCC=1 OR DTSPAYVIR.STATUS=8 THEN DTSPAYBENEF_TMP.BENEF_RIB ELSE DTSPAYBENEF.BENEF_RIB END AS BENEF_RIB,
                                    CASE WHEN DTSPAYVIR.IS_PAYE_TIERS_OCC=1 OR DTSPAYVIR.STATUS=8 THEN DTSPAYBENEF_TMP.BENEF_BANK_COUNTRY ELSE DTSPAYBENEF.BENEF_BANK_COUNTRY END AS BENEF_BANK_COUNTRY,
                                    CASE WHEN DTSPAYVIR.IS_PAYE_TIERS_OCC=1 OR DTSPAYVIR.STATUS=8 THEN DTSPAYBENEF_TMP.BENEF_BIC_CODE1 ELSE DTSPAYBENEF.BENEF_BIC_CODE1 END AS BENEF_BIC_CODE1,
                                    CASE WHEN DTSPAYVIR.IS_PAYE_TIERS_OCC=1 OR DTSPAYVIR.STATUS=8 THEN DTSPAYBENEF_TMP.BENEF_BIC_CODE ELSE DTSPAYBENEF.BENEF_BIC_CODE END AS BENEF_BIC_CODE,
                                    OP_DATE FROM DTSPAYVIR 
                                    LEFT OUTER JOIN DTSPAYCPTE ACCTFROM ON ACCTFROM.COMPTE = DTSPAYVIR.ACCT_FROM
                                    LEFT OUTER JOIN DTSPAYAGENCE ACCTFROMAG ON ACCTFROM.CODEAGENCE = ACCTFROMAG.CODEAGENCE
                                    LEFT OUTER JOIN DTSPAYCPTE ACCTTO ON ACCTTO.COMPTE = DTSPAYVIR.ACCT_TO
                                    LEFT OUTER JOIN DTSPAYAGENCE ACCTTOAG ON ACCTTO.CODEAGENCE = ACCTTOAG.CODEAGENCE
                                    LEFT OUTER JOIN DTSPAYBENEF ON DTSPAYBENEF.BENEF_NAME = DTSPAYVIR.PAYE
                                    LEFT OUTER JOIN DTSPAYBENEF_TMP ON DTSPAYVIR.PAYE=DTSPAYBENEF_TMP.BENEF_NAME AND DTSPAYVIR.IDTRSVIR=DTSPAYBENEF_TMP.IDTRSVIRPROD AND DTSPAYVIR.IS_PAYE_TIERS_OCC=DTSPAYBENEF_TMP.IS_TIERS_OCC 
                                    LEFT OUTER JOIN DTSPAYBATCH ON DTSPAYBATCH.IDBATCH = DTSPAYVIR.IDBATCH 
                                    LEFT OUTER JOIN DTSPAYORIFILE ON DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE WHERE DTSPAYVIR.VPNAME = ? AND DTSPAYVIR.REFERENCE = ? "

            ' Parameters are appended in text order: entity first, then reference.
            oCommand.Parameters.Append(oCommand.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, Entity_Name))
            oCommand.Parameters.Append(oCommand.CreateParameter("REFERENCE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strTrnRef))

            oRS = oCommand.Execute()

            'CHECK NUMBER OF FOUND ELEMENTS
            If oRS.EOF = False Then
                oSelect.Append("{""TransactionReference"": ")
                ' JSONEncode escapes the caller's reference so it can sit inside the quoted
                ' string.
                oSelect.Append("""" & Me.JSONEncode(p_strTrnRef) & """")
                oSelect.Append(",""TransactionFound"": true")
                oSelect.Append(",""TransactionList"": [")

                'LOOP ON LINES
                While oRS.EOF = False
                    oSelect.Append("{")

                    oSelect.Append("""IdJob"" : ")
                    oSelect.Append("""" & If(oRS.Fields("IDJOB") Is DBNull.Value, "", oRS.Fields("IDJOB").Value.ToString.TrimEnd()) & """,")

                    ' VIR_TYPE 1 is reported as TREA and every other value as SUPP.
                    If (CInt(oRS.Fields("VIR_TYPE").Value) = 1) Then
                        oSelect.Append("""TransactionType"": ")
                        oSelect.Append(" ""TREA"",")
                    Else
                        oSelect.Append("""TransactionType"": ")
                        oSelect.Append(" ""SUPP"",")
                    End If

                    oSelect.Append("""DebtorAcctId"": ")
                    ' The debtor id joins the agency country code, the IBAN key and the trimmed
                    ' account number with no separator. For example, FR, 12 and ACC123 give
                    ' FR12ACC123, and a missing part contributes an empty string.
                    oSelect.Append("""" & If(oRS.Fields("ACCTFROMAG_CODEPAYS") Is DBNull.Value, "", oRS.Fields("ACCTFROMAG_CODEPAYS").Value.ToString.TrimEnd()))
                    oSelect.Append(If(oRS.Fields("ACCTFROM_IBAN_KEY") Is DBNull.Value, "", oRS.Fields("ACCTFROM_IBAN_KEY").Value))
                    oSelect.Append(If(oRS.Fields("ACCTFROM_COMPTE") Is DBNull.Value, "", oRS.Fields("ACCTFROM_COMPTE").Value.ToString.TrimEnd()) & """,")

                    ' When the transfer has a beneficiary RIB, the creditor id is built from the
                    ' beneficiary data. Otherwise it is built from the destination account in the
                    ' same way as the debtor id.
                    If (oRS.Fields("BENEF_RIB").Value IsNot DBNull.Value) Then
                        ' SERVIBAN CALCULATION

                        ' collecting data
                        strBankAcct = If(oRS.Fields("BENEF_RIB") Is DBNull.Value, "", oRS.Fields("BENEF_RIB").Value.ToString)
                        strBankCountry = If(oRS.Fields("BENEF_BANK_COUNTRY") Is DBNull.Value, "", oRS.Fields("BENEF_BANK_COUNTRY").Value.ToString)
                        strBICCode = If(oRS.Fields("BENEF_BIC_CODE") Is DBNull.Value, "", oRS.Fields("BENEF_BIC_CODE").Value.ToString)
                        strBICCode1 = If(oRS.Fields("BENEF_BIC_CODE1") Is DBNull.Value, "", oRS.Fields("BENEF_BIC_CODE1").Value.ToString)

                        ' For BG, GI, IE, NL, RO, GB, MT and LV, the key uses BENEF_BIC_CODE1 when
                        ' it is not empty and BENEF_BIC_CODE otherwise. Every other country uses
                        ' BENEF_BIC_CODE. The comparison is case-sensitive, so a lowercase code
                        ' falls to the default branch.
                        If String.Compare(strBankCountry, "BG") = 0 OrElse
                            String.Compare(strBankCountry, "GI") = 0 OrElse
                            String.Compare(strBankCountry, "IE") = 0 OrElse
                            String.Compare(strBankCountry, "NL") = 0 OrElse
                            String.Compare(strBankCountry, "RO") = 0 OrElse
                            String.Compare(strBankCountry, "GB") = 0 OrElse
                            String.Compare(strBankCountry, "MT") = 0 OrElse
                            String.Compare(strBankCountry, "LV") = 0 Then
                            If Not String.IsNullOrEmpty(strBICCode1) Then
                                strIbanKey = oAccount.GetIBANKeyAccount(strBankAcct, strBankCountry, strBICCode1.TrimEnd())
                            Else
                                strIbanKey = oAccount.GetIBANKeyAccount(strBankAcct, strBankCountry, strBICCode.TrimEnd())
                            End If
                        Else
                            strIbanKey = oAccount.GetIBANKeyAccount(strBankAcct, strBankCountry, strBICCode.TrimEnd())
                        End If

                        oSelect.Append("""CreditorAcctId"": ")
                        ' Country, computed key and trimmed RIB are joined with no separator, for
                        ' example GB, 29 and ACC into GB29ACC.
                        oSelect.Append("""" & strBankCountry & strIbanKey & strBankAcct.TrimEnd() & """,")
                    Else
                        oSelect.Append("""CreditorAcctId"": ")
                        oSelect.Append("""" & If(oRS.Fields("ACCTTOAG_CODEPAYS") Is DBNull.Value, "", oRS.Fields("ACCTTOAG_CODEPAYS").Value.ToString.TrimEnd()))
                        oSelect.Append(If(oRS.Fields("ACCTTO_IBAN_KEY") Is DBNull.Value, "", oRS.Fields("ACCTTO_IBAN_KEY").Value))
                        oSelect.Append(If(oRS.Fields("ACCTTO_COMPTE") Is DBNull.Value, "", oRS.Fields("ACCTTO_COMPTE").Value.ToString.TrimEnd()) & """,")
                    End If

                    oSelect.Append("""TransactionAmount"": ")
                    ' AmountToSql formats the stored amount before it is written as a JSON string,
                    ' and a NULL amount becomes an empty string.
                    oSelect.Append(" """ & If(oRS.Fields("AMOUNT") Is DBNull.Value, "", Me.AmountToSql(oRS.Fields("AMOUNT").Value.ToString())) & """,")

                    oSelect.Append("""TransactionTransfertCurrency"": ")
                    oSelect.Append(" """ & If(oRS.Fields("CURRENCY_AMOUNT") Is DBNull.Value, "", oRS.Fields("CURRENCY_AMOUNT").Value) & """,")

                    oSelect.Append("""TransactionExecutionDate"": ")
                    ' The date is written as two-digit day, two-digit month and four-digit year
                    ' with no separators. The invariant culture keeps regional settings from
                    ' changing the format, and a NULL date becomes an empty string.
                    oSelect.Append("""" & If(oRS.Fields("OP_DATE").Value Is DBNull.Value, "", CDate(oRS.Fields("OP_DATE").Value).ToString("ddMMyyyy", System.Globalization.CultureInfo.InvariantCulture)) & """")

                    oSelect.Append("}")

                    'MOVE TO NEXT ROW
                    oRS.MoveNext()
                    ' The comma is written only after MoveNext shows another row follows, so the
                    ' array never ends with a trailing comma.
                    If (oRS.EOF = False) Then
                        oSelect.Append(",")
                    End If
                End While

                'CLOSING JSON
                oSelect.Append("]}")
            Else
                'NO ELEMENT FOUND, RETURN A CUSTOM ARRAY
                oSelect.Append("{""TransactionReference"": ")
                oSelect.Append("""" & Me.JSONEncode(p_strTrnRef) & """")
                oSelect.Append(",""TransactionFound"": false}")
            End If

            'FREE CONNECTION
            oRS.Close()
            oRS = Nothing
            ' Parameters are removed by name before the command is dropped, and the connection
            ' stays open for the caller.
            oCommand.Parameters.Delete("VPNAME")
            oCommand.Parameters.Delete("REFERENCE")
            oCommand = Nothing
        Catch ex As Exception
            ' Only the recordset is closed here, and only if it is open, because the connection
            ' belongs to the caller.
            If oRS IsNot Nothing AndAlso oRS.State = ObjectStateEnum.adStateOpen Then
                oRS.Close()
            End If
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                RaiseComException("[19003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[19003]" & ex.Message)
            End If
        End Try

        Return oSelect.ToString()
    End Function

End Class

''' <summary>
''' Holds workflow queries, using the same connection sequence and error reporting as ImplRULES but
''' with codes in the 20000 range.
''' </summary>
Public Class ImplWORKFLOW
    Inherits BASE
    ''' <summary>
    ''' Query inactive actions
    ''' </summary>
    ''' <returns>Number of inactive actions in the table DTSPAYWORKFLOW</returns>
    ''' <remarks></remarks>
    Public Function ImplCountInactive() As Integer
        Dim strRqt As New System.Text.StringBuilder("", 256)

        Dim objConnection As New Connection
        Dim objCommand As New Command
        Dim objRs As Recordset = Nothing

        ImplCountInactive = 0

        Try

            InitCommand(objCommand, True)
            objConnection.CursorLocation = CursorLocationEnum.adUseClient
            objConnection.Open(Dsn_Fi)
            InitConnection(objConnection)

            objCommand.ActiveConnection = objConnection

            ' Counts every row with STATUS 0 in DTSPAYWORKFLOW. The query has no entity or user
            ' filter and binds no parameters.
            strRqt.Append("SELECT COUNT(*) AS CNT FROM DTSPAYWORKFLOW WHERE STATUS = 0")

            'LAUNCH RQT
            objCommand.CommandText = strRqt.ToString()
            objRs = objCommand.Execute()

            If objRs.EOF = False Then
                ' The function-name variable holds the count and is what Return sends back. It
                ' stays 0 when no row is read.
                ImplCountInactive = CInt(objRs.Fields("CNT").Value)
            End If

            'FREE CONNECTION
            objRs.Close()
            objRs = Nothing
            objCommand = Nothing
            objConnection.Close()
            objConnection = Nothing
            Return ImplCountInactive

        Catch ex As Exception
            FreeDbContext(objRs, objCommand, objConnection, 0)

            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                RaiseComException("[20000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[20000]" & ex.Message)
            End If
        Finally
            strRqt = Nothing
        End Try
    End Function
End Class
#End Region

' Enriches the temporary transfer rows of one import batch from import models and writes an XML
' report of the models applied; it also holds helpers that record status history and write report
' entries. ImplEnrichment builds a column list from the fields returned by m_SetFieldMod, reads
' every DTSPAYVIR_TMP row of the batch inside one transaction, and hands each row to
' m_ModifyDataFromModel with either the fixed no-category model or the model found by
' m_GetImportModel. m_UpdateStatus writes status rows through a caller-supplied ADODB command and
' can move a transfer to status 10 when a beneficiary or payee name matches an invalid tier. The
' two report writers each append one XML item, alternating its class by row index. Every method
' turns errors into RaiseComException with a numeric prefix, and they share the WriteStackTrace
' flag, so only the first error raised carries the stack trace.
Imports System.Text

Partial Public Class ImplIMP
    Inherits BASE

    ' -----------------------------------------------------------------------------
    ' ------------------------ Implémentation des méthodes
    ' del class-Dtsplat.cls
    ' -----------------------------------------------------------------------------
    Public Function ImplEnrichment(ByVal p_strVirType As String, ByVal p_lngIdBatch As Long, ByVal p_strApplyModelForNocat As String _
                                    , ByVal p_strModelForNocat As String, ByVal p_strForceModelValues As String _
                                    , ByVal p_strApplyModel As String, ByRef p_strRptFileName As String) As Boolean
        Dim objDbCn As New ADODB.Connection
        Dim objCmd As New ADODB.Command
        Dim objRs As ADODB.Recordset = Nothing
        Dim sw As IO.StreamWriter = Nothing
        ' Holds the comma-separated column list built below, and is then passed on to
        ' m_ModifyDataFromModel along with the field table.
        Dim strBuff As New StringBuilder("", 2048)

        Dim strModel As String = Nothing
        ' This value becomes the function result; in this method only the m_GetImportModel call is
        ' given it to change.
        Dim hasModelUsed As Boolean = False

        ' Filled by m_SetFieldMod; only its keys are used here, as column names appended to the
        ' SELECT.
        Dim hshMdfFields As New Hashtable()
        Dim ite As IDictionaryEnumerator = Nothing

        ' Keeps the level returned by BeginTrans so the error path can pass it to FreeDbContext.
        Dim m_IdRetDbTrans As Integer = 0

        Try
            '' récupère la liste des zones modifiées
            m_SetFieldMod(hshMdfFields, p_strVirType)

            ' Joins the keys with commas, for example keys A and B give "A,B"; Hashtable
            ' enumeration order is not defined, so the column order can vary.
            ite = hshMdfFields.GetEnumerator
            While ite.MoveNext
                If strBuff.Length = 0 Then
                    strBuff.Append(ite.Key.ToString)
                Else
                    strBuff.Append(",")
                    strBuff.Append(ite.Key.ToString)
                End If
            End While
            ite = Nothing

            If Me.Gen_Rpt Then
                ' Report path built from the Temp environment variable and the batch id, for
                ' example Temp=C:\Tmp and batch 42 give C:\Tmp\42mdffield.xml; an existing file is
                ' overwritten.
                p_strRptFileName = System.Environment.GetEnvironmentVariable("Temp") & "\" & p_lngIdBatch.ToString & "mdffield.xml"
                sw = IO.File.CreateText(p_strRptFileName)
                ' The root element is opened here, and the closing tag is written only on the
                ' success path at the end.
                sw.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            End If
            ''configuration de la commande

            Me.InitCommand(objCmd, True)

            '' connexion à la db
            objDbCn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Only when Dsn_FiType is 1 is the isolation level set to read uncommitted, and it
            ' must be set before Open.
            If Me.Dsn_FiType = 1 Then
                objDbCn.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If
            ' The connection is opened before InitConnection and before being assigned to the
            ' command.
            objDbCn.Open(Me.Dsn_Fi)

            '' Configuration de la commande
            Me.InitConnection(objDbCn)

            objCmd.ActiveConnection = objDbCn

            ' All updates made for the batch share this one transaction and are committed together
            ' after the last row.
            m_IdRetDbTrans = objDbCn.BeginTrans

            '' on prend également tous les champs qui sont modifiables
            objCmd.CommandText = "SELECT IDTRSVIR,IDCAT,BANKEMET,DONORDRE,ACCT_FROM,PAYE,PAYEUR,BENEF_NAME," & strBuff.ToString() & _
                                    " from DTSPAYVIR_TMP WHERE IDBATCH = " & p_lngIdBatch.ToString
            ' Fixed columns come first, then every modifiable field, so the model helpers can read
            ' current values from the same recordset.
            objRs = objCmd.Execute

            ' Each row goes through at most one of the two branches below.
            While Not objRs.EOF
                ''si enrichissement forcé et non cat alors
                If String.Compare(p_strApplyModelForNocat, "1") = 0 And String.IsNullOrEmpty(objRs.Fields("IDCAT").Value.ToString) Then
                    ' Reached when ApplyModelForNocat is "1" and IDCAT is empty (a DBNull value
                    ' gives an empty string); such rows never go through the model lookup, and
                    ' nothing happens if no default model is supplied.
                    If Not String.IsNullOrEmpty(p_strModelForNocat) Then
                        '' modifie les données de table temporaire en fonction du model
                        Me.m_ModifyDataFromModel(objCmd, p_strVirType, objRs, p_strModelForNocat, p_strForceModelValues, True, sw, strBuff, hshMdfFields)
                    End If
                    ''si utilisation de modèle alors 
                ElseIf String.Compare(p_strApplyModel, "1") = 0 Then
                    '' récupère le modèle qu'il convient d'utiliser
                    Me.m_GetImportModel(objCmd, objRs, p_strVirType, strModel, hasModelUsed)

                    ' Rows with a category, or every row when ApplyModelForNocat is not "1", get
                    ' here only when ApplyModel is "1".
                    If hasModelUsed Then
                        ' REFERENCE is not among the fixed selected columns, so this line reads it
                        ' from the modifiable-field columns.
                        Trace.TraceInformation("model used [{0}] for idtrsvir [{1}] and reference [{2}]", _
                                                       strModel, objRs.Fields("IDTRSVIR").Value.ToString, objRs.Fields("REFERENCE").Value.ToString)

                        If Me.Gen_Rpt Then
                            ' One modelused entry per enriched row, holding the transfer id and
                            ' the model text in CDATA.
                            sw.WriteLine("<modelused id=""{0}""><![CDATA[{1}]]></modelused>", objRs.Fields("IDTRSVIR").Value.ToString, strModel)
                        End If

                        '' modifie les données de table temporaire en fonction du model
                        Me.m_ModifyDataFromModel(objCmd, p_strVirType, objRs, strModel, p_strForceModelValues, False, sw, strBuff, hshMdfFields)
                    Else
                        Trace.TraceInformation("no model found for idtrsvir [{0}] and reference [{1}]",
                                                       objRs.Fields("IDTRSVIR").Value.ToString, objRs.Fields("REFERENCE").Value.ToString)
                    End If
                End If

                objRs.MoveNext()
            End While
            objRs.Close()
            objRs = Nothing

            ' Committed only after every row was processed; any exception before this goes to the
            ' catch block with the transaction still open.
            objDbCn.CommitTrans()

            If Me.Gen_Rpt Then
                sw.WriteLine("</root>")
                sw.Close()
                sw.Dispose()
                sw = Nothing
            End If
            objCmd = Nothing
            strBuff = Nothing
            objDbCn.Close()
            objDbCn = Nothing
            ' Reflects hasModelUsed after the last row, not a count of enriched rows.
            ImplEnrichment = hasModelUsed
        Catch ex As Exception
            ' The report file is closed without the closing root tag, so a failed run leaves a
            ' truncated XML file.
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
                sw = Nothing
            End If
            ' The command, the connection and the transaction level are handed over together for
            ' release.
            Me.FreeDbContext(Nothing, objCmd, objDbCn, m_IdRetDbTrans)
            strBuff = Nothing
            ite = Nothing

            ' The first error raised with the flag unset includes the stack trace inside an XML
            ' comment; the flag stays True afterwards, so later errors carry only the message.
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[2000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[2000]" & ex.Message)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Inserts a status history row for one transfer, adds an extra DTSPAYSTATUS_VIR row with
    ''' IDCAUSE 1 when the operation date was changed, and, unless m_IsCheckRmLevel is set or the
    ''' type is "op", checks the entity's tier rule and may set the transfer to status 10 with a
    ''' matching history row. All SQL goes through the caller's command and one buffer that is
    ''' cleared after each statement.
    ''' </summary>
    Private Sub m_UpdateStatus(ByRef p_oCmd As ADODB.Command, ByVal p_strIdTrsVir As String, ByVal p_strStatus As String, ByVal p_strAcctFrom As String _
                               , ByVal p_strAmount As String, ByVal p_strCurrencyAmount As String _
                               , ByVal p_strOpDate As String, ByVal p_strBenefName As String, ByVal p_strPayeName As String _
                               , ByVal p_strOpDateInit As String, Optional ByVal p_strVirType As String = "")
        Dim strBuff As New StringBuilder("", 512)
        Dim objRs As ADODB.Recordset = Nothing
        ' Default targets for transfers; the "op" type switches both tables below.
        Dim l_strStatusTable As String = "DTSPAYSTATUS_VIR"
        Dim l_intCheckTier As Integer

        Dim l_strRalmedexPayVir As String = "DTSPAYVIR"

        Try

            ' The comparison is case-sensitive, so only the exact lowercase "op" selects the order
            ' tables.
            If String.Compare(p_strVirType, "op") = 0 Then
                l_strStatusTable = "ORDERPAYSTATUS"
                l_strRalmedexPayVir = "ORDERPAYDATA"
            End If

            ''met à jour statut
            strBuff.Append("insert into ")
            strBuff.Append(l_strStatusTable)
            ' The first history row stores the original operation date, not the possibly changed
            ' one.
            strBuff.Append(" (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE) ")
            strBuff.Append(" values ( ")
            strBuff.Append(p_strIdTrsVir)
            strBuff.Append(",")
            strBuff.Append(p_strStatus)
            ' ODBC escape for the server's current date and time.
            strBuff.Append(",{fn now()}")
            strBuff.Append(",'")
            ' Doubling single quotes keeps names that contain an apostrophe inside the SQL
            ' literal.
            strBuff.Append(Replace(Me.User_Name, "'", "''"))
            strBuff.Append("'")
            strBuff.Append(",N'")
            strBuff.Append(Me.FullUser_Name.Replace("'", "''"))
            strBuff.Append("'")

            If String.IsNullOrEmpty(p_strAcctFrom) Then
                strBuff.Append(",null")
            Else
                strBuff.Append(",N'")
                strBuff.Append(Replace(p_strAcctFrom, "'", "''"))
                strBuff.Append("'")
            End If

            If String.IsNullOrEmpty(p_strAmount) Then
                strBuff.Append(",null")
            Else
                strBuff.Append(",")
                ' The amount text is converted by AmountToSql and inserted without quotes.
                strBuff.Append(MyBase.AmountToSql(p_strAmount))
            End If

            If String.IsNullOrEmpty(p_strCurrencyAmount) Then
                strBuff.Append(",null")
            Else
                strBuff.Append(",'")
                strBuff.Append(Replace(p_strCurrencyAmount, "'", "''"))
                strBuff.Append("'")
            End If

            ' The date text must have month at positions 0-1, day at 3-4 and year at 6-9; it is
            ' rewritten as {ts 'YYYY-MM-DD 00:00:00'}, and a shorter string throws, ending up as
            ' error [3034].
            If String.IsNullOrEmpty(p_strOpDateInit) Then
                strBuff.Append(",null")
            Else
                strBuff.Append(",")
                strBuff.Append("{ts '")
                strBuff.Append(p_strOpDateInit.Substring(6, 4))
                strBuff.Append("-")
                strBuff.Append(p_strOpDateInit.Substring(0, 2))
                strBuff.Append("-")
                strBuff.Append(p_strOpDateInit.Substring(3, 2))
                strBuff.Append(" 00:00:00'}")
            End If
            strBuff.Append(" )")

            p_oCmd.CommandText = strBuff.ToString
            ' The buffer is cleared right after use so the next statement starts empty.
            strBuff.Remove(0, strBuff.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            '' Si la date d'opération à été modifiée dans le mapping alors il faut avoir une 
            '' ligne dans DTSPAYSTATUS_VIR pour tracer l'historique des modifications sur la 
            '' date d'opération

            If String.Compare(p_strOpDate, p_strOpDateInit) <> 0 AndAlso String.Compare(p_strVirType, "op") <> 0 Then
                '' l'inscription au statut 1
                strBuff.Append("insert into DTSPAYSTATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE,IDCAUSE) ")
                ' Written only when the mapped date differs from the original and the type is not
                ' "op"; it always targets DTSPAYSTATUS_VIR.
                strBuff.Append(" values ( ")
                strBuff.Append(p_strIdTrsVir)
                strBuff.Append(",")
                strBuff.Append(p_strStatus)
                strBuff.Append(",{fn now()}")
                strBuff.Append(",'")
                strBuff.Append(Replace(Me.User_Name, "'", "''"))
                strBuff.Append("'")
                strBuff.Append(",N'")
                strBuff.Append(Me.FullUser_Name.Replace("'", "''"))
                strBuff.Append("'")
                ' Account, amount and currency are left null because this row records only the
                ' date change.
                strBuff.Append(",null,null,null")

                If String.IsNullOrEmpty(p_strOpDate) Then
                    strBuff.Append(",null")
                Else
                    strBuff.Append(",")
                    strBuff.Append("{ts '")
                    strBuff.Append(p_strOpDate.Substring(6, 4))
                    strBuff.Append("-")
                    strBuff.Append(p_strOpDate.Substring(0, 2))
                    strBuff.Append("-")
                    strBuff.Append(p_strOpDate.Substring(3, 2))
                    strBuff.Append(" 00:00:00'}")
                End If
                ' IDCAUSE 1 marks the row as a date-change trace.
                strBuff.Append(",1)")

                p_oCmd.CommandText = strBuff.ToString
                strBuff.Remove(0, strBuff.Length)
                p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If
            ''si la verification des regles de gestions n'a pas ete realises
            ''si ce n'est pas un logiciel de paye
            If Not m_IsCheckRmLevel AndAlso String.Compare(p_strVirType, "op") <> 0 Then
                ''est ce que la rm a un niveau de tiers valides
                strBuff.Append("select VALIDTIERS from DTSPAYGESTION_REGLE where VPNAME='")
                ' Reads the entity's tier rule; if the entity has no row, the rule defaults to 1,
                ' which turns the beneficiary check on.
                strBuff.Append(Replace(Me.Entity_Name, "'", "''"))
                strBuff.Append("'")
                p_oCmd.CommandText = strBuff.ToString
                strBuff.Remove(0, strBuff.Length)

                objRs = p_oCmd.Execute
                If Not objRs.EOF Then
                    l_intCheckTier = CInt(objRs.Fields("VALIDTIERS").Value)
                Else
                    l_intCheckTier = 1
                End If
                objRs.Close()
                objRs = Nothing

                ' Any VALIDTIERS value other than 1 skips the beneficiary check.
                If l_intCheckTier = 1 Then
                    ''sinon on verifie si le beneficiaire est valide
                    strBuff.Append("select VALIDTIERS from DTSPAYBENEF WHERE BENEF_NAME in (N'")
                    ' Either the beneficiary name or the payee name matching an entry with
                    ' VALIDTIERS 0 for this entity is enough.
                    strBuff.Append(p_strBenefName.Replace("'", "''"))
                    strBuff.Append("',N'")
                    strBuff.Append(p_strPayeName.Replace("'", "''"))
                    strBuff.Append("') AND VALIDTIERS = 0")
                    strBuff.Append(" AND VPNAME='")
                    strBuff.Append(Replace(Me.Entity_Name, "'", "''"))
                    strBuff.Append("'")
                    p_oCmd.CommandText = strBuff.ToString
                    strBuff.Remove(0, strBuff.Length)

                    objRs = p_oCmd.Execute

                    ' A match sets the transfer to status 10 in the data table and records that
                    ' status with the current operation date.
                    If Not objRs.EOF Then
                        strBuff.Append("UPDATE ")
                        strBuff.Append(l_strRalmedexPayVir)
                        strBuff.Append(" SET STATUS = 10 WHERE IDTRSVIR = ")
                        strBuff.Append(p_strIdTrsVir)
                        strBuff.Append(" AND VPNAME = '")
                        strBuff.Append(Replace(Me.Entity_Name, "'", "''"))
                        strBuff.Append("'")
                        p_oCmd.CommandText = strBuff.ToString
                        strBuff.Remove(0, strBuff.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                        strBuff.Append("insert into ")
                        strBuff.Append(l_strStatusTable)
                        strBuff.Append(" (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,ACCT_FROM,AMOUNT,CURRENCY_AMOUNT,OP_DATE) ")
                        strBuff.Append(" values ( ")
                        strBuff.Append(p_strIdTrsVir)
                        ' The status here is fixed at 10 rather than taken from p_strStatus.
                        strBuff.Append(",10,{fn now()}")
                        strBuff.Append(",'")
                        strBuff.Append(Replace(Me.User_Name, "'", "''"))
                        strBuff.Append("'")
                        strBuff.Append(",N'")
                        strBuff.Append(Me.FullUser_Name.Replace("'", "''"))
                        strBuff.Append("'")
                        If String.IsNullOrEmpty(p_strAcctFrom) Then
                            strBuff.Append(",null")
                        Else
                            strBuff.Append(",'")
                            strBuff.Append(Replace(p_strAcctFrom, "'", "''"))
                            strBuff.Append("'")
                        End If

                        If String.IsNullOrEmpty(p_strAmount) Then
                            strBuff.Append(",null")
                        Else
                            strBuff.Append(",")
                            strBuff.Append(MyBase.AmountToSql(p_strAmount))
                        End If

                        If String.IsNullOrEmpty(p_strCurrencyAmount) Then
                            strBuff.Append(",null")
                        Else
                            strBuff.Append(",'")
                            strBuff.Append(Replace(p_strCurrencyAmount, "'", "''"))
                            strBuff.Append("'")
                        End If

                        If String.IsNullOrEmpty(p_strOpDate) Then
                            strBuff.Append(",null")
                        Else
                            strBuff.Append(",")
                            strBuff.Append("{ts '")
                            strBuff.Append(p_strOpDate.Substring(6, 4))
                            strBuff.Append("-")
                            strBuff.Append(p_strOpDate.Substring(0, 2))
                            strBuff.Append("-")
                            strBuff.Append(p_strOpDate.Substring(3, 2))
                            strBuff.Append(" 00:00:00'}")
                        End If
                        strBuff.Append(" )")
                        p_oCmd.CommandText = strBuff.ToString
                        strBuff.Remove(0, strBuff.Length)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    End If

                    ' This recordset is closed only inside the tier branch, the only place it was
                    ' opened.
                    objRs.Close()
                    objRs = Nothing
                End If
            End If

            strBuff = Nothing
        Catch ex As Exception
            strBuff = Nothing
            ' Only the local recordset is released; the command belongs to the caller.
            Me.FreeDbContext(objRs, Nothing, Nothing, 0)

            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[3034]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[3034]" & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes one benef item from the beneficiary values, silently doing nothing when no report
    ''' writer is open. p_iMode defaults to 0 and is written as the m attribute; the row index picks
    ''' the display class, and p_iIbanMod is written as the i attribute. A key missing from the
    ''' table gives Nothing, and calling ToString on it throws, which ends up as error [3002].
    ''' </summary>
    Private Sub m_GenXmlRptBenefSuccess(ByRef p_hashBenefVal As Hashtable, ByRef p_hwdRptFile As IO.StreamWriter _
                                        , ByVal p_intI As Integer, ByVal p_strVirType As String, ByVal p_iIbanMod As Integer _
                                        , Optional ByVal p_iMode As Integer = Nothing)
        Try
            If p_hwdRptFile Is Nothing Then
                Exit Sub
            End If

            ' The benef and item elements opened here are both closed by the last write.
            p_hwdRptFile.WriteLine("<benef m=""{0}""><item r=""{1}"">", p_iMode.ToString, p_intI.ToString)

            ' Even indexes get clsRqLstLight and odd ones clsRqLst, for example r=0 light and r=1
            ' normal, so rows alternate in the report.
            If p_intI Mod 2 = 0 Then
                p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
            End If
            ' Name and label are joined with a hyphen in one CDATA block.
            p_hwdRptFile.WriteLine("<b_name><![CDATA[{0}-{1}]]></b_name>", p_hashBenefVal("BENEF_NAME").ToString, p_hashBenefVal("BENEF_LABEL").ToString)
            p_hwdRptFile.WriteLine("<b_bank_country><![CDATA[{0}]]></b_bank_country>", p_hashBenefVal("BENEF_BANK_COUNTRY").ToString)
            p_hwdRptFile.WriteLine("<b_rib><![CDATA[{0}]]></b_rib>", p_hashBenefVal("BENEF_RIB").ToString)
            p_hwdRptFile.WriteLine("<b_bic><![CDATA[{0}]]></b_bic>", p_hashBenefVal("BENEF_BIC_CODE").ToString)
            p_hwdRptFile.WriteLine("<b_ibankey><![CDATA[{0}]]></b_ibankey>", p_hashBenefVal("IBAN_KEY").ToString)
            p_hwdRptFile.WriteLine("<b_iban i=""{0}""/>", p_iIbanMod)
            p_hwdRptFile.WriteLine("</item></benef>")

        Catch ex As Exception
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[3002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[3002]" & ex.Message)
            End If
        End Try
    End Sub

    Private Sub m_GenXmlRptSuccess(ByRef p_objRs As ADODB.Recordset, ByRef p_hwdRptFile As IO.StreamWriter _
                                            , ByVal p_intI As Integer, ByVal p_strVirType As String)
        ' The currency object is created before the Gen_Rpt check and is used only to format
        ' amounts.
        Dim l_objSECSobr As New SERVEROBRLib.Currency
        Try
            ' Unlike the beneficiary writer, this one tests Gen_Rpt rather than whether the writer
            ' is Nothing.
            If Me.Gen_Rpt = False Then
                l_objSECSobr = Nothing
                Exit Sub
            End If

            p_hwdRptFile.WriteLine("<item r=""" & p_intI.ToString & """ id=""" & p_objRs.Fields("IDTRSVIR").Value.ToString & """>")

            If p_intI Mod 2 = 0 Then
                p_hwdRptFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRptFile.WriteLine("<class>clsRqLst</class>")
            End If

            ' These five types report the PAYE column as payee.
            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 _
                OrElse String.Compare(p_strVirType, "vcom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 _
                OrElse String.Compare(p_strVirType, "op") = 0 Then
                p_hwdRptFile.WriteLine("<ref><![CDATA[" & p_objRs.Fields("REFERENCE").Value.ToString & "]]></ref>")
                p_hwdRptFile.WriteLine("<cur><![CDATA[" & p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString & "]]></cur>")
                ' The amount is parsed by AmountToDbl and rounded to three decimals before
                ' formatting with the row's currency, for example 12.34567 becomes 12.346.
                p_hwdRptFile.WriteLine("<amount><![CDATA[" & l_objSECSobr.FormatIsoAmount(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(MyBase.AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)) & "]]></amount>")
                p_hwdRptFile.WriteLine("<payee><![CDATA[" & p_objRs.Fields("PAYE").Value.ToString & "]]></payee>")
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                p_hwdRptFile.WriteLine("<ref><![CDATA[" & p_objRs.Fields("REFERENCE").Value.ToString & "]]></ref>")
                p_hwdRptFile.WriteLine("<cur><![CDATA[" & p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString & "]]></cur>")
                p_hwdRptFile.WriteLine("<amount><![CDATA[" & l_objSECSobr.FormatIsoAmount(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(MyBase.AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)) & "]]></amount>")
                p_hwdRptFile.WriteLine("<payee><![CDATA[" & p_objRs.Fields("BENEF_NAME").Value.ToString & "]]></payee>")
            Else
                ' Any other type writes BENEF_NAME under a payor tag instead of payee.
                p_hwdRptFile.WriteLine("<ref><![CDATA[" & p_objRs.Fields("REFERENCE").Value.ToString & "]]></ref>")
                p_hwdRptFile.WriteLine("<cur><![CDATA[" & p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString & "]]></cur>")
                p_hwdRptFile.WriteLine("<amount><![CDATA[" & l_objSECSobr.FormatIsoAmount(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString, Math.Round(MyBase.AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)) & "]]></amount>")
                p_hwdRptFile.WriteLine("<payor><![CDATA[" & p_objRs.Fields("BENEF_NAME").Value.ToString & "]]></payor>")
            End If
            p_hwdRptFile.WriteLine("</item>")
            l_objSECSobr = Nothing
        Catch ex As Exception
            l_objSECSobr = Nothing
            If Me.WriteStackTrace = False Then
                Me.WriteStackTrace = True
                Me.RaiseComException("[3002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Me.RaiseComException("[3002]" & ex.Message)
            End If
        End Try
    End Sub
End Class

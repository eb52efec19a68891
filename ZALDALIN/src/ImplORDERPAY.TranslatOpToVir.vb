' Converts the payment operations of one batch into rows of VIR_TMP, or rejects them, inside one
' ADO transaction, and can also write an XML report. ImplTranslatOpToVir first reads two day
' intervals from GESTION_DATE and selects the source rows according to p_iType. For each row it
' shifts OP_DATE, looks up a category through m_GetIdCatCorresp, and then takes one of two paths:
' it marks the row status 17, or it inserts a status 12 VIR_TMP row and marks the source row 16.
' Each inserted row is read back by batch, RANDOM and creation timestamp. The cut-off date
' calculations and the beneficiary and invoice copies then run against it. m_CreateOpBatchId
' creates a PAYBATCH row the same way, reading its id back by RANDOM and timestamp, and then adds
' its status and AP_EXEC rows.
Imports System.text
Imports adodb
Imports DTSCOMMONPAY
Imports Microsoft.VisualBasic.DateAndTime

#Region "ImplTranslatOpToVir"
Partial Public Class ImplORDERPAY
    Inherits BASE

    REM ======================================================================================================
    REM Name: ImplTranslatOpToVir()
    REM Description: ´Screen' the virment operation to virement
    REM ======================================================================================================
    Public Sub ImplTranslatOpToVir(ByVal p_lngIdBatch As Long, ByVal p_strRptFileName As String, ByVal p_iType As Short)

        '******************************************** Database connections
        Dim l_oDB As New ADODB.Connection
        ' This single command carries every statement, including those run by m_GetIdCatCorresp,
        ' m_insertBenef, m_insertFact and UpdateTableStatus, so all of them share one connection
        ' and one transaction.
        Dim l_oCMD As New ADODB.Command
        '******************************************** Contains generated sql queries
        Dim l_sbFieldSql As New System.Text.StringBuilder("", 4096)
        ' l_sbFieldSql is built only once, from the first translated row, and is reused for every
        ' INSERT, while l_sbValueSql is rebuilt for each row. The code therefore relies on every
        ' row's hashtable enumerating the same keys in the same order.
        Dim l_sbValueSql As New System.Text.StringBuilder("", 4096)
        Dim l_strTmp As String = ""
        '******************************************** Translation variables
        Dim l_iTransaction As Integer = 0
        Dim l_iIndex As Integer
        Dim l_lngNewIdCat As Long
        Dim l_oEnumer As System.Collections.IDictionaryEnumerator = Nothing
        Dim l_fsRpt As System.IO.StreamWriter = Nothing
        Dim l_sbUpdateSql As New System.Text.StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing
        Dim l_oRsToTrans As ADODB.Recordset = Nothing
        ' SetDataToHash refills these two tables for the current row, keyed by column name.
        ' l_hstFiledProperty supplies the per-column second argument that FormatValue uses to
        ' shape each literal.
        Dim l_hstOpVals As New System.Collections.Hashtable(128)
        Dim l_hstFiledProperty As New System.Collections.Hashtable(128)
        ' These three tables are handed to m_GetIdCatCorresp and are then read keyed by the
        ' returned category id. They live across all rows, so any nonzero category must have
        ' entries in all three.
        Dim l_hstBatchId As New Collections.Hashtable(128)
        Dim l_hstType As New Collections.Hashtable(128)
        Dim l_hstLabelCat As New Collections.Hashtable(128)
        ' Holds the DATE_TIME_CREAT literal exactly as it was inserted, so the read-back query
        ' matches the same value.
        Dim l_strDateTimeCreat_VIRCP As String = ""
        Dim l_strSV_IDTRSVIR As String = ""
        ' Goes False after the first row that takes the insert path; rejected rows leave it True.
        Dim l_bIsFirstLine As Boolean = True

        '******************************************** Cutoff time handler
        Dim l_oOpCutOffHourManager As CutOffTime = Nothing
        ' Day counts added to OP_DATE when it lies before today (ANT) or on today (EGA).
        Dim l_iInterval_Ant_Opa As Integer
        Dim l_iInterval_Ega_Opa As Integer
        Dim l_dteCalcul_Ega_Opa As Date
        Dim l_dteOp_Date_Initiale As Date
        Dim l_strOp_Date As String
        Dim l_strOp_Date_initiale As String

        'CHG20080424
        Dim l_strNow_Date As String = ""
        'END CHG20080424

        Try

            '***************Initialize and open connection
            InitCommand(l_oCMD, True)
            ' Client-side cursors are used for every recordset opened on this connection.
            l_oDB.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            ' Mode 1 reads uncommitted data; the other modes keep the provider default isolation.
            If Dsn_FiType = 1 Then
                'Mode ameliore
                l_oDB.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If
            l_oDB.Open(Me.Dsn_Fi)
            InitConnection(l_oDB)
            l_oCMD.ActiveConnection = l_oDB
            '******************************************
            l_iTransaction = l_oDB.BeginTrans()

            'CHG20080424
            If Dsn_FiType = 2 Then
                ' This SQL expression for today's date at midnight is pasted into the selection
                ' query. Mode 2 uses trunc(sysdate) and mode 3 uses CURRENT_DATE. Any other mode
                ' truncates getdate() by flooring its float value.
                l_strNow_Date = " trunc(sysdate) "
            ElseIf Dsn_FiType = 3 Then
                l_strNow_Date = " CURRENT_DATE "
            Else
                l_strNow_Date = " CAST(FLOOR(CAST( getdate() AS float)) AS datetime) "
            End If
            'END CHG20080424

            If (Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt) Then
                ' The report is only produced when a file name is given and Gen_Rpt is set; the
                ' root element opened here is closed after the loop.
                l_fsRpt = System.IO.File.CreateText(p_strRptFileName)
                l_fsRpt.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?><root>")
            End If

            'Get cutoff time
            l_sbUpdateSql.Append("select DATE_ANT_OPA,DATE_EGA_OPA from GESTION_DATE WHERE VPNAME = '")
            ' A Nothing entity name becomes an empty string, and apostrophes are doubled so the
            ' value stays inside the SQL quotes.
            l_sbUpdateSql.Append(If(Entity_Name, "").Replace("'", "''"))
            l_sbUpdateSql.Append("'")
            l_oCMD.CommandText = l_sbUpdateSql.ToString()
            l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
            l_oRsToTrans = l_oCMD.Execute()
            ' When no GESTION_DATE row exists, both intervals are 0 and operation dates pass
            ' through unchanged.
            If Not l_oRsToTrans.EOF Then
                l_iInterval_Ant_Opa = CInt(l_oRsToTrans.Fields("DATE_ANT_OPA").Value)
                l_iInterval_Ega_Opa = CInt(l_oRsToTrans.Fields("DATE_EGA_OPA").Value)
            Else
                l_iInterval_Ant_Opa = 0
                l_iInterval_Ega_Opa = 0
            End If
            l_oRsToTrans.Close()
            l_oRsToTrans = Nothing

            '******* Get virement to translate
            If p_iType = 0 Then
                ' Type 0 takes status 15 rows linked through IDBATCHOPCP. The database computes
                ' the DATE_ANT and DATE_EGA flags (1 or 0) against today.
                l_sbUpdateSql.Append("SELECT ORDERPAYDATA.*,CASE WHEN OP_DATE < ")
                l_sbUpdateSql.Append(l_strNow_Date)
                l_sbUpdateSql.Append(" THEN 1 ELSE 0 END AS DATE_ANT,CASE WHEN OP_DATE = ")
                l_sbUpdateSql.Append(l_strNow_Date)
                l_sbUpdateSql.Append(" THEN 1 ELSE 0 END AS DATE_EGA FROM ORDERPAYDATA WHERE ORDERPAYDATA.STATUS=15 AND ORDERPAYDATA.IDBATCHOPCP=")
                l_sbUpdateSql.Append(p_lngIdBatch)

            ElseIf p_iType = 1 Then
                ' Type 1 takes status 1, 2 or 4 rows of the batch whose IDTRSVIR is in neither
                ' ORDERPAYVAL nor ORDERPAYAUT.
                l_sbUpdateSql.Append("SELECT ORDERPAYDATA.*,CASE WHEN OP_DATE < ")
                l_sbUpdateSql.Append(l_strNow_Date)
                l_sbUpdateSql.Append(" THEN 1 ELSE 0 END AS DATE_ANT,CASE WHEN OP_DATE = ")
                l_sbUpdateSql.Append(l_strNow_Date)
                l_sbUpdateSql.Append(" THEN 1 ELSE 0 END AS DATE_EGA FROM ORDERPAYDATA WHERE (STATUS = 1 OR STATUS = 2 OR STATUS = 4) AND IDTRSVIR not in (select IDTRSVIR from ORDERPAYVAL UNION select IDTRSVIR from ORDERPAYAUT) AND ORDERPAYDATA.IDBATCH=")
                l_sbUpdateSql.Append(p_lngIdBatch)
            End If

            l_oCMD.CommandText = l_sbUpdateSql.ToString()
            l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
            l_oRsToTrans = l_oCMD.Execute()
            '*****************************************************************************
            l_iIndex = 1
            ' The cut-off helper receives the same entity, user and DSN as this object; it is
            ' released after the loop.
            l_oOpCutOffHourManager = New CutOffTime

            l_oOpCutOffHourManager.EntityName = Me.Entity_Name
            l_oOpCutOffHourManager.UserName = Me.User_Name
            l_oOpCutOffHourManager.FullUserName = Me.FullUser_Name
            l_oOpCutOffHourManager.Dsn_Fi = Me.Dsn_Fi

            While Not l_oRsToTrans.EOF
                MyBase.SetDataToHash(l_hstOpVals, l_hstFiledProperty, l_oRsToTrans, l_iIndex)
                REM Get id cat from correspondence tables
                m_GetIdCatCorresp(l_lngNewIdCat, l_hstOpVals.Item("IDTRSVIR").ToString(), l_oCMD, l_hstBatchId, l_hstLabelCat, l_hstType)
                '*****************transform in CSC virement
                REM [ op_date and delay management]
                l_dteOp_Date_Initiale = MyBase.CStrToDate(l_hstOpVals.Item("OP_DATE").ToString(), 1033, "-"c)
                ' DATE_ANT is tested first, then DATE_EGA, and a nonzero value counts as true.
                ' With DATE_ANT_OPA = 2, an operation dated 03/10 while today is later becomes
                ' 03/12. With DATE_EGA_OPA = 1, an operation dated today moves to tomorrow. Future
                ' dates are kept as they are.
                If CInt(l_hstOpVals.Item("DATE_ANT")) Then
                    l_dteCalcul_Ega_Opa = l_dteOp_Date_Initiale.AddDays(l_iInterval_Ant_Opa)
                Else
                    If CInt(l_hstOpVals.Item("DATE_EGA")) Then
                        l_dteCalcul_Ega_Opa = l_dteOp_Date_Initiale.AddDays(l_iInterval_Ega_Opa)
                    Else
                        l_dteCalcul_Ega_Opa = l_dteOp_Date_Initiale
                    End If
                End If
                ' The shifted date replaces OP_DATE in the row's table, so both the VIR_TMP insert
                ' and the later ORDERPAYDATA update see it.
                l_hstOpVals.Item("OP_DATE") = l_dteCalcul_Ega_Opa.ToString("MM/dd/yyyy")
                'END modif delay management 
                'Use to create Sql script
                If GetThreadLocale() = 1033 Then
                    ' Report and status-history dates follow the thread locale: 1033 gives month
                    ' first, any other locale gives day first.
                    l_strOp_Date = l_dteCalcul_Ega_Opa.ToString("MM/dd/yyyy")
                    l_strOp_Date_initiale = l_dteOp_Date_Initiale.ToString("MM/dd/yyyy")
                Else
                    l_strOp_Date = l_dteCalcul_Ega_Opa.ToString("dd/MM/yyyy")
                    l_strOp_Date_initiale = l_dteOp_Date_Initiale.ToString("dd/MM/yyyy")
                End If
                'Begin modif for bug 266704 if no cat found reject virement op
                If l_lngNewIdCat = 0 Then
                    '------ Update Operation ---------------------
                    l_sbUpdateSql.Append("UPDATE ORDERPAYDATA SET STATUS=17 WHERE IDTRSVIR=")
                    ' Without a category the operation is rejected: the source row and its status
                    ' history get 17, and no VIR_TMP row is created.
                    l_sbUpdateSql.Append(l_hstOpVals.Item("IDTRSVIR").ToString())
                    l_oCMD.CommandText = l_sbUpdateSql.ToString()
                    l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
                    l_oCMD.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    'BEGIN SUB 20081015
                    '-------- Update virement status ---------
                    MyBase.UpdateTableStatus(l_oCMD, l_hstOpVals.Item("IDTRSVIR").ToString(), "17", Me.User_Name, Me.FullUser_Name, "", "", "", "", "", "ORDERPAYSTATUS", "3")
                    'END SUB 20081015

                    '------------write rpt--------------------------------------------------------------
                    If Gen_Rpt AndAlso l_fsRpt IsNot Nothing Then
                        ' The account and orderer are XML-escaped and the reference is wrapped in
                        ' CDATA. The amount is rounded to 3 decimals before FormatISOAmount
                        ' formats it with the currency.
                        l_fsRpt.Write(String.Format("<row s=""17"" idbatch=""{0}""><id>{1}</id><ref><![CDATA[{2}]]></ref><opdate>{3}</opdate><acct>{4}</acct><a>{5}</a><cur>{6}</cur><donordre>{7}</donordre><idbatchori>{8}</idbatchori></row>", p_lngIdBatch, l_hstOpVals.Item("IDTRSVIR").ToString(), l_hstOpVals.Item("REFERENCE").ToString(), l_strOp_Date, System.Security.SecurityElement.Escape(l_hstOpVals.Item("ACCT_FROM").ToString()), MyBase.FormatISOAmount(l_hstOpVals.Item("CURRENCY_AMOUNT").ToString(), Math.Round(MyBase.AmountToDbl(l_hstOpVals.Item("AMOUNT").ToString()), 3)), l_hstOpVals.Item("CURRENCY_AMOUNT").ToString(), System.Security.SecurityElement.Escape(l_hstOpVals.Item("DONORDRE").ToString()), l_hstOpVals.Item("IDBATCH").ToString()))
                    End If
                    '-----------write rpt end--------------------------------------------------------------
                Else
                    '------- Create Operation --------------------
                    l_oEnumer = l_hstOpVals.GetEnumerator()
                    ' Walks every column of the current row to build the insert column list and
                    ' value list.
                    While l_oEnumer.MoveNext
                        ' Batch-link columns and the two computed date flags are not copied into
                        ' VIR_TMP.
                        If Not (String.Compare(l_oEnumer.Key.ToString(), "IDBATCHVIRCP") = 0) AndAlso _
                        Not (String.Compare(l_oEnumer.Key.ToString(), "IDBATCHOPCP") = 0) AndAlso _
                        Not (String.Compare(l_oEnumer.Key.ToString(), "DATE_ANT") = 0) AndAlso _
                        Not (String.Compare(l_oEnumer.Key.ToString(), "DATE_EGA") = 0) Then
                            l_strTmp = ""

                            ' Column names are only collected while l_bIsFirstLine is set, with
                            ' commas between them.
                            If l_bIsFirstLine Then
                                If l_sbFieldSql.Length = 0 Then
                                    ' The source id is stored as IDTRSOP; the new row's own
                                    ' IDTRSVIR is read back after the insert.
                                    If String.Compare(l_oEnumer.Key.ToString(), "IDTRSVIR") = 0 Then
                                        l_sbFieldSql.Append("IDTRSOP")
                                    Else
                                        l_sbFieldSql.Append(l_oEnumer.Key.ToString())
                                    End If
                                Else
                                    l_sbFieldSql.Append(",")
                                    If String.Compare(l_oEnumer.Key.ToString(), "IDTRSVIR") = 0 Then
                                        l_sbFieldSql.Append("IDTRSOP")
                                    Else
                                        l_sbFieldSql.Append(l_oEnumer.Key.ToString())
                                    End If
                                End If
                            End If

                            ' REC_DATE takes the ODBC now() escape unformatted, so the database
                            ' supplies the time.
                            If String.Compare(l_oEnumer.Key.ToString(), "REC_DATE") = 0 Then
                                l_strTmp = "{fn now()}"
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "VUNAME") = 0 Then
                                l_strTmp = Me.User_Name
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "FULLVUNAME") = 0 Then
                                l_strTmp = Me.FullUser_Name
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "VPNAME") = 0 Then
                                l_strTmp = Me.Entity_Name
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "IDBATCH") = 0 Then
                                ' IDBATCH and VIR_TYPE (below) are replaced by the target batch
                                ' and type mapped to the new category.
                                l_strTmp = l_hstBatchId.Item(l_lngNewIdCat).ToString()
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "IDCAT") = 0 Then
                                l_strTmp = l_lngNewIdCat.ToString()
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "STATUS") = 0 Then
                                ' Every created row starts at status 12, whatever the source
                                ' status was.
                                l_strTmp = "12"
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "NBR_FACTURE") = 0 Then
                                ' An empty invoice count is stored as 0.
                                l_strTmp = l_oEnumer.Value.ToString()
                                If String.IsNullOrEmpty(l_strTmp) Then
                                    l_strTmp = "0"
                                End If
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "VIR_TYPE") = 0 Then
                                l_strTmp = l_hstType.Item(l_lngNewIdCat).ToString()
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "DATE_TIME_CREAT") = 0 Then
                                l_strTmp = l_oEnumer.Value.ToString()
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                                ' The formatted literal is kept so the read-back WHERE clause
                                ' compares the exact inserted value.
                                l_strDateTimeCreat_VIRCP = String.Copy(l_strTmp)
                            ElseIf String.Compare(l_oEnumer.Key.ToString(), "IS_PAYE_TIERS_OCC") = 0 OrElse String.Compare(l_oEnumer.Key.ToString(), "IS_BENEF_NAME_TIERS_OCC") = 0 Then
                                ' Both third-party flags are always reset to 0 on the new row.
                                l_strTmp = "0"
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            Else
                                ' Every other column is copied from the source, formatted
                                ' according to its column property.
                                l_strTmp = l_oEnumer.Value.ToString()
                                MyBase.FormatValue(l_strTmp, l_hstFiledProperty.Item(l_oEnumer.Key.ToString()).ToString())
                            End If
                            ' Values are comma-joined in enumeration order, matching the column
                            ' list.
                            If l_sbValueSql.Length = 0 Then
                                l_sbValueSql.Append(l_strTmp.ToString())
                            Else
                                l_sbValueSql.Append(",")
                                l_sbValueSql.Append(l_strTmp.ToString())
                            End If
                        End If
                    End While
                    l_bIsFirstLine = False
                    ' Eight leading columns come before the collected list, and the VALUES clause
                    ' supplies eight matching constants: seven nulls and VIR_MODE 2. Both prefixes
                    ' must change together.
                    l_sbUpdateSql.Append(" INSERT INTO VIR_TMP (ALERTBENEF,ALERTBENEFMODE,ALERTBENEFBQ,ALERTBENEFBQMODE,REGCONTRAT,REGEXCLUSIF,IDNECBENEF,VIR_MODE,")
                    l_sbUpdateSql.Append(l_sbFieldSql.ToString())
                    l_sbUpdateSql.Append(") VALUES (null,null,null,null,null,null,null,2,")
                    l_sbUpdateSql.Append(l_sbValueSql)
                    l_sbUpdateSql.Append(")")
                    l_oCMD.CommandText = l_sbUpdateSql.ToString()
                    l_oCMD.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    ' The value builder is cleared for the next row; the column list is
                    ' deliberately kept.
                    l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
                    l_sbValueSql.Remove(0, l_sbValueSql.Length)
                    REM get virement idtrsvir          
                    l_sbUpdateSql.Append("SELECT IDTRSVIR FROM VIR_TMP WHERE IDBATCH = ")
                    l_sbUpdateSql.Append(l_hstBatchId.Item(l_lngNewIdCat).ToString())
                    l_sbUpdateSql.Append(" AND RANDOM = ")
                    l_sbUpdateSql.Append(l_hstOpVals.Item("RANDOM").ToString())
                    l_sbUpdateSql.Append(" AND DATE_TIME_CREAT = ")
                    l_sbUpdateSql.Append(l_strDateTimeCreat_VIRCP)
                    l_oCMD.CommandText = l_sbUpdateSql.ToString()
                    l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
                    l_oRs = l_oCMD.Execute()
                    l_strSV_IDTRSVIR = l_oRs.Fields("IDTRSVIR").Value.ToString()
                    FreeDbContext(l_oRs, Nothing, Nothing, 0)
                    ' OP_DATE_INIT receives the already shifted OP_DATE. VAL_DATE takes OP_DATE
                    ' only when it is still null.
                    l_oCMD.CommandText = "UPDATE VIR_TMP SET OP_DATE_INIT = OP_DATE WHERE IDTRSVIR = " & l_strSV_IDTRSVIR
                    l_oCMD.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    l_oCMD.CommandText = "UPDATE VIR_TMP SET VAL_DATE = OP_DATE WHERE VAL_DATE IS NULL AND IDTRSVIR = " & l_strSV_IDTRSVIR
                    l_oCMD.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' Both cut-off calculations use the command's connection, so their changes
                    ' stay inside the open transaction. The WHERE fragment limits them to the new
                    ' row.
                    l_oOpCutOffHourManager._CalculDateExecutionVirTmpByWhere(l_oCMD.ActiveConnection, " IDTRSVIR = " & l_strSV_IDTRSVIR)
                    l_oOpCutOffHourManager._CalculDateValueFromExecuteDateVirTmpByWhere(l_oCMD.ActiveConnection, " IDTRSVIR = " & l_strSV_IDTRSVIR)
                    '---------------------------Get Cut off time--------------------------

                    '****************** update benef from withcp tables
                    Me.m_insertBenef(l_oCMD, l_strSV_IDTRSVIR, l_hstOpVals.Item("PAYE").ToString())
                    '****************** update facture from withcp tables
                    Me.m_insertFact(l_oCMD, l_strSV_IDTRSVIR, l_hstOpVals.Item("IDTRSVIR").ToString())
                    ' OP_DATE now holds the shifted MM/dd/yyyy string, which FormatValue turns
                    ' into a DATE literal for the update.
                    l_strTmp = l_hstOpVals.Item("OP_DATE").ToString()
                    'call function to set date format
                    MyBase.FormatValue(l_strTmp, "DATE")

                    '------ Update Operation ---------------------
                    l_sbUpdateSql.Append("UPDATE ORDERPAYDATA SET STATUS=16, IDBATCHVIRCP=")
                    ' The source row becomes status 16 and records the target batch and the
                    ' shifted date.
                    l_sbUpdateSql.Append(l_hstBatchId.Item(l_lngNewIdCat).ToString())
                    l_sbUpdateSql.Append(", OP_DATE = ")
                    l_sbUpdateSql.Append(l_strTmp)
                    l_sbUpdateSql.Append("  WHERE IDTRSVIR=")
                    l_sbUpdateSql.Append(l_hstOpVals.Item("IDTRSVIR").ToString())
                    l_oCMD.CommandText = l_sbUpdateSql.ToString()
                    l_sbUpdateSql.Remove(0, l_sbUpdateSql.Length)
                    l_oCMD.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                    ' The status history receives the original, unshifted date in locale format.
                    MyBase.UpdateTableStatus(l_oCMD, l_hstOpVals.Item("IDTRSVIR").ToString(), "16", Me.User_Name, Me.FullUser_Name, "", "", "", l_strOp_Date_initiale, "", "ORDERPAYSTATUS", "")
                    '------------write rpt--------------------------------------------------------------
                    If Gen_Rpt AndAlso l_fsRpt IsNot Nothing Then
                        ' Like the rejection row, but with extra attributes: argument 9 gives the
                        ' target batch and argument 10 the category label.
                        l_fsRpt.Write(String.Format("<row s=""16"" newidbatch=""{9}"" idbatch=""{0}""><id>{1}</id><ref><![CDATA[{2}]]></ref><opdate>{3}</opdate><acct>{4}</acct><a>{5}</a><cur>{6}</cur><donordre>{7}</donordre><idbatchori>{8}</idbatchori><labelcat><![CDATA[{10}]]></labelcat></row>", p_lngIdBatch, l_hstOpVals.Item("IDTRSVIR").ToString(), l_hstOpVals.Item("REFERENCE").ToString(), l_strOp_Date, System.Security.SecurityElement.Escape(l_hstOpVals.Item("ACCT_FROM").ToString()), MyBase.FormatISOAmount(l_hstOpVals.Item("CURRENCY_AMOUNT").ToString(), Math.Round(MyBase.AmountToDbl(l_hstOpVals.Item("AMOUNT").ToString()), 3)), l_hstOpVals.Item("CURRENCY_AMOUNT").ToString(), System.Security.SecurityElement.Escape(l_hstOpVals.Item("DONORDRE").ToString()), l_hstOpVals.Item("IDBATCH").ToString(), l_hstBatchId.Item(l_lngNewIdCat).ToString(), l_hstLabelCat.Item(l_lngNewIdCat).ToString()))
                    End If
                End If
                '-----------write rpt end...-------------------------------------------------------------
                l_oRsToTrans.MoveNext()
                ' The counter advances only after MoveNext, so it stays aligned with the current
                ' record.
                l_iIndex += 1
            End While
            'BEGIN SUB 20080819
            FreeDbContext(l_oRsToTrans, Nothing, Nothing, 0)
            'END SUB 20080819
            l_oOpCutOffHourManager = Nothing
            '-------------------------rpt-----------------------
            If (Not String.IsNullOrEmpty(p_strRptFileName) AndAlso Gen_Rpt) Then
                ' Lists one item per category key in l_hstBatchId, in hashtable order. Two
                ' categories that map to the same batch produce two items.
                l_fsRpt.WriteLine("<lstbatch>")
                l_oEnumer = l_hstBatchId.GetEnumerator()
                While l_oEnumer.MoveNext
                    l_fsRpt.WriteLine("<item>{0}</item>", l_hstBatchId.Item(CType(l_oEnumer.Key, Long)).ToString())
                End While
                l_fsRpt.WriteLine("</lstbatch>")
                l_fsRpt.WriteLine("</root>")
                l_fsRpt.Close()
                l_fsRpt.Dispose()
                l_fsRpt = Nothing
            End If
            '----------------------------------------------------------
            l_oDB.CommitTrans()
            l_oDB.Close()
            l_oCMD = Nothing
            l_oDB = Nothing
            l_sbUpdateSql = Nothing
            l_sbFieldSql = Nothing
            l_sbValueSql = Nothing
            l_hstOpVals = Nothing
            l_hstFiledProperty = Nothing
            l_hstBatchId = Nothing
            l_hstType = Nothing
            l_hstLabelCat = Nothing
        Catch ex As Exception
            ' Any failure in a row or in the report lands here, and no commit is issued.
            l_sbUpdateSql = Nothing
            l_hstOpVals = Nothing
            l_hstFiledProperty = Nothing
            l_hstBatchId = Nothing
            l_hstLabelCat = Nothing
            l_sbFieldSql = Nothing
            l_sbValueSql = Nothing
            l_hstType = Nothing
            ' A partially written report is closed without its closing tags.
            If Not (l_fsRpt Is Nothing) Then
                l_fsRpt.Close()
                l_fsRpt = Nothing
            End If
            ' The open transaction level from BeginTrans is handed over together with the command
            ' and connection.
            FreeDbContext(l_oRsToTrans, l_oCMD, l_oDB, l_iTransaction)
            'BEGIN SUB 20080819
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            'END SUB 20080819
            If Not WriteStackTrace Then
                ' The stack trace is appended inside an HTML comment only the first time. After
                ' that the flag stays set and later errors carry only the message.
                WriteStackTrace = True
                RaiseComException("[16026]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[16026]" & ex.Message)
            End If

        End Try
    End Sub
    REM ======================================================================================================
    REM Name: m_CreateOpBatchId()
    REM Description: creation of batch for OP-CP
    REM ======================================================================================================
    Private Function m_CreateOpBatchId _
                        (ByRef p_oCmd As ADODB.Command, _
                         ByVal p_strCpEntityName As String, _
                         ByVal p_strCpVuname As String, _
                         ByVal p_strApId As String _
                         ) As Long
        Dim l_dtNow_Time As Date = Nothing
        Dim l_lngBatchOpcpId As Long
        Dim l_strNow_Time As String
        Dim l_strRandom As String = Nothing
        Dim l_oRndGen As New System.Random
        Dim l_sbSql As New System.Text.StringBuilder("", 512)
        Dim l_oRs As ADODB.Recordset = Nothing

        ' The return value stays 0 unless the final assignment is reached.
        m_CreateOpBatchId = 0

        Try
            l_dtNow_Time = Date.Now

            ' Produces an ODBC timestamp escape of the form {ts 'yyyy-MM-dd HH:mm:ss'} using the
            ' invariant culture. The \t and \s print a literal t and s, and precision stops at
            ' seconds.
            l_strNow_Time = l_dtNow_Time.ToString("{\t\s \'yyyy-MM-dd HH:mm:ss\'}", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' The generator's hash code, masked to be non-negative, is the exclusive upper bound.
            ' Next returns a value from 0 up to that bound minus 1, and returns 0 when the bound
            ' is 0.
            l_strRandom = l_oRndGen.Next(l_oRndGen.GetHashCode() And Integer.MaxValue).ToString()

            ' The new batch gets the fixed file name marker, status 0 and type 'op'; the user name
            ' is quoted with apostrophes doubled.
            l_sbSql.Append("INSERT INTO PAYBATCH (FILENAME,APP_ORI,APP_DESC,STATUS,RANDOM,REC_DATE,DATE_TIME_CREAT,VUNAME,IMPLEVEL,IMPSOURCE,IMPTYPE,IDFILE) VALUES ('$AVAILOPMANUCP$','XBE','',0,")
            'BEGIN SUB 20080729
            l_sbSql.Append(l_strRandom)
            ' REC_DATE uses the server clock, while DATE_TIME_CREAT uses the client timestamp
            ' literal needed by the read-back below.
            l_sbSql.Append(",{fn now()},")
            'END SUB 20080729
            l_sbSql.Append(l_strNow_Time.ToString())
            l_sbSql.Append(",'")
            l_sbSql.Append(If(p_strCpVuname, "").Replace("'", "''"))
            l_sbSql.Append("',0,1,'op',null)")
            p_oCmd.CommandText = l_sbSql.ToString()
            l_sbSql.Remove(0, l_sbSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' The batch id is found again by RANDOM plus the second-precision timestamp; the first
            ' matching row is used.
            l_sbSql.Append("select IDBATCH from PAYBATCH where RANDOM = ")
            l_sbSql.Append(l_strRandom)
            l_sbSql.Append(" AND DATE_TIME_CREAT = ")
            l_sbSql.Append(l_strNow_Time.ToString())
            p_oCmd.CommandText = l_sbSql.ToString()
            l_sbSql.Remove(0, l_sbSql.Length)
            l_oRs = p_oCmd.Execute()
            ' The id read here feeds both the status row and the AP_EXEC row.
            l_lngBatchOpcpId = CLng(l_oRs.Fields("IDBATCH").Value)
            FreeDbContext(l_oRs, Nothing, Nothing, 0)

            ' The status history opens at 0 with the $SYSTEM$ user and the same client timestamp.
            l_sbSql.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) values (")
            l_sbSql.Append(l_lngBatchOpcpId.ToString())
            l_sbSql.Append(",0,")
            l_sbSql.Append(l_strNow_Time.ToString())
            l_sbSql.Append(",'$SYSTEM$','$SYSTEM$')")
            p_oCmd.CommandText = l_sbSql.ToString()
            l_sbSql.Remove(0, l_sbSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' p_strApId is appended without quotes, so it must be numeric text.
            l_sbSql.Append("INSERT INTO AP_EXEC (IDAP,IDBATCH,STATUS,ISNOTIFSENT,ISLOCKBY) VALUES (")
            l_sbSql.Append(p_strApId)
            l_sbSql.Append(",")
            l_sbSql.Append(l_lngBatchOpcpId)
            l_sbSql.Append(",0,0,0)")
            p_oCmd.CommandText = l_sbSql.ToString()
            l_sbSql.Remove(0, l_sbSql.Length)
            p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)


            l_oRndGen = Nothing: l_dtNow_Time = Nothing: l_strRandom = Nothing: l_sbSql = Nothing

            m_CreateOpBatchId = l_lngBatchOpcpId
        Catch exc As Exception
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            l_oRndGen = Nothing: l_dtNow_Time = Nothing: l_strRandom = Nothing: l_sbSql = Nothing
            ' Same error path as the translator, but tagged [16028].
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[16028]" & exc.Message & "<!--" & exc.StackTrace & "-->")
            Else
                RaiseComException("[16028]" & exc.Message)
            End If
        End Try


    End Function
End Class
#End Region

Option Strict Off
Option Explicit On
Imports DTSCOMMONPAY
Imports ZALDALIN.WizardPayClass
Imports System.Data.SqlClient


Partial Public Class ImplIMP
    Inherits BASE
    Private Sub m_GenXmlRptRejet(ByVal p_intI As Integer, _
                                    ByRef p_hashVal As Hashtable, _
                                    ByVal p_strMotif As String, _
                                    ByVal p_strErrDesc As String, _
                                    ByRef p_hwdRjFile As System.IO.StreamWriter, _
                                    ByVal p_strVirType As String)

        Dim oCurrencyTools As New SERVEROBRLib.Currency
        Try
            If Debug Then Console.WriteLine("Motif : [{0}] Desc : [{1}]", p_strMotif, p_strErrDesc)
            If Not String.IsNullOrWhiteSpace(Id_Job) Then
                Dim dbConn As New ADODB.Connection
                Dim oCmd As New ADODB.Command
                Try
                    InitCommand(oCmd, True)
                    dbConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    dbConn.Open(AddExtraParameters(Dsn_Fi))
                    InitConnection(dbConn)
                    oCmd.ActiveConnection = dbConn

                    oCmd.CommandText = "UPDATE DTSPAYIMPXML SET VIRTMPERROR = ? WHERE IDTRSVIR = " & p_hashVal.Item("IDTRSVIR").ToString()
                    oCmd.Parameters.Append(oCmd.CreateParameter("VIRTMPERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, "{" & p_strMotif & "}{" & p_strErrDesc & "}"))
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    oCmd.Parameters.Delete("VIRTMPERROR")

                    oCmd = Nothing
                    dbConn.Close()
                    dbConn = Nothing
                Catch ex As Exception
                    FreeDbContext(Nothing, oCmd, dbConn, 0)
                    If Not WriteStackTrace Then
                        WriteStackTrace = True
                        RaiseComException("[3003.1]" & ex.Message & "<!--" & ex.StackTrace & "-->")
                    Else
                        RaiseComException("[3003.1]" & ex.Message)
                    End If
                End Try
            End If

            If Not Gen_Rpt Then
                oCurrencyTools = Nothing
                Return
            End If

            p_hwdRjFile.WriteLine("<rej>")
            p_hwdRjFile.WriteLine("<item m=""" & p_strMotif.ToString & """ r=""" & p_intI.ToString & """ id=""" & p_hashVal.Item("IDTRSVIR").ToString & """>")
            p_hwdRjFile.WriteLine("<err><![CDATA[" & p_strErrDesc.ToString & "]]></err>")
            If p_intI Mod 2 = 0 Then
                p_hwdRjFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRjFile.WriteLine("<class>clsRqLst</class>")
            End If


            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vcom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("REFERENCE").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("REFERENCE").ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("CURRENCY_AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("CURRENCY_AMOUNT").ToString)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(oCurrencyTools.FormatIsoAmount(p_hashVal.Item("CURRENCY_AMOUNT").ToString, Math.Round(AmountToDbl(p_hashVal.Item("AMOUNT").ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payee><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("PAYE").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("PAYE").ToString)
                End If
                p_hwdRjFile.Write("]]></payee>")
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("REFERENCE").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("REFERENCE").ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("CURRENCY_AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("CURRENCY_AMOUNT").ToString)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(oCurrencyTools.FormatIsoAmount(p_hashVal.Item("CURRENCY_AMOUNT").ToString, Math.Round(AmountToDbl(p_hashVal.Item("AMOUNT").ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payee><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("BENEF_NAME").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("BENEF_NAME").ToString)
                End If
                p_hwdRjFile.Write("]]></payee>")
            Else
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("REFERENCE").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("REFERENCE").ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("CURRENCY_AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("CURRENCY_AMOUNT").ToString)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("AMOUNT").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(oCurrencyTools.FormatIsoAmount(p_hashVal.Item("CURRENCY_AMOUNT").ToString, Math.Round(AmountToDbl(p_hashVal.Item("AMOUNT").ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payor><![CDATA[")
                If String.IsNullOrEmpty(p_hashVal.Item("BENEF_NAME").ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_hashVal.Item("BENEF_NAME").ToString)
                End If
                p_hwdRjFile.Write("]]></payor>")
            End If
            p_hwdRjFile.WriteLine("</item>")
            oCurrencyTools = Nothing
            p_hwdRjFile.WriteLine("</rej>")
        Catch ex As Exception
            If Debug Then Console.WriteLine("Message : [{0}] StackTrace : [{1}]", ex.Message, ex.StackTrace)
            oCurrencyTools = Nothing
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3003.0]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3003.0]" & ex.Message)
            End If
        End Try




    End Sub

    Private Sub m_GenXmlRptRejet(ByVal p_intI As Integer, _
                                    ByRef p_objRs As ADODB.Recordset, _
                                    ByVal p_strMotif As String, _
                                    ByVal p_strErrDesc As String, _
                                    ByRef p_hwdRjFile As System.IO.StreamWriter, _
                                    ByVal p_strVirType As String)
        'Methode de generation pour le fichier rapport detaille sur les rejets à destination de la GED

        Dim strCurrency As String = ""

        Try
            If Debug Then Console.WriteLine("Motif : [{0}] Desc : [{1}]", p_strMotif, p_strErrDesc)
            If Not String.IsNullOrWhiteSpace(Id_Job) Then
                Dim dbConn As New ADODB.Connection
                Dim oCmd As New ADODB.Command
                Try
                    InitCommand(oCmd, True)
                    dbConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
                    dbConn.Open(AddExtraParameters(Dsn_Fi))
                    InitConnection(dbConn)
                    oCmd.ActiveConnection = dbConn

                    oCmd.CommandText = "UPDATE DTSPAYIMPXML SET VIRTMPERROR = ? WHERE IDTRSVIR = " & p_objRs.Fields("IDTRSVIR").Value.ToString()

                    oCmd.Parameters.Append(oCmd.CreateParameter("VIRTMPERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Integer.MaxValue, "{" & p_strMotif & "}{" & p_strErrDesc & "}"))
                    oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    oCmd.Parameters.Delete("VIRTMPERROR")

                    oCmd = Nothing
                    dbConn.Close()
                    dbConn = Nothing
                Catch ex As Exception
                    FreeDbContext(Nothing, oCmd, dbConn, 0)
                    If Not WriteStackTrace Then
                        WriteStackTrace = True
                        RaiseComException("[3003.3]" & ex.Message & "<!--" & ex.StackTrace & "-->")
                    Else
                        RaiseComException("[3003.3]" & ex.Message)
                    End If
                End Try
            End If
            If Not Gen_Rpt Then
                Return
            End If
            p_hwdRjFile.WriteLine("<rej>")
            p_hwdRjFile.WriteLine("<item m=""" & p_strMotif.ToString & """ r=""" & p_intI.ToString & """ id=""" & p_objRs.Fields("IDTRSVIR").Value.ToString & """>")
            p_hwdRjFile.WriteLine("<err><![CDATA[" & p_strErrDesc.ToString & "]]></err>")
            If p_intI Mod 2 = 0 Then
                p_hwdRjFile.WriteLine("<class>clsRqLstLight</class>")
            Else
                p_hwdRjFile.WriteLine("<class>clsRqLst</class>")
            End If


            If String.Compare(p_strVirType, "vts") = 0 OrElse String.Compare(p_strVirType, "vdom") = 0 OrElse String.Compare(p_strVirType, "vcom") = 0 OrElse String.Compare(p_strVirType, "vint") = 0 OrElse String.Compare(p_strVirType, "op") = 0 Then
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("REFERENCE").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("REFERENCE").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString()) Then
                    p_hwdRjFile.Write("?")
                Else
                    strCurrency = p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString()
                    p_hwdRjFile.Write(strCurrency)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("AMOUNT").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(FormatISOAmount(strCurrency, Math.Round(AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payee><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("PAYE").Value.ToString()) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("PAYE").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></payee>")
            ElseIf String.Compare(p_strVirType, "chq") = 0 Then
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("REFERENCE").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("REFERENCE").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString()) Then
                    p_hwdRjFile.Write("?")
                Else
                    strCurrency = p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString()
                    p_hwdRjFile.Write(strCurrency)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("AMOUNT").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(FormatISOAmount(strCurrency, Math.Round(AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payee><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("BENEF_NAME").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("BENEF_NAME").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></payee>")
            Else
                p_hwdRjFile.WriteLine("<ref><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("REFERENCE").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("REFERENCE").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></ref>")
                p_hwdRjFile.WriteLine("<cur><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    strCurrency = p_objRs.Fields("CURRENCY_AMOUNT").Value.ToString()
                    p_hwdRjFile.Write(strCurrency)
                End If
                p_hwdRjFile.Write("]]></cur>")
                p_hwdRjFile.WriteLine("<amount><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("AMOUNT").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(FormatISOAmount(strCurrency, Math.Round(AmountToDbl(p_objRs.Fields("AMOUNT").Value.ToString), 3)))
                End If
                p_hwdRjFile.Write("]]></amount>")
                p_hwdRjFile.WriteLine("<payor><![CDATA[")
                If String.IsNullOrEmpty(p_objRs.Fields("BENEF_NAME").Value.ToString) Then
                    p_hwdRjFile.Write("?")
                Else
                    p_hwdRjFile.Write(p_objRs.Fields("BENEF_NAME").Value.ToString)
                End If
                p_hwdRjFile.Write("]]></payor>")
            End If
            p_hwdRjFile.WriteLine("</item>")
            p_hwdRjFile.WriteLine("</rej>")
        Catch ex As Exception
            If Debug Then Console.WriteLine("Message : [{0}] StackTrace : [{1}]", ex.Message, ex.StackTrace)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3003.2]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3003.2]" & ex.Message)
            End If
        End Try

    End Sub

    Private Function m_CtrlMaxAmount(ByVal p_iVxdefaultmaxamount As Integer, _
                                                    ByVal p_strBankEmet As String, _
                                                    ByRef p_oCmd As ADODB.Command, _
                                                    ByRef p_strAmount As String) As Integer

        m_CtrlMaxAmount = 0
        Dim strSql As New System.Text.StringBuilder("", 512)
        Dim rs As ADODB.Recordset = Nothing
        Dim lngMaxAmount As Long = 0
        If p_iVxdefaultmaxamount > 0 Then
            strSql.Append("SELECT DTSPAYPAYINST.MAXAMOUNT, DTSPAYPAYINST.DEBCNTRY, DTSPAYPAYINST.DEBBIC FROM DTSPAYPAYINST, " & _
                          "(SELECT DTSPAYPARTIES.CODEPAYS,DTSPAYPARTIES.IDBIC from DTSPAYPARTIES " & _
                          "WHERE DTSPAYPARTIES.TYPE_PARTENAIRE = 1 AND DTSPAYPARTIES.VPNAME = " & _
                          "'")
            strSql.Append(p_strBankEmet.Replace("'", "''"))
            strSql.Append("') TAB " & _
                          "WHERE DTSPAYPAYINST.DEBCNTRY = TAB.CODEPAYS OR DTSPAYPAYINST.DEBBIC = TAB.IDBIC ORDER BY DTSPAYPAYINST.DEBCNTRY ASC, DTSPAYPAYINST.DEBBIC ASC")
            p_oCmd.CommandText = strSql.ToString

            rs = p_oCmd.Execute()
            strSql.Remove(0, strSql.Length)

            Try
                If Not rs.EOF Then
                    lngMaxAmount = CLng(rs.Fields("MAXAMOUNT").Value)
                Else
                    lngMaxAmount = 0
                End If
            Finally
                rs.Close()
                rs = Nothing
            End Try

            'test MAX AMOUNT
            If lngMaxAmount > 0 Then
                'controle MAXAMOUNT prioritaire
                If CLng(p_strAmount) > lngMaxAmount Then
                    Return 1
                End If
            Else
                'controle sur parametre gle
                If CLng(p_strAmount) > p_iVxdefaultmaxamount Then
                    Return 2
                End If

            End If
        Else
            Return 0
        End If

        End Function

    Private Function m_CtrlOpDate(ByVal p_strVal As String, _
                                ByRef p_oCmd As ADODB.Command, _
                                ByRef p_hashVal As Hashtable, _
                                ByVal p_i As Integer, _
                                ByRef p_hwdRjFile As System.IO.StreamWriter, _
                                ByVal p_strType As String) As Boolean

        m_CtrlOpDate = True
        If Not m_blnCtrlDateExec Then
            Return False
        End If
        Dim rs As ADODB.Recordset = Nothing
        Dim strSql As New System.Text.StringBuilder("", 512)
        Dim strDtRef As New System.Text.StringBuilder("", 50)
        Dim strYear As String = p_strVal.Substring(6, 4)
        Dim strMonth As String = p_strVal.Substring(0, 2)
        Dim strDay As String = p_strVal.Substring(3, 2)
        If Not (m_IsAsciiDigits(strYear) AndAlso m_IsAsciiDigits(strMonth) AndAlso m_IsAsciiDigits(strDay)) Then
            'Renvoi d'un rejet
            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", "", p_hwdRjFile, p_strType)
            'Aborter le traitement de la ligne
            Exit Function
        End If
        'Conversion de la date PMT_DATE au format SQLServer (pour un update)
        strDtRef.Append("{ts '")
        strDtRef.Append(strYear)
        strDtRef.Append("-")
        strDtRef.Append(strMonth)
        strDtRef.Append("-")
        strDtRef.Append(strDay)
        strDtRef.Append(" 00:00:00'}")

        Dim _strDateDuJour As String
        If Me.Dsn_FiType = ConnectionType.CT_Oracle Then 'Oracle
            _strDateDuJour = " trunc(sysdate) "
        ElseIf Me.Dsn_FiType = ConnectionType.CT_Redshift Then 'Redshift
            _strDateDuJour = " CURRENT_DATE "
        Else  'Sql Server
            _strDateDuJour = " CAST(FLOOR(CAST( getdate() AS float)) AS datetime) "
        End If

        strSql.Append("SELECT CASE WHEN ")
        strSql.Append(strDtRef.ToString)
        strSql.Append(" = ")
        strSql.Append(_strDateDuJour)
        strSql.Append(" THEN 1 " & _
                      "WHEN ")
        strSql.Append(strDtRef.ToString)
        strSql.Append("> ")
        strSql.Append(_strDateDuJour)
        strSql.Append(" THEN 2 ELSE 0 END AS VIR_MODE")
        If Me.Dsn_FiType = ConnectionType.CT_Oracle Then
            strSql.Append(" FROM DUAL")
        End If

        Try
            p_oCmd.CommandText = strSql.ToString
            rs = p_oCmd.Execute
            strSql.Remove(0, strSql.Length)
        Catch ex As Exception
            rs = Nothing
            'Renvoi d'un rejet
            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", ex.Message, p_hwdRjFile, p_strType)
            'Aborter le traitement de la ligne
            Exit Function
        End Try

        If CInt(rs.Fields("VIR_MODE").Value) = 1 Then
            p_hashVal.Item("VIR_MODE") = "1"
        ElseIf CInt(rs.Fields("VIR_MODE").Value) = 2 Then
            p_hashVal.Item("VIR_MODE") = "2"
        Else
            rs.Close()
            rs = Nothing
            'Renvoi d'un rejet
            m_GenXmlRptRejet(p_i, p_hashVal, "IDS_OPDATE_INF_DATE_J", "", p_hwdRjFile, p_strType)
            Exit Function
        End If
        rs.Close()
        rs = Nothing

        Return False
    End Function

    Private Shared Function m_IsAsciiDigits(ByVal p_str As String) As Boolean
        For Each c As Char In p_str
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    Private Sub m_CtrlII_urlvir(ByRef p_oCmd As ADODB.Command, _
                                   ByRef p_hashVal As Hashtable, _
                                   ByVal p_strVirType As String, _
                                   ByVal p_lngIdTrsVir As Long, _
                                   ByRef p_hwdRjFile As System.IO.StreamWriter, _
                                   ByRef p_blnSuccess As Boolean, _
                                   ByVal p_i As Integer)

        Dim iInsertCnt As Integer
        Dim rs As ADODB.Recordset = Nothing
        Dim strSql As New System.Text.StringBuilder("", 4096)
        Dim astrInsert() As String = Nothing

        Try
            strSql.Append("SELECT * FROM DTSPAYURLVIR_TMP WHERE IDTRSVIR = ")
            strSql.Append(p_hashVal.Item("IDTRSVIR").ToString)

            Try
                p_oCmd.CommandText = strSql.ToString
                rs = p_oCmd.Execute
                strSql.Remove(0, strSql.Length)
            Catch ex As Exception
                rs = Nothing
                'Renvoi d'un rejet
                m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", "", p_hwdRjFile, p_strVirType)
                'Positionner le flag de succes du traitement a FALSE
                p_blnSuccess = False
                'Aborter le traitement de la ligne
                Exit Sub
            End Try

            iInsertCnt = 0
            While Not rs.EOF
                ReDim Preserve astrInsert(iInsertCnt)
                strSql.Append("INSERT INTO DTSPAYURLVIR (IDTRSVIR,VPNAME,URLBASE,URLFILE) VALUES (")
                strSql.Append(p_lngIdTrsVir)
                strSql.Append(",'")
                strSql.Append(rs.Fields("VPNAME").Value.ToString.Replace("'", "''"))
                strSql.Append("','")
                strSql.Append(rs.Fields("URLBASE").Value.ToString.Replace("'", "''"))
                strSql.Append("','")
                strSql.Append(rs.Fields("URLFILE").Value.ToString.Replace("'", "''"))
                strSql.Append("')")
                astrInsert(iInsertCnt) = strSql.ToString
                strSql.Remove(0, strSql.Length)
                iInsertCnt += 1
                rs.MoveNext()
            End While

            rs.Close()
            rs = Nothing

            If astrInsert IsNot Nothing Then
                For iInsertCnt = 0 To astrInsert.Length - 1
                    Try
                        p_oCmd.CommandText = astrInsert(iInsertCnt)
                        p_oCmd.Execute(, , ADODB.ExecuteOptionEnum.adExecuteNoRecords)
                    Catch ex As Exception
                        'Renvoi d'un rejet
                        m_GenXmlRptRejet(p_i, p_hashVal, "IDS_ERREUR_DE_R", "", p_hwdRjFile, p_strVirType)
                        'Positionner le flag de succes du traitement a FALSE
                        p_blnSuccess = False
                        'Aborter le traitement de la ligne
                        Exit Sub
                    End Try
                Next
            End If

        Catch ex As Exception
            FreeDbContext(rs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[3060]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[3060]" & ex.Message)
            End If
        Finally
            If astrInsert IsNot Nothing Then
                Array.Clear(astrInsert, 0, astrInsert.Length)
                astrInsert = Nothing
            End If
            strSql = Nothing
        End Try

    End Sub

End Class

Imports System.Collections
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.XPath
Imports DTSCOMMONPAY.Common
Imports Microsoft.Win32
Imports SevenZip
Imports SevenZip.Run
Imports Sage.fcs.client
Public Class ImplMANAGEFILE
    Inherits ZALDALIN.BASE

    Private Shared m_objNavXmlDtsEdition As XPathNavigator = Nothing
    Private Shared m_objNavFcsClientConfig As XPathNavigator = Nothing
    Private Shared m_objNavPrepaMapping As XPathNavigator = Nothing
    Private m_strAcctOwner As String = ""
    Public HashSendFileCmd As Hashtable = New Hashtable(2)
    Public TransportWorkgroup As String = ""
    Private TransportToken As String = ""
    Public TransportUser As String = ""

    Public Sub New()
        If m_objNavFcsClientConfig Is Nothing Then
            Dim _wsInstallationPath As String = ""
            Dim _rkSub = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")
            If Not _rkSub Is Nothing Then
                _wsInstallationPath = _rkSub.GetValue("INSTALLPATH").ToString
                _rkSub.Close()
            End If
            If String.Compare(_wsInstallationPath.Substring(_wsInstallationPath.Length - 1, 1), "\") <> 0 Then
                _wsInstallationPath += "\"
            End If
            Dim _xmlConfigDocument As XPathDocument = New XPathDocument(_wsInstallationPath & "Sage.fcs.client.dll.config")
            m_objNavFcsClientConfig = _xmlConfigDocument.CreateNavigator()
        End If

        If m_objNavXmlDtsEdition Is Nothing Then
            Dim _wsInstallationPath As String = ""
            Dim _rkSub = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Common")
            If Not _rkSub Is Nothing Then
                _wsInstallationPath = _rkSub.GetValue("INSTALLPATH").ToString
                _rkSub.Close()
            End If
            If String.Compare(_wsInstallationPath.Substring(_wsInstallationPath.Length - 1, 1), "\") <> 0 Then
                _wsInstallationPath += "\"
            End If
            Dim _xmlConfigDocument As XPathDocument = New XPathDocument(_wsInstallationPath & "dts_editions.xml")
            m_objNavXmlDtsEdition = _xmlConfigDocument.CreateNavigator()
        End If

        If m_objNavPrepaMapping Is Nothing Then
            Dim _scriptProductPath As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Clint\Setting", False).GetValue("SCRIPT_PRODUCT").ToString
            Dim _xmlConfigDocument As XPathDocument = New XPathDocument(_scriptProductPath & "Common\Prepa_Mapping.xml")
            m_objNavPrepaMapping = _xmlConfigDocument.CreateNavigator()
        End If
    End Sub

    Public Sub New(ByVal p_objNavXmlWidget As XPathNavigator, ByVal p_strWidgetProfile As String, ByVal p_strWidgetInitCatalog As String, ByVal p_strLoggedUser As String)
        If Debug Then Console.WriteLine("Widgets PAYMANAGEFILE is working with " & p_strWidgetProfile & " profile.")

        If p_strWidgetProfile = "SELFWORKING" Then
            m_strAcctOwner = String.Format("SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE NOT IN (SELECT COMPTE FROM UM_PROFILES_ACCOUNT WHERE PROFILE_CODE IN (SELECT PROFILE_CODE FROM UM_USER_PROFILES WHERE USER_CODE = '{0}'))", If(p_strLoggedUser, "").Replace("'", "''"))
        Else
            Dim _nodeWidget As XPathNavigator = p_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'PAYMANAGEFILE']/model[@m = '" & p_strWidgetProfile & "']")
            If Not _nodeWidget Is Nothing Then
                If p_strWidgetInitCatalog.StartsWith("""") Then
                    m_strAcctOwner = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(_nodeWidget.SelectSingleNode("data/acctowner/ora").Value.ToString()))
                    m_strAcctOwner = m_strAcctOwner.Replace("$INITCATALOG$", p_strWidgetInitCatalog)
                    m_strAcctOwner = m_strAcctOwner.Replace("$UMUSER$", If(p_strLoggedUser, "").Replace("'", "''"))
                Else
                    m_strAcctOwner = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(_nodeWidget.SelectSingleNode("data/acctowner/sql").Value.ToString()))
                    m_strAcctOwner = m_strAcctOwner.Replace("$INITCATALOG$", p_strWidgetInitCatalog)
                    m_strAcctOwner = m_strAcctOwner.Replace("$UMUSER$", If(p_strLoggedUser, "").Replace("'", "''"))
                End If
            Else
                Throw New Exception("unknown widget model.")
            End If
        End If

        If m_objNavPrepaMapping Is Nothing Then
            Dim _scriptProductPath As String
            Using _rkSetting As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\RALDEVIO\Clint\Setting", False)
                _scriptProductPath = _rkSetting.GetValue("SCRIPT_PRODUCT").ToString
            End Using
            Dim _xmlConfigDocument As XPathDocument = New XPathDocument(_scriptProductPath & "Common\Prepa_Mapping.xml")
            m_objNavPrepaMapping = _xmlConfigDocument.CreateNavigator()
        End If

    End Sub

    Public Sub ParentDataList(ByRef p_iCount As Integer, ByRef p_oListParentFileData As List(Of DTSCOMMONPAY.MANAGEFILE.ParentFileData), ByVal p_oParentFileDataParams As DTSCOMMONPAY.MANAGEFILE.ParentFileDataParams)
        Dim CurCon As ADODB.Connection = New ADODB.Connection
        Dim CurCmd As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = New ADODB.Recordset
        Dim strFrom As String = "WHERE DTSAFBANKFILE.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILE.FILE_ID = '" & If(p_oParentFileDataParams.fileid, "").Replace("'", "''") & "'"
        Dim strOrderBy As String = ""
        Dim strSqlCmd As String = ""
        Dim strSqlCount As String = ""
        Dim strSortOrder As String = If(String.Equals(If(p_oParentFileDataParams.sortOrder, "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase), "DESC", "ASC")

        Try
            CurCon.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            CurCon.Open(Dsn_Fi)

            CurCmd.ActiveConnection = CurCon

            If p_oParentFileDataParams.sortedColumn = "REF" Then
                strOrderBy = "DTSAFBANKFILECP.CTL_REF_TRANS " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "PAYOR" Then
                strOrderBy = "DTSAFBANKFILECP.DEBTOR_NAME " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "ACCTDEB" Then
                strOrderBy = "DTSAFBANKFILECP.CTL_CPTDEBIT " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "PAYEE" Then
                strOrderBy = "DTSAFBANKFILECP.CREDITOR_NAME " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "ACCTPAYE" Then
                strOrderBy = "DTSAFBANKFILECP.CTL_CPTCREDIT " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "ACCTCREDCNTRY" Then
                strOrderBy = "DTSAFBANKFILECP.CREDITOR_COUNTRY " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "AMOUNT" Then
                strOrderBy = "DTSAFBANKFILECP.CTL_MONTANT " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "URGT" Then
                strOrderBy = "DTSAFBANKFILECP.CTL_URGENT " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "FEES" Then
                strOrderBy = "DTSAFBANKFILECP.FEES_IMPUTATION " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "MOTIF" Then
                strOrderBy = "DTSAFBANKFILECP.CREDITOR_MOTIF " & strSortOrder
            ElseIf p_oParentFileDataParams.sortedColumn = "ECOMOTIF" Then
                strOrderBy = "DTSAFBANKFILECP.MOTIF_ECO " & strSortOrder
            Else
                strOrderBy = "DTSAFBANKFILECP.CTL_EXEC_DATE " & strSortOrder
            End If

            If Not p_oParentFileDataParams.filter Is Nothing Then
                If Not String.IsNullOrEmpty(p_oParentFileDataParams.filter.where) Then strFrom = strFrom & p_oParentFileDataParams.filter.where

                If Not String.IsNullOrEmpty(p_oParentFileDataParams.filter.searchtrn) Then
                    If p_oParentFileDataParams.filter.searchtrn = "0" Then
                        strFrom = strFrom & " AND (SELECT DTSAFBANKFILEREJ.REJ_FILE_ID FROM DTSAFBANKFILEREJ WHERE DTSAFBANKFILEREJ.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILEREJ.HPNUM = DTSAFBANKFILECP.HPNUM AND DTSAFBANKFILEREJ.POSITION = DTSAFBANKFILECP.POSITION) IS NULL"
                    Else
                        strFrom = strFrom & " AND (SELECT DTSAFBANKFILEREJ.REJ_FILE_ID FROM DTSAFBANKFILEREJ WHERE DTSAFBANKFILEREJ.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILEREJ.HPNUM = DTSAFBANKFILECP.HPNUM AND DTSAFBANKFILEREJ.POSITION = DTSAFBANKFILECP.POSITION) IS NOT NULL"
                    End If
                End If
                If Not String.IsNullOrEmpty(p_oParentFileDataParams.filter.searchpayor) Then strFrom = strFrom & " AND DTSAFBANKFILECP.DEBTOR_NAME LIKE '%" & p_oParentFileDataParams.filter.searchpayor.Replace("'", "''") & "%'"
                If Not String.IsNullOrEmpty(p_oParentFileDataParams.filter.searchaccount) Then strFrom = strFrom & " AND DTSAFBANKFILECP.CTL_CPTDEBIT LIKE '%" & p_oParentFileDataParams.filter.searchaccount.Replace("'", "''") & "%'"
                If Not String.IsNullOrEmpty(p_oParentFileDataParams.filter.searchlinkfile) Then strFrom = strFrom & " AND (SELECT DTSAFBANKFILEREJ.REJ_FILE_ID FROM DTSAFBANKFILEREJ WHERE DTSAFBANKFILEREJ.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILEREJ.HPNUM = DTSAFBANKFILECP.HPNUM AND DTSAFBANKFILEREJ.POSITION = DTSAFBANKFILECP.POSITION) LIKE '%" & p_oParentFileDataParams.filter.searchlinkfile.Replace("'", "''") & "%'"
                If Not p_oParentFileDataParams.filter.searchexecdatefrom Is Nothing Then strFrom = strFrom & " AND DTSAFBANKFILECP.CTL_EXEC_DATE >= {ts '" & p_oParentFileDataParams.filter.searchexecdatefrom.Replace("'", "''") & " 00:00:00'} "
                If Not p_oParentFileDataParams.filter.searchexecdateto Is Nothing Then strFrom = strFrom & " AND DTSAFBANKFILECP.CTL_EXEC_DATE <= {ts '" & p_oParentFileDataParams.filter.searchexecdateto.Replace("'", "''") & " 00:00:00'} "
                If Not p_oParentFileDataParams.filter.searchpaye Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.CREDITOR_NAME like '%{0}%' ", p_oParentFileDataParams.filter.searchpaye.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.searchpayeaccount Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.CTL_CPTCREDIT like '%{0}%' ", p_oParentFileDataParams.filter.searchpayeaccount.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchtrnamount1type Is Nothing Then
                    If Not p_oParentFileDataParams.filter.filterTransaction.searchtrnamount2type Is Nothing Then
                        strFrom = strFrom & " AND DTSAFBANKFILECP.CTL_MONTANT " & AmountOperator(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount1type) & " " & AmountValue(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount1) & " AND DTSAFBANKFILECP.CTL_MONTANT " & AmountOperator(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount2type) & " " & AmountValue(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount2)
                    Else
                        strFrom = strFrom & " AND DTSAFBANKFILECP.CTL_MONTANT " & AmountOperator(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount1type) & " " & AmountValue(p_oParentFileDataParams.filter.filterTransaction.searchtrnamount1)
                    End If
                End If
                If Not p_oParentFileDataParams.filter.filterTransaction.searchdebbic Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.DEBTOR_BANK_BIC like '%{0}%' ", p_oParentFileDataParams.filter.filterTransaction.searchdebbic.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchtrnid Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.CTL_REF_TRANS like '%{0}%' ", p_oParentFileDataParams.filter.filterTransaction.searchtrnid.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchtrnamountcurr Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.CTL_DEVISE = '{0}' ", p_oParentFileDataParams.filter.filterTransaction.searchtrnamountcurr.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchurgent Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.CTL_URGENT = {0} ", Convert.ToInt32(p_oParentFileDataParams.filter.filterTransaction.searchurgent, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchmotif Is Nothing Then strFrom = strFrom & String.Format(" AND (DTSAFBANKFILECP.DEBTOR_MOTIF like '%{0}%' OR DTSAFBANKFILECP.CREDITOR_MOTIF like '%{0}%') ", p_oParentFileDataParams.filter.filterTransaction.searchmotif.Replace("'", "''"))
                If Not p_oParentFileDataParams.filter.filterTransaction.searchmotifeco Is Nothing Then strFrom = strFrom & String.Format(" AND DTSAFBANKFILECP.MOTIF_ECO like '%{0}%' ", p_oParentFileDataParams.filter.filterTransaction.searchmotifeco.Replace("'", "''"))
            End If

            If m_strAcctOwner <> "" Then strFrom = strFrom & " AND DTSAFBANKFILECP.LOCALACCOUNTID IN (" & m_strAcctOwner & ")"

            strSqlCount = "SELECT COUNT(*) AS CNT FROM DTSAFBANKFILE,DTSAFBANKFILECP " & strFrom
            CurCmd.CommandText = strSqlCount
            rs = CurCmd.Execute()
            If Not rs.EOF Then p_iCount = rs.Fields("CNT").Value
            rs.Close()
            rs = Nothing

            strSqlCmd = "SELECT ROW_NUMBER() OVER(ORDER BY " & strOrderBy & ") SQLROWNUM,DTSAFBANKFILECP.FILE_ID,DTSAFBANKFILECP.POSITION,DTSAFBANKFILECP.HPNUM,
                        DTSAFBANKFILECP.AFANOID, DTSAFBANKFILECP.AFANODESC, DTSAFBANKFILECP.CTL_REF_TRANS,DTSAFBANKFILECP.DEBTOR_NAME,
                        DTSAFBANKFILECP.CTL_CPTDEBIT,DTSAFBANKFILECP.CREDITOR_NAME,DTSAFBANKFILECP.CREDITOR_COUNTRY,DTSAFBANKFILECP.CREDITOR_BANK_COUNTRY,DTSAFBANKFILECP.CTL_EXEC_DATE,
                        DTSAFBANKFILECP.CTL_MONTANT,DTSAFBANKFILECP.CTL_DEVISE,DTSAFBANKFILECP.CTL_URGENT,DTSAFBANKFILECP.FEES_IMPUTATION,
                        DTSAFBANKFILECP.CREDITOR_MOTIF,DTSAFBANKFILECP.MOTIF_ECO,DTSAFBANKFILECP.CTL_CPTCREDIT,
                        (SELECT DTSAFBANKFILEREJ.REJ_FILE_ID FROM DTSAFBANKFILEREJ WHERE DTSAFBANKFILEREJ.FILE_ID = DTSAFBANKFILECP.FILE_ID AND DTSAFBANKFILEREJ.HPNUM = DTSAFBANKFILECP.HPNUM AND DTSAFBANKFILEREJ.POSITION = DTSAFBANKFILECP.POSITION) AS CHILDFILE
                        FROM DTSAFBANKFILE,DTSAFBANKFILECP " & strFrom
            CurCmd.CommandText = "SELECT * FROM (" & strSqlCmd & ") TAB WHERE TAB.SQLROWNUM BETWEEN " & (((p_oParentFileDataParams.currentPage - 1) * p_oParentFileDataParams.pageSize) + 1).ToString & " AND " & (p_oParentFileDataParams.currentPage * p_oParentFileDataParams.pageSize).ToString

            rs = CurCmd.Execute()
            While Not rs.EOF
                Dim myParentFileData As New DTSCOMMONPAY.MANAGEFILE.ParentFileData
                myParentFileData.fileid = rs.Fields("FILE_ID").Value.ToString.TrimEnd
                myParentFileData.position = rs.Fields("POSITION").Value
                myParentFileData.hpnum = rs.Fields("HPNUM").Value.ToString
                myParentFileData.afanoid = If(rs.Fields("AFANOID").Value Is DBNull.Value, 0, rs.Fields("AFANOID").Value)
                myParentFileData.afanodesc = If(rs.Fields("AFANODESC").Value Is DBNull.Value, "", rs.Fields("AFANODESC").Value.ToString)
                myParentFileData.ctlreftrans = If(rs.Fields("CTL_REF_TRANS").Value Is DBNull.Value, "", rs.Fields("CTL_REF_TRANS").Value.ToString)
                myParentFileData.debtorname = If(rs.Fields("DEBTOR_NAME").Value Is DBNull.Value, "", rs.Fields("DEBTOR_NAME").Value.ToString)
                myParentFileData.ctlcptdebit = If(rs.Fields("CTL_CPTDEBIT").Value Is DBNull.Value, "", rs.Fields("CTL_CPTDEBIT").Value.ToString)
                myParentFileData.creditorname = If(rs.Fields("CREDITOR_NAME").Value Is DBNull.Value, "", rs.Fields("CREDITOR_NAME").Value.ToString)
                myParentFileData.ctlcptcredit = If(rs.Fields("CTL_CPTCREDIT").Value Is DBNull.Value, "", rs.Fields("CTL_CPTCREDIT").Value.ToString)
                myParentFileData.creditorcountry = If(rs.Fields("CREDITOR_COUNTRY").Value Is DBNull.Value, "", rs.Fields("CREDITOR_COUNTRY").Value.ToString)
                myParentFileData.creditorbankcountry = If(rs.Fields("CREDITOR_BANK_COUNTRY").Value Is DBNull.Value, "", rs.Fields("CREDITOR_BANK_COUNTRY").Value.ToString)
                myParentFileData.ctlexecdate = If(rs.Fields("CTL_EXEC_DATE").Value Is DBNull.Value, "", CType(rs.Fields("CTL_EXEC_DATE").Value, Date).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture))
                myParentFileData.ctlmontant = If(rs.Fields("CTL_MONTANT").Value Is DBNull.Value, "", CType(rs.Fields("CTL_MONTANT").Value, Double).ToString(System.Globalization.CultureInfo.InvariantCulture))
                myParentFileData.ctldevise = If(rs.Fields("CTL_DEVISE").Value Is DBNull.Value, "", rs.Fields("CTL_DEVISE").Value.ToString)
                myParentFileData.ctlurgent = If(rs.Fields("CTL_URGENT").Value Is DBNull.Value, 0, rs.Fields("CTL_URGENT").Value)
                myParentFileData.feesimputation = If(rs.Fields("FEES_IMPUTATION").Value Is DBNull.Value, "", rs.Fields("FEES_IMPUTATION").Value.ToString)
                myParentFileData.creditormotif = If(rs.Fields("CREDITOR_MOTIF").Value Is DBNull.Value, "", rs.Fields("CREDITOR_MOTIF").Value.ToString)
                myParentFileData.linkfileid = If(rs.Fields("CHILDFILE").Value Is DBNull.Value, "", rs.Fields("CHILDFILE").Value.ToString)
                myParentFileData.motifeco = If(rs.Fields("MOTIF_ECO").Value Is DBNull.Value, "", rs.Fields("MOTIF_ECO").Value.ToString)
                p_oListParentFileData.Add(myParentFileData)
                rs.MoveNext()
            End While
            rs.Close()
            rs = Nothing
            CurCmd = Nothing
            CurCon.Close()
            CurCon = Nothing
        Catch ex As Exception
            Call FreeDbContext(rs, CurCmd, CurCon, 0)
            Throw ex
        End Try
    End Sub

    Private Shared Function AmountOperator(ByVal p_objType As Object) As String
        Dim _op As String = Convert.ToString(p_objType).Trim()
        Select Case _op
            Case "=", "<>", "!=", "<", "<=", ">", ">="
                Return _op
        End Select
        Throw New ArgumentException("invalid amount comparison.")
    End Function

    Private Shared Function AmountValue(ByVal p_objValue As Object) As String
        Return Convert.ToDouble(p_objValue, System.Globalization.CultureInfo.InvariantCulture).ToString("R", System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

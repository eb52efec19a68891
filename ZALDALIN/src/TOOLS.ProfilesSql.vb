Imports System.Text
Imports ADODB

''' <summary>
''' TOOLS: profile values, user settings and the SQL pieces the Impl classes build their queries
''' with. The database type follows Dsn_FiType: 1 SQL Server, 2 Oracle (MariaDB takes this branch),
''' 3 MySQL.
''' </summary>
Partial Public Class TOOLS

#Region "Profils"

    ' Variables des profils deja lus par cet objet (cle : DSN + profil, puis nom de variable):
    Private m_dicProfils As New Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Value of the variable p_strKey of the payment profile p_strProfil, read from PROFIL_PAY_VAR
    ''' (PROFORMNAME, VARNAME, VARVALUE) on p_strDsn, or on the Dsn_Fi of the object when p_strDsn
    ''' is empty. The variables of a profile are read once per object. Without a row, or without a
    ''' readable table, the caller's default is returned. A value read is converted to the type of
    ''' the default (Integer, Boolean ...) when it can be. p_strSvc, the service name, does not
    ''' select anything: the profile name is unique.
    ''' </summary>
    Public Function GetValueProfilEx(ByVal p_strSvc As String, ByVal p_strDsn As String, ByVal p_strProfil As String, ByVal p_strKey As String, Optional ByVal p_objDefault As Object = "") As Object
        Dim l_strDsn As String = p_strDsn
        Dim l_dicVars As Dictionary(Of String, String) = Nothing
        Dim l_strValue As String = Nothing
        Dim l_strProfil As String = If(p_strProfil, "").Trim()

        If String.IsNullOrEmpty(l_strDsn) AndAlso TypeOf Me Is BASE Then
            l_strDsn = CType(Me, BASE).Dsn_Fi
        End If
        If String.IsNullOrEmpty(l_strDsn) OrElse String.IsNullOrEmpty(p_strKey) Then Return p_objDefault

        If Not m_dicProfils.TryGetValue(l_strDsn & ControlChars.NullChar & l_strProfil, l_dicVars) Then
            l_dicVars = m_LoadProfil(l_strDsn, l_strProfil)
            m_dicProfils(l_strDsn & ControlChars.NullChar & l_strProfil) = l_dicVars
        End If
        If Not l_dicVars.TryGetValue(p_strKey, l_strValue) OrElse l_strValue Is Nothing Then Return p_objDefault

        Try
            If TypeOf p_objDefault Is Boolean Then
                Select Case l_strValue.Trim().ToUpperInvariant()
                    Case "YES", "TRUE", "1", "OUI"
                        Return True
                    Case Else
                        Return False
                End Select
            ElseIf TypeOf p_objDefault Is Integer Then
                Return CInt(l_strValue)
            ElseIf TypeOf p_objDefault Is Short Then
                Return CShort(l_strValue)
            ElseIf TypeOf p_objDefault Is Long Then
                Return CLng(l_strValue)
            ElseIf TypeOf p_objDefault Is Double Then
                Return CDbl(l_strValue)
            End If
        Catch ex As Exception
            Return p_objDefault
        End Try

        Return l_strValue
    End Function

    ''' <summary>
    ''' Variables of a profile (names compared without case); none when they cannot be read.
    ''' </summary>
    Private Function m_LoadProfil(ByVal p_strDsn As String, ByVal p_strProfil As String) As Dictionary(Of String, String)
        Dim l_dicVars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim l_oConn As New ADODB.Connection
        Dim l_oCmd As New ADODB.Command
        Dim l_oRs As ADODB.Recordset

        Try
            l_oConn.CursorLocation = CursorLocationEnum.adUseClient
            l_oConn.Open(p_strDsn)
            l_oCmd.ActiveConnection = l_oConn
            l_oCmd.CommandText = "SELECT VARNAME, VARVALUE FROM PROFIL_PAY_VAR WHERE PROFORMNAME = ?"
            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("PROFORMNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, p_strProfil))
            l_oRs = l_oCmd.Execute()
            Do While Not l_oRs.EOF
                If Not IsDBNull(l_oRs.Fields(0).Value) Then
                    l_dicVars(l_oRs.Fields(0).Value.ToString().Trim()) = If(IsDBNull(l_oRs.Fields(1).Value), Nothing, l_oRs.Fields(1).Value.ToString())
                End If
                l_oRs.MoveNext()
            Loop
            l_oRs.Close()
        Catch ex As Exception
            Trace.TraceWarning("GetValueProfilEx [{0}] : {1}", p_strProfil, ex.Message)
        Finally
            If l_oConn.State = ObjectStateEnum.adStateOpen Then l_oConn.Close()
        End Try

        Return l_dicVars
    End Function

    ''' <summary>
    ''' Locale (LCID) of the current thread, as the native call of the same name gives it.
    ''' </summary>
    Public Function GetThreadLocale() As Integer
        Return Threading.Thread.CurrentThread.CurrentCulture.LCID
    End Function

    ''' <summary>
    ''' Primary language id of a user (UM_USERS.LANG, written in hexadecimal: "0C" French, "09"
    ''' English), 0 when the user or the language is unknown.
    ''' </summary>
    Public Function GetUsrLang(ByVal p_strVuName As String, ByRef p_oCmd As ADODB.Command) As Short
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset
        Dim l_iLang As Short = 0

        l_oCmdP.CommandText = "SELECT LANG FROM UM_USERS WHERE USER_CODE = ?"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("USER_CODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strVuName, "")))
        l_oRs = l_oCmdP.Execute()
        If Not l_oRs.EOF AndAlso Not IsDBNull(l_oRs.Fields(0).Value) Then
            Short.TryParse(l_oRs.Fields(0).Value.ToString().Trim(), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, l_iLang)
        End If
        l_oRs.Close()

        Return l_iLang
    End Function

    ''' <summary>
    ''' Display options of the list p_strLst of the service p_strSvc for the entity, read from
    ''' OPTVIEWLIST (SERVICE, LIST, VPNAME, DIRTYREAD, ONLYSEARCH): p_blnDirtyRead lets the list be
    ''' read without locks, p_blnOnlySearch shows it only after a search. Without a row both are
    ''' False.
    ''' </summary>
    Public Sub OptionViewList(ByVal p_strSvc As String, ByVal p_strLst As String, ByVal p_strVpName As String, ByRef p_oCmd As ADODB.Command, ByRef p_blnDirtyRead As Boolean, ByRef p_blnOnlySearch As Boolean)
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset

        p_blnDirtyRead = False
        p_blnOnlySearch = False

        l_oCmdP.CommandText = "SELECT DIRTYREAD, ONLYSEARCH FROM OPTVIEWLIST WHERE SERVICE = ? AND LIST = ? AND VPNAME = ?"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("SERVICE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 32, If(p_strSvc, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("LIST", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 32, If(p_strLst, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strVpName, "")))
        l_oRs = l_oCmdP.Execute()
        If Not l_oRs.EOF Then
            p_blnDirtyRead = (Not IsDBNull(l_oRs.Fields("DIRTYREAD").Value)) AndAlso CInt(l_oRs.Fields("DIRTYREAD").Value) = 1
            p_blnOnlySearch = (Not IsDBNull(l_oRs.Fields("ONLYSEARCH").Value)) AndAlso CInt(l_oRs.Fields("ONLYSEARCH").Value) = 1
        End If
        l_oRs.Close()
    End Sub

    ''' <summary>
    ''' True when the entity has the module p_strModule (PAYMDTE: the mandates), read from
    ''' ENTITEMODULE (VPNAME, MODULE).
    ''' </summary>
    Public Function IsMdtAccess(ByVal p_strEntity As String, ByRef p_oCmd As ADODB.Command, ByVal p_strModule As String) As Boolean
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset
        Dim l_blnRet As Boolean = False

        l_oCmdP.CommandText = "SELECT COUNT(*) AS CNT FROM ENTITEMODULE WHERE VPNAME = ? AND MODULE = ?"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strEntity, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("MODULE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 32, If(p_strModule, "")))
        l_oRs = l_oCmdP.Execute()
        If Not l_oRs.EOF Then l_blnRet = CInt(l_oRs.Fields("CNT").Value) > 0
        l_oRs.Close()

        Return l_blnRet
    End Function

    ''' <summary>
    ''' Type of an entity (ENTITE.TYPE_PARTENAIRE), -1 when the entity is unknown.
    ''' </summary>
    Public Function GetEntityType(ByRef p_oCmd As ADODB.Command, ByVal p_strEntity As String) As Short
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset
        Dim l_iRet As Short = -1

        l_oCmdP.CommandText = "SELECT TYPE_PARTENAIRE FROM ENTITE WHERE VPNAME = ?"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strEntity, "")))
        l_oRs = l_oCmdP.Execute()
        If Not l_oRs.EOF AndAlso Not IsDBNull(l_oRs.Fields(0).Value) Then l_iRet = CShort(l_oRs.Fields(0).Value)
        l_oRs.Close()

        Return l_iRet
    End Function

    ''' <summary>
    ''' Sets (p_blnSet True) or clears the work-type bit p_iType in the flags given to the format
    ''' engine.
    ''' </summary>
    Public Sub UpdateWorkType(ByRef p_iFlags As Integer, ByVal p_iType As Integer, ByVal p_blnSet As Boolean)
        Dim l_iBit As Integer = 1 << p_iType
        If p_blnSet Then
            p_iFlags = p_iFlags Or l_iBit
        Else
            p_iFlags = p_iFlags And Not l_iBit
        End If
    End Sub
#End Region

#Region "Commandes"

    ''' <summary>
    ''' A command of its own on the connection (and so in the transaction) of p_oCmd, so that the
    ''' parameters of a helper never mix with those the caller has put on p_oCmd.
    ''' </summary>
    Protected Function m_NewCommand(ByVal p_oCmd As ADODB.Command) As ADODB.Command
        Dim l_oCmd As New ADODB.Command
        l_oCmd.ActiveConnection = p_oCmd.ActiveConnection
        l_oCmd.CommandTimeout = p_oCmd.CommandTimeout
        Return l_oCmd
    End Function
#End Region

#Region "Pagination"

    ''' <summary>
    ''' One page of a query that has no ORDER BY yet: ordered by p_strOrderBy, then limited by the
    ''' dialect of p_iDsnType (1 SQL Server and 2 Oracle: OFFSET ... ROWS FETCH NEXT ... ROWS ONLY;
    ''' 3 MySQL: LIMIT ... OFFSET ...). Without a page size the whole ordered query is returned.
    ''' </summary>
    Public Function LimiteRow(ByVal p_strSql As String, ByVal p_strPageSize As String, ByVal p_strCurrentPage As String, ByVal p_strOrderBy As String, ByVal p_iDsnType As Integer) As String
        Dim l_strSql As String = p_strSql
        If Not String.IsNullOrEmpty(p_strOrderBy) Then
            l_strSql = l_strSql & " ORDER BY " & p_strOrderBy
        End If
        Return LimitSql(l_strSql, p_strPageSize, p_strCurrentPage, p_iDsnType)
    End Function

    ''' <summary>
    ''' One page of an ordered query (see LimiteRow).
    ''' </summary>
    Public Function LimitSql(ByVal p_strSql As String, ByVal p_strPageSize As String, ByVal p_strCurrentPage As String, ByVal p_iDsnType As Integer) As String
        Dim l_lngPageSize As Long = 0
        Dim l_lngCurrentPage As Long = 1
        Dim l_lngOffset As Long

        If String.IsNullOrEmpty(p_strPageSize) OrElse Not Long.TryParse(p_strPageSize, l_lngPageSize) OrElse l_lngPageSize <= 0 Then
            Return p_strSql
        End If
        If Not String.IsNullOrEmpty(p_strCurrentPage) Then Long.TryParse(p_strCurrentPage, l_lngCurrentPage)
        If l_lngCurrentPage < 1 Then l_lngCurrentPage = 1
        l_lngOffset = (l_lngCurrentPage - 1) * l_lngPageSize

        If p_iDsnType = 3 Then
            Return p_strSql & " LIMIT " & l_lngPageSize.ToString() & " OFFSET " & l_lngOffset.ToString()
        End If
        Return p_strSql & " OFFSET " & l_lngOffset.ToString() & " ROWS FETCH NEXT " & l_lngPageSize.ToString() & " ROWS ONLY"
    End Function
#End Region

#Region "Clauses SQL"

    ''' <summary>
    ''' Condition on the transaction categories (table alias p_strTab) an entity may use for the
    ''' type p_strVirType. Payment orders (type 7) use the categories of the central entity
    ''' p_strCPEntityName: those reserved to it (RESCP = 1) when the entity is the CP itself
    ''' (p_iCpType = 1), else the shared ones (RESCP = 0) the entity has access to
    ''' (ORDERPAYACCESS). Any other type uses the entity's own categories. One condition, in
    ''' brackets, without a leading AND.
    ''' </summary>
    Public Function GetCatTransPayClauseForOp(ByVal p_strVirType As String, ByVal p_strTab As String, ByVal p_iCpType As Short, ByVal p_strCPEntityName As String, ByVal p_strEntityName As String) As String
        Dim l_sb As New StringBuilder("(", 256)

        If String.Compare(p_strVirType, "7") = 0 Then
            If p_iCpType = 1 Then
                l_sb.Append(p_strTab) : l_sb.Append(".RESCP = 1 AND ")
                l_sb.Append(p_strTab) : l_sb.Append(".VPNAME = '") : l_sb.Append(Replace(p_strCPEntityName, "'", "''")) : l_sb.Append("'")
            Else
                l_sb.Append(p_strTab) : l_sb.Append(".RESCP = 0 AND ")
                l_sb.Append(p_strTab) : l_sb.Append(".VPNAME = '") : l_sb.Append(Replace(p_strCPEntityName, "'", "''")) : l_sb.Append("' AND ")
                l_sb.Append(p_strTab) : l_sb.Append(".IDCAT IN (SELECT IDCAT FROM ORDERPAYACCESS WHERE VPNAME = '")
                l_sb.Append(Replace(p_strEntityName, "'", "''")) : l_sb.Append("')")
            End If
        Else
            l_sb.Append(p_strTab) : l_sb.Append(".VPNAME = '") : l_sb.Append(Replace(p_strEntityName, "'", "''")) : l_sb.Append("'")
        End If
        l_sb.Append(")")

        Return l_sb.ToString()
    End Function

    ''' <summary>
    ''' Comma-separated, quoted list of the countries of the SEPA zone, for an IN (...) clause.
    ''' </summary>
    Public Function GetSEPAZoneSQLList() As String
        Dim l_sb As New StringBuilder("", 512)
        For Each l_strCty As String In m_arrSEPAZone
            If l_sb.Length > 0 Then l_sb.Append(",")
            l_sb.Append("'") : l_sb.Append(l_strCty) : l_sb.Append("'")
        Next
        Return l_sb.ToString()
    End Function

    ' Colonnes du beneficiaire affichees dans les listes (infobulle de paiement):
    Private Shared ReadOnly m_arrBenefInfoFields As String() = {"BENEF_COUNTRY", "BENEF_BANK_NAME", "BENEF_BANK_COUNTRY", "BENEF_BIC_CODE", "BENEF_RIB_TYPE", "BENEF_RIB", "BENEF_TOWN", "BENEF_BANK_TOWN"}

    ''' <summary>
    ''' Select list of the beneficiary columns shown in the lists (alias BENEFINFO); GetXmlBenefInfo
    ''' reads them back as the last columns of the row.
    ''' </summary>
    Public Function GetFieldBenefInfo(ByVal p_strField As String) As String
        Dim l_sb As New StringBuilder("", 256)
        For Each l_strCol As String In m_arrBenefInfoFields
            If l_sb.Length > 0 Then l_sb.Append(",")
            l_sb.Append("BENEFINFO.") : l_sb.Append(l_strCol)
        Next
        Return l_sb.ToString()
    End Function

    ''' <summary>
    ''' Join of the beneficiary named by VIR.p_strField: a beneficiary of the entity itself when it
    ''' is the central entity (p_iCpType = 1), else one of its central entity (ENTITE.NAME_CP).
    ''' </summary>
    Public Function GetLeftOuterJoinBenefInfo(ByVal p_strField As String, ByVal p_iCpType As Short) As String
        If p_iCpType = 1 Then
            Return " LEFT OUTER JOIN BENEF BENEFINFO ON BENEFINFO.BENEF_NAME = VIR." & p_strField & " AND BENEFINFO.VPNAME = VIR.VPNAME "
        End If
        Return " LEFT OUTER JOIN BENEF BENEFINFO ON BENEFINFO.BENEF_NAME = VIR." & p_strField & " AND BENEFINFO.VPNAME = (SELECT ENTITE.NAME_CP FROM ENTITE WHERE ENTITE.VPNAME = VIR.VPNAME) "
    End Function

    ''' <summary>
    ''' &lt;FormatToolTipPay&gt; block of row p_iRow, from the beneficiary columns that
    ''' GetFieldBenefInfo put at the end of the row.
    ''' </summary>
    Public Function GetXmlBenefInfo(ByRef p_arrValues As Array, ByVal p_iRow As Integer) As String
        Dim l_sb As New StringBuilder("<FormatToolTipPay>", 512)
        Dim l_iFirst As Integer = p_arrValues.GetLength(0) - m_arrBenefInfoFields.Length
        For l_iI As Integer = 0 To m_arrBenefInfoFields.Length - 1
            Dim l_objVal As Object = p_arrValues.GetValue(l_iFirst + l_iI, p_iRow)
            Dim l_strVal As String = If(l_objVal Is Nothing OrElse IsDBNull(l_objVal), "", l_objVal.ToString().Trim())
            Dim l_strTag As String = m_arrBenefInfoFields(l_iI).ToLowerInvariant()
            If l_strTag = "benef_country" OrElse l_strTag = "benef_bank_country" Then
                l_strVal = GetCountryNameFromCountryCode(l_strVal)
            End If
            l_sb.Append("<") : l_sb.Append(l_strTag) : l_sb.Append("><![CDATA[")
            l_sb.Append(l_strVal)
            l_sb.Append("]]></") : l_sb.Append(l_strTag) : l_sb.Append(">")
        Next
        l_sb.Append("</FormatToolTipPay>")
        Return l_sb.ToString()
    End Function

    ''' <summary>
    ''' Appends to p_sbJoins the conditions of the elements of the filter p_iFilter (ELEMENTPAY
    ''' rows of FILTERPAY), each as " AND condition": the condition is the SELECTION of the
    ''' element, placed inside the template p_htJoins gives for its TYPE (in place of its
    ''' *$*EXCEPT*$* marker) when there is one. Filter 0 adds nothing.
    ''' </summary>
    Public Sub FormatRequestWithException(ByRef p_oCmd As ADODB.Command, ByVal p_iFilter As Integer, ByRef p_sbJoins As StringBuilder, ByRef p_htJoins As Hashtable)
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset

        If p_iFilter = 0 Then Return

        l_oCmdP.CommandText = "SELECT SELECTION, NATURE, TYPE FROM FILTERPAY, ELEMENTPAY WHERE FILTERPAY.IDFILTER = ELEMENTPAY.IDFILTER AND ELEMENTPAY.IDFILTER = ?"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("IDFILTER", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4, p_iFilter))
        l_oRs = l_oCmdP.Execute()
        Do While Not l_oRs.EOF
            Dim l_strSel As String = If(IsDBNull(l_oRs.Fields("SELECTION").Value), "", l_oRs.Fields("SELECTION").Value.ToString().Trim())
            Dim l_strType As String = If(IsDBNull(l_oRs.Fields("TYPE").Value), "", l_oRs.Fields("TYPE").Value.ToString().Trim())
            If l_strSel <> "" Then
                p_sbJoins.Append(" AND ")
                If p_htJoins IsNot Nothing AndAlso p_htJoins.ContainsKey(l_strType) Then
                    p_sbJoins.Append(p_htJoins(l_strType).ToString().Replace("*$*EXCEPT*$*", l_strSel))
                Else
                    p_sbJoins.Append(l_strSel)
                End If
            End If
            l_oRs.MoveNext()
        Loop
        l_oRs.Close()
    End Sub
#End Region

#Region "Listes (parametrage)"

    ''' <summary>
    ''' &lt;lstschema&gt; of the distribution schemas of the entity for the data type.
    ''' </summary>
    Public Sub GetLstSchemaRp(ByRef p_oCmd As ADODB.Command, ByRef p_sbXml As StringBuilder, ByVal p_strEntity As String, ByVal p_strDataType As String)
        m_AppendList(p_oCmd, p_sbXml, "lstschema", "SELECT IDSCH, LIBELLE FROM RP_SCHEMA WHERE VPNAME = ? AND VIR_TYPE = ? ORDER BY LIBELLE", New Object() {p_strEntity, p_strDataType})
    End Sub

    ''' <summary>
    ''' &lt;lstfilter&gt; of the filters of the entity for the data type and level.
    ''' </summary>
    Public Sub GetFilterPay(ByRef p_oCmd As ADODB.Command, ByRef p_sbXml As StringBuilder, ByVal p_strEntity As String, ByVal p_strUser As String, ByVal p_strDataType As String, ByVal p_strIdCatLst As String, ByVal p_strLevel As String)
        m_AppendList(p_oCmd, p_sbXml, "lstfilter", "SELECT IDFILTER, LABEL FROM FILTERPAY WHERE VPNAME = ? AND TYPETRANS = ? AND FILTERLEVEL = ? ORDER BY LABEL", New Object() {p_strEntity, p_strDataType, p_strLevel})
    End Sub

    ''' <summary>
    ''' &lt;lstmodel&gt; of the export models (PATTERNEXP) of the entity for the data type.
    ''' </summary>
    Public Sub GetModelPay(ByRef p_oCmd As ADODB.Command, ByRef p_sbXml As StringBuilder, ByVal p_strEntity As String, ByVal p_strUser As String, ByVal p_strTypeData As String, ByVal p_strDataType As String)
        m_AppendList(p_oCmd, p_sbXml, "lstmodel", "SELECT PID, LABEL FROM PATTERNEXP WHERE VPNAME = ? AND TYPEDATA = ? AND TYPETRANS = ? ORDER BY LABEL", New Object() {p_strEntity, p_strTypeData, p_strDataType})
    End Sub

    ''' <summary>
    ''' Base URLs of the service (URL: IDURL, URLBASE, SERVICE, VPNAME), one page of them after
    ''' the pagination block.
    ''' </summary>
    Public Function ListBaseUrl(ByRef p_oCmd As ADODB.Command, ByVal p_strSvc As String, ByVal p_strEntity As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String, ByVal p_iDsnType As Integer) As String
        Dim l_sb As New StringBuilder("", 1024)
        Dim l_oRs As ADODB.Recordset
        Dim l_strFilter As String = " FROM URL WHERE SERVICE = '" & Replace(p_strSvc, "'", "''") & "' AND VPNAME = '" & Replace(p_strEntity, "'", "''") & "'"

        l_sb.Append(GetPagination(p_strCurrentPage, p_strPageSize, "SELECT COUNT(*) AS NUMELMNT" & l_strFilter, p_oCmd, ""))
        p_oCmd.CommandText = LimiteRow("SELECT IDURL, URLBASE" & l_strFilter, If(String.IsNullOrEmpty(p_strPageSize), "20", p_strPageSize), p_strCurrentPage, "URLBASE", p_iDsnType)
        l_oRs = p_oCmd.Execute()
        l_sb.Append("<lsturl>")
        Do While Not l_oRs.EOF
            l_sb.Append("<row><id>") : l_sb.Append(l_oRs.Fields("IDURL").Value.ToString())
            l_sb.Append("</id><url><![CDATA[") : l_sb.Append(l_oRs.Fields("URLBASE").Value.ToString())
            l_sb.Append("]]></url></row>")
            l_oRs.MoveNext()
        Loop
        l_oRs.Close()
        l_sb.Append("</lsturl>")

        Return l_sb.ToString()
    End Function

    Public Sub CreateBaseUrl(ByRef p_oCmd As ADODB.Command, ByVal p_strUrl As String, ByVal p_strSvc As String, ByVal p_strEntity As String)
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        l_oCmdP.CommandText = "INSERT INTO URL (URLBASE, SERVICE, VPNAME) VALUES (?, ?, ?)"
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("URLBASE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 1024, If(p_strUrl, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("SERVICE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 32, If(p_strSvc, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("VPNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strEntity, "")))
        l_oCmdP.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
    End Sub

    ''' <summary>
    ''' Deletes the selected base URLs (selection protocol of goAsyncMode) inside a transaction of
    ''' p_oConn; p_iRowsDel receives the number of rows deleted. Returns True.
    ''' </summary>
    Public Function DeleteBaseUrl(ByRef p_oCmd As ADODB.Command, ByRef p_oConn As ADODB.Connection, ByRef p_iRowsDel As Integer, ByVal p_strRef As String, ByVal p_strRefRmv As String, ByVal p_strRefAll As String, ByVal p_strRefRq As String, ByVal p_strSvc As String, ByVal p_strEntity As String) As Boolean
        Dim l_sbIds As New StringBuilder("", 1024)
        Dim l_arrIds As String() = Nothing
        Dim l_objCnt As Object = Nothing
        Dim l_sbSql As New StringBuilder("DELETE FROM URL WHERE SERVICE = '", 1024)

        goAsyncMode(p_strRefAll, p_strRefRq, p_strRefRmv, p_strRef, l_sbIds, l_arrIds, p_oCmd, "URL", "URL.IDURL", "", False)

        l_sbSql.Append(Replace(p_strSvc, "'", "''")) : l_sbSql.Append("' AND VPNAME = '") : l_sbSql.Append(Replace(p_strEntity, "'", "''")) : l_sbSql.Append("'")
        If String.Compare(p_strRefAll, "ALL") = 0 Then
            If l_sbIds.Length > 0 Then
                l_sbSql.Append(" AND IDURL NOT IN (") : l_sbSql.Append(l_sbIds.ToString()) : l_sbSql.Append(")")
            End If
        Else
            Dim l_sbIn As New StringBuilder("", 1024)
            For l_iI As Integer = 1 To If(l_arrIds Is Nothing, 0, l_arrIds.Length - 1)
                If l_sbIn.Length > 0 Then l_sbIn.Append(",")
                l_sbIn.Append(m_SqlNumber(l_arrIds(l_iI).Substring(l_arrIds(l_iI).IndexOf("="c) + 1)))
            Next
            If l_sbIn.Length = 0 Then
                p_iRowsDel = 0
                Return True
            End If
            l_sbSql.Append(" AND IDURL IN (") : l_sbSql.Append(l_sbIn.ToString()) : l_sbSql.Append(")")
        End If

        p_oConn.BeginTrans()
        p_oCmd.CommandText = l_sbSql.ToString()
        p_oCmd.Execute(l_objCnt, , ExecuteOptionEnum.adExecuteNoRecords)
        p_oConn.CommitTrans()
        p_iRowsDel = CInt(l_objCnt)

        Return True
    End Function

    Private Sub m_AppendList(ByRef p_oCmd As ADODB.Command, ByRef p_sbXml As StringBuilder, ByVal p_strTag As String, ByVal p_strSql As String, ByVal p_arrParams As Object())
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_oRs As ADODB.Recordset
        Dim l_iI As Integer

        l_oCmdP.CommandText = p_strSql
        For l_iI = 0 To p_arrParams.Length - 1
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("P" & l_iI.ToString(), DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, If(p_arrParams(l_iI), "").ToString()))
        Next
        l_oRs = l_oCmdP.Execute()
        p_sbXml.Append("<") : p_sbXml.Append(p_strTag) : p_sbXml.Append(">")
        Do While Not l_oRs.EOF
            p_sbXml.Append("<row><id>") : p_sbXml.Append(l_oRs.Fields(0).Value.ToString())
            p_sbXml.Append("</id><label><![CDATA[") : p_sbXml.Append(If(IsDBNull(l_oRs.Fields(1).Value), "", l_oRs.Fields(1).Value.ToString().Trim()))
            p_sbXml.Append("]]></label></row>")
            l_oRs.MoveNext()
        Loop
        l_oRs.Close()
        p_sbXml.Append("</") : p_sbXml.Append(p_strTag) : p_sbXml.Append(">")
    End Sub

#End Region

#Region "Statuts"

    ''' <summary>
    ''' Adds a status row to the status table p_strTable (DTSPAYSTATUS_VIR, ORDERPAYSTATUS ...):
    ''' order, status, date, user, and the optional account, amount, currency, operation date,
    ''' cause text and cause id (empty = NULL).
    ''' </summary>
    Public Sub UpdateTableStatus(ByRef p_oCmd As ADODB.Command, ByVal p_strIdTrs As String, ByVal p_strStatus As String, ByVal p_strVuName As String, ByVal p_strFullVuName As String, ByVal p_strAcctFrom As String, ByVal p_strAmount As String, ByVal p_strCurrency As String, ByVal p_strOpDate As String, ByVal p_strCause As String, ByVal p_strTable As String, ByVal p_strIdCause As String)
        Dim l_oCmdP As ADODB.Command = m_NewCommand(p_oCmd)
        Dim l_sbCols As New StringBuilder("IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME", 256)
        Dim l_sbVals As New StringBuilder("?,?,{fn now()},?,?", 128)

        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("IDTRSVIR", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 19, CDec(p_strIdTrs)))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("STATUS", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4, CInt(p_strStatus)))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("STATUS_VUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 128, If(p_strVuName, "")))
        l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("STATUS_FULLVUNAME", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 256, If(p_strFullVuName, "")))

        If Not String.IsNullOrEmpty(p_strAcctFrom) Then
            l_sbCols.Append(",ACCT_FROM") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("ACCT_FROM", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 64, p_strAcctFrom))
        End If
        If Not String.IsNullOrEmpty(p_strAmount) Then
            l_sbCols.Append(",AMOUNT") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("AMOUNT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 19, CDec(AmountToDbl(p_strAmount))))
        End If
        If Not String.IsNullOrEmpty(p_strCurrency) Then
            l_sbCols.Append(",CURRENCY_AMOUNT") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("CURRENCY_AMOUNT", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 3, p_strCurrency))
        End If
        If Not String.IsNullOrEmpty(p_strOpDate) Then
            l_sbCols.Append(",OP_DATE") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("OP_DATE", DataTypeEnum.adDBTimeStamp, ParameterDirectionEnum.adParamInput, 8, CStrToDate(p_strOpDate, GetThreadLocale(), "/"c)))
        End If
        If Not String.IsNullOrEmpty(p_strCause) Then
            l_sbCols.Append(",CAUSE") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("CAUSE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, p_strCause.Length), p_strCause))
        End If
        If Not String.IsNullOrEmpty(p_strIdCause) Then
            l_sbCols.Append(",IDCAUSE") : l_sbVals.Append(",?")
            l_oCmdP.Parameters.Append(l_oCmdP.CreateParameter("IDCAUSE", DataTypeEnum.adInteger, ParameterDirectionEnum.adParamInput, 4, CInt(p_strIdCause)))
        End If

        l_oCmdP.CommandText = "INSERT INTO " & p_strTable & " (" & l_sbCols.ToString() & ") VALUES (" & l_sbVals.ToString() & ")"
        l_oCmdP.Execute(, , ExecuteOptionEnum.adExecuteNoRecords)
    End Sub
#End Region

#Region "Recordset vers XML / JSON / Hashtable"

    ''' <summary>
    ''' Appends the current row of p_oRs as &lt;column&gt;value&lt;/column&gt; elements (names in
    ''' lower case, values XML-encoded, or in CDATA when p_blnCData, or in base64 when p_blnBase64).
    ''' </summary>
    Public Sub DbDataBinding(ByRef p_sbXml As StringBuilder, ByRef p_oRs As ADODB.Recordset, ByVal p_blnCData As Boolean, ByVal p_blnBase64 As Boolean)
        For l_iI As Integer = 0 To p_oRs.Fields.Count - 1
            Dim l_strName As String = p_oRs.Fields(l_iI).Name.ToLowerInvariant()
            Dim l_objVal As Object = p_oRs.Fields(l_iI).Value
            Dim l_strVal As String = If(l_objVal Is Nothing OrElse IsDBNull(l_objVal), "", l_objVal.ToString().Trim())
            p_sbXml.Append("<") : p_sbXml.Append(l_strName) : p_sbXml.Append(">")
            If p_blnBase64 Then
                p_sbXml.Append(TxtToBase64(l_strVal))
            ElseIf p_blnCData Then
                p_sbXml.Append("<![CDATA[") : p_sbXml.Append(l_strVal) : p_sbXml.Append("]]>")
            Else
                p_sbXml.Append(XmlEncode(l_strVal))
            End If
            p_sbXml.Append("</") : p_sbXml.Append(l_strName) : p_sbXml.Append(">")
        Next
    End Sub

    ''' <summary>
    ''' Appends the current row of p_oRs as "column":"value" members (names in lower case). With
    ''' p_blnSkipRowNum the paging column SQLROWNUM is left out.
    ''' </summary>
    Public Sub DbDataBindingJSON(ByRef p_sbJson As StringBuilder, ByRef p_oRs As ADODB.Recordset, ByVal p_blnCData As Boolean, ByVal p_blnBase64 As Boolean, ByVal p_blnSkipRowNum As Boolean)
        Dim l_blnFirst As Boolean = True
        For l_iI As Integer = 0 To p_oRs.Fields.Count - 1
            Dim l_strName As String = p_oRs.Fields(l_iI).Name
            If p_blnSkipRowNum AndAlso String.Compare(l_strName, "SQLROWNUM", True) = 0 Then Continue For
            Dim l_objVal As Object = p_oRs.Fields(l_iI).Value
            Dim l_strVal As String = If(l_objVal Is Nothing OrElse IsDBNull(l_objVal), "", l_objVal.ToString().Trim())
            If Not l_blnFirst Then p_sbJson.Append(",")
            l_blnFirst = False
            p_sbJson.Append("""") : p_sbJson.Append(l_strName.ToLowerInvariant()) : p_sbJson.Append(""":""")
            p_sbJson.Append(If(p_blnBase64, TxtToBase64(l_strVal), JSONEncode(l_strVal)))
            p_sbJson.Append("""")
        Next
    End Sub

    ''' <summary>
    ''' Copies the current row of p_oRs into p_htValues (column → value, DBNull as "", dates as
    ''' MM/dd/yyyy, with HH:mm:ss unless at midnight, as a date converts to text) and the column
    ''' types into p_htTypes (STRING, INTEGER, DATE), both keyed by the upper-case column name. p_iRow, the row number of the caller's loop, changes nothing.
    ''' </summary>
    Public Sub SetDataToHash(ByRef p_htValues As Hashtable, ByRef p_htTypes As Hashtable, ByRef p_oRs As ADODB.Recordset, ByVal p_iRow As Integer)
        For l_iI As Integer = 0 To p_oRs.Fields.Count - 1
            Dim l_strName As String = p_oRs.Fields(l_iI).Name.ToUpperInvariant()
            Dim l_objVal As Object = p_oRs.Fields(l_iI).Value
            Dim l_strVal As String
            If l_objVal Is Nothing OrElse IsDBNull(l_objVal) Then
                l_strVal = ""
            ElseIf TypeOf l_objVal Is Date Then
                l_strVal = CDate(l_objVal).ToString(If(CDate(l_objVal).TimeOfDay = TimeSpan.Zero, "MM/dd/yyyy", "MM/dd/yyyy HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
            Else
                l_strVal = l_objVal.ToString().Trim()
            End If
            p_htValues(l_strName) = l_strVal
            If p_htTypes IsNot Nothing AndAlso Not p_htTypes.ContainsKey(l_strName) Then
                Select Case p_oRs.Fields(l_iI).Type
                    Case DataTypeEnum.adInteger, DataTypeEnum.adNumeric, DataTypeEnum.adBoolean
                        p_htTypes.Add(l_strName, "INTEGER")
                    Case DataTypeEnum.adDBDate, DataTypeEnum.adDBTimeStamp
                        p_htTypes.Add(l_strName, "DATE")
                    Case Else
                        p_htTypes.Add(l_strName, "STRING")
                End Select
            End If
        Next
    End Sub
#End Region

End Class

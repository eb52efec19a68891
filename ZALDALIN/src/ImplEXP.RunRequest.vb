Imports ADODB
Imports System.IO
Imports System.Text

Partial Public Class ImplEXP
    Inherits BASE

#Region "Private Function/Sub"

    ''' <summary>
    ''' Builds one SQL query chosen by the TYPETRANS value in p_oValues, runs it on the shared ADODB
    ''' command and streams the result set into the open writer as a &lt;rows&gt; block, then a
    ''' &lt;colspan&gt; element, then, when typetransact is set, a &lt;remises&gt; summary from
    ''' m_GetRemiseId. Transfer-style types delegate query text to the m_GetSql* helpers after
    ''' m_InitSqlField has split the field list, and may first call m_GetFactVir with the same
    ''' writer and command. Other types assemble their SELECT inline, always filtering on the quoted
    ''' entity name and appending p_strConstraint straight after that WHERE clause, so the
    ''' constraint must be empty or begin with a connector such as AND. Column names are mapped to
    ''' XML column indexes through p_HashXmlId, and failures are reported through RaiseComException
    ''' with code 9007.
    ''' </summary>
    Private Sub m_RunRequest(ByRef p_hwdXmlFile As StreamWriter, ByVal p_strConstraint As String, ByVal p_strField As String, ByVal p_strXmlId As String, ByRef p_HashXmlId As Hashtable, ByRef p_oCmd As Command, ByRef p_oValues As REQUESTDATA)
        Dim l_oRs As Recordset = Nothing
        Dim l_sbSql As New StringBuilder("", 2048)
        Dim l_sbSelect As New StringBuilder("", 1024)
        Dim l_sbField As New StringBuilder("", 1024)
        Dim intIndex As Integer
        Dim l_blnHaveIdTrsVir As Boolean = False
        Dim l_blnHaveRemiseId As Boolean = False
        Dim l_strTable As String = ""
        Dim l_strJoin As String = ""
        Dim l_strOrder As String = ""
        Dim l_strField As String = ""
        ' Single quotes are doubled so the entity and user names can be embedded inside the SQL
        ' string literals built below without ending the literal early.
        Dim l_strEntity As String = Replace(Entity_Name, "'", "''")
        Dim l_strUser As String = Replace(User_Name, "'", "''")
        Try
            ' The REMISE join fragments are prepared only when typetransact is non-blank and
            ' TYPETRANS is not 7; in every other case the four strings stay empty and the queries
            ' below carry no REMISE table, join or ordering.
            If Not p_oValues.Item("typetransact") Is Nothing AndAlso String.Compare(p_oValues.Item("TYPETRANS").ToString(), "7") <> 0 AndAlso _
                                                                 Not String.IsNullOrEmpty(p_oValues.Item("typetransact").ToString().Trim()) Then
                l_strField = "REMISE.IDREMISE"
                l_strTable = " ,REMISE "
                l_strJoin = " AND VIR.IDREMISE = REMISE.IDREMISE "
                ' The trailing comma is required because every query that uses l_strOrder appends
                ' a further sort key after it, for example "REMISE.IDREMISE ASC, VIR.IDTRSVIR
                ' ASC", which keeps rows grouped by remise.
                l_strOrder = " REMISE.IDREMISE ASC, "
            End If
            'VIRCPTEACPTE
            If String.Compare(p_oValues.Item("TYPETRANS").ToString(), "1") = 0 Then
                ' m_InitSqlField fills l_sbSelect with the text passed to the SQL builder and may
                ' put text in l_sbField; only when l_sbField ends up non-empty is m_GetFactVir
                ' called.
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                l_sbSql.Append(Me.m_GetSqlVircpteacpte(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder))
                ' m_GetFactVir receives the same writer and command and runs before the main query
                ' is executed at the end of the chain, so anything it writes lands ahead of the
                ' <rows> block, and CommandText is only set afterwards.
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "1", p_oCmd)
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "2") = 0 Then
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                l_sbSql.Append(Me.m_GetSqlVirdom(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder))
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "2", p_oCmd)
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "3") = 0 Then
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                l_sbSql.Append(Me.m_GetSqlVirint(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder))
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "3", p_oCmd)
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "4") = 0 Then
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                l_sbSql.Append(Me.m_GetSqlVircom(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder))
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "4", p_oCmd)
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "5") = 0 Then
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                l_sbSql.Append(Me.m_GetSqlChq(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder))
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "5", p_oCmd)
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "6") = 0 Then
                ' Type 6 has no helper and builds its query inline, selecting the caller's field
                ' list as given rather than going through m_InitSqlField.
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM CPTE CPTE_PAYE,AGENCE AG_PAYE,VIR,SIGN_ENT ENT_PAYE,CAT_TRANS_PAY ")
                l_sbSql.Append(l_strTable) ' IDREMISE PART for JOIN for REMISE 
                l_sbSql.Append(",")
                ' Whatever GetBenefTable returns must expose a BENEF alias, because the WHERE
                ' clause below joins on BENEF.IS_TIERS_OCC, BENEF.BENEF_NAME and BENEF.VPNAME.
                l_sbSql.Append(Me.GetBenefTable())
                l_sbSql.Append(" WHERE CPTE_PAYE.CODEAGENCE = AG_PAYE.CODEAGENCE AND CPTE_PAYE.COMPTE = VIR.ACCT_FROM AND {fn rtrim(ENT_PAYE.VPNAME)} = {fn rtrim(VIR.PAYE)} AND VIR.IS_BENEF_NAME_TIERS_OCC = BENEF.IS_TIERS_OCC AND VIR.BENEF_NAME = BENEF.BENEF_NAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 6 AND BENEF.VPNAME = '" & l_strEntity & "'")
                l_sbSql.Append(l_strJoin) ' IDREMISE PART for JOIN for REMISE
                ' Paying accounts must be active and appear in USCPT or AMITIE for the current
                ' user name; the UNION merges both lists into one IN set.
                l_sbSql.Append(" AND CPTE_PAYE.COMPTE_ACTIF = 1 AND CPTE_PAYE.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
                l_sbSql.Append(l_strUser)
                l_sbSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
                l_sbSql.Append(l_strUser)
                l_sbSql.Append("' )")
                ' Categories listed in AUTOACCTRANS for this user are excluded, and the category
                ' must also be of TYPETRANS 6 for this entity.
                l_sbSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
                l_sbSql.Append(l_strUser)
                l_sbSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=6 and CAT_TRANS_PAY.VPNAME='")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("'")
                ' A transfer passes this test when its beneficiary name is null or empty, when the
                ' beneficiary belongs to no group, when its group is not listed in AUTOACCBENE for
                ' the user, or when IS_BENEF_NAME_TIERS_OCC is 1 regardless of the name.
                l_sbSql.Append(" and ( (VIR.BENEF_NAME is null or VIR.BENEF_NAME='' or VIR.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & l_strEntity & "' where BENEF.VPNAME='" & l_strEntity & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
                l_sbSql.Append(l_strUser)
                l_sbSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("')) OR VIR.IS_BENEF_NAME_TIERS_OCC = 1 )")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(l_strOrder)
                l_sbSql.Append(" VIR.IDTRSVIR ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "0") = 0 OrElse String.Compare(p_oValues.Item("TYPETRANS").ToString(), "-5") = 0 Then
                ' Types 0 and -5 share one query over BENEF alone, using the same group-based
                ' beneficiary filter as type 6 but without the null or flagged exceptions.
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM BENEF WHERE BENEF.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("'")
                l_sbSql.Append(" and (BENEF.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & l_strEntity & "' where BENEF.VPNAME='" & l_strEntity & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
                l_sbSql.Append(l_strUser)
                l_sbSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("'))")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" BENEF.BENEF_NAME ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "-2") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM MANDAT ")
                l_sbSql.Append(" WHERE MANDAT.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' ")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" MANDAT.IDMANDAT ASC")

            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "20") = 0 Then
                ' The MANDATHST join keeps only the newest history row per mandate: the subquery
                ' takes MAX(IDMANDATHST) per IDMANDAT within the entity, so a mandate with history
                ' rows 3, 7 and 9 joins only row 9. Left joins keep mandates that have no match.
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM MANDAT ")
                l_sbSql.Append(" LEFT OUTER JOIN ENTITE ON MANDAT.PAYE = ENTITE.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN SIGN_ENT ON SIGN_ENT.VPNAME = ENTITE.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MANDAT.PAYEUR AND BENEF.VPNAME = MANDAT.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN MANDATHST ON MANDATHST.IDMANDAT = MANDAT.IDMANDAT AND MANDATHST.IDMANDATHST IN (SELECT MDTLASTMDF.IDMANDATHST FROM (SELECT MAX(IDMANDATHST) AS IDMANDATHST,IDMANDAT FROM MANDATHST WHERE MANDATHST.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' GROUP BY IDMANDAT) MDTLASTMDF)")
                l_sbSql.Append(" WHERE MANDAT.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' ")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" MANDAT.IDMANDAT ASC")

            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "-4") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM ICS ")
                l_sbSql.Append(" WHERE ")
                ' Entity_Type of -1 means it is not yet known; it is fetched once through
                ' GetEntityType and stored on the instance, so later calls reuse the cached value.
                If Me.Entity_Type = -1 Then Me.Entity_Type = MyBase.GetEntityType(p_oCmd, Entity_Name)
                ' For Entity_Type 2 the ICS rows of entities whose ATTACH_ENTITY is this entity
                ' are included as well as the entity's own rows.
                If Me.Entity_Type = 2 Then
                    l_sbSql.Append(" ( ICS.VPNAME = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("')) ")
                Else
                    l_sbSql.Append(" ICS.VPNAME = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("' ")
                End If
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" ICS.IDICS ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "3000") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM ICS ")
                l_sbSql.Append(" LEFT OUTER JOIN ENTITE ON ICS.CREAN = ENTITE.VPNAME")
                l_sbSql.Append(" WHERE ")
                ' Same lazy lookup of Entity_Type as the -4 branch; whichever branch runs first
                ' caches the value for the other.
                If Me.Entity_Type = -1 Then Me.Entity_Type = MyBase.GetEntityType(p_oCmd, Entity_Name)
                If Me.Entity_Type = 2 Then
                    l_sbSql.Append(" ( ICS.VPNAME = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("' OR ICS.VPNAME in (SELECT VPNAME FROM ENTITE WHERE ATTACH_ENTITY = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("')) ")
                Else
                    l_sbSql.Append(" ICS.VPNAME = '")
                    l_sbSql.Append(l_strEntity)
                    l_sbSql.Append("' ")
                End If
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" ICS.IDICS ASC")

            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "-3") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM MDTMASTER")
                l_sbSql.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
                l_sbSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
                l_sbSql.Append(" WHERE MDTMASTER.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' ")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" MDTMASTER.IDMANDAT ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "3001") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM MDTMASTER")
                l_sbSql.Append(" LEFT OUTER JOIN ENTITE ON MDTMASTER.PAYE = ENTITE.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN SIGN_ENT ON MDTMASTER.PAYE = SIGN_ENT.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN ICS ON MDTMASTER.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTMASTER.IDICS")
                l_sbSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTMASTER.PAYEUR AND BENEF.VPNAME = MDTMASTER.VPNAME")
                ' MDTEUTILSDDLAST is left-joined on entity and mandate id, so a mandate with no
                ' matching row still appears with nulls in those columns.
                l_sbSql.Append(" LEFT OUTER JOIN MDTEUTILSDDLAST ON MDTEUTILSDDLAST.VPNAME = MDTMASTER.VPNAME AND MDTEUTILSDDLAST.IDMANDAT = MDTMASTER.IDMANDAT")
                l_sbSql.Append(" WHERE MDTMASTER.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' ")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                l_sbSql.Append(" MDTMASTER.IDMANDAT ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "3002") = 0 Then
                l_sbSql.Append("SELECT ")
                l_sbSql.Append(p_strField)
                l_sbSql.Append(" FROM MDTEUTILSDD ")
                l_sbSql.Append(" LEFT OUTER JOIN BENEF ON BENEF.BENEF_NAME = MDTEUTILSDD.PAYEUR AND BENEF.VPNAME = MDTEUTILSDD.VPNAME")
                l_sbSql.Append(" LEFT OUTER JOIN ICS ON MDTEUTILSDD.VPNAME = ICS.VPNAME AND ICS.IDICS = MDTEUTILSDD.IDICS")
                l_sbSql.Append(" WHERE MDTEUTILSDD.VPNAME = '")
                l_sbSql.Append(l_strEntity)
                l_sbSql.Append("' ")
                l_sbSql.Append(p_strConstraint)
                l_sbSql.Append(" ORDER BY ")
                ' Unlike the other mandate queries, rows here are sorted by DATEUTIL rather than
                ' by mandate id.
                l_sbSql.Append(" MDTEUTILSDD.DATEUTIL ASC")
            ElseIf String.Compare(p_oValues.Item("TYPETRANS").ToString(), "7") = 0 Then
                Call m_InitSqlField(l_sbSelect, l_sbField, l_strField, p_strField)
                ' m_GetSqlOp also receives the command, unlike the other m_GetSql* helpers.
                ' Because type 7 is excluded at the top, the REMISE fragments are always empty
                ' here.
                l_sbSql.Append(Me.m_GetSqlOp(l_sbSelect.ToString(), p_strConstraint, 1, l_strTable, l_strJoin, l_strOrder, p_oCmd))
                If l_sbField.Length <> 0 Then m_GetFactVir(l_sbField.ToString(), p_strConstraint, l_strTable, l_strJoin, l_strOrder, p_hwdXmlFile, p_HashXmlId, "7", p_oCmd)
            Else
                ' An unrecognised TYPETRANS returns without writing anything to the writer, not
                ' even <colspan> or <remises>; the Finally block still runs.
                Exit Sub
            End If


            ' CommandText is overwritten on the shared command, so any text left by m_GetFactVir,
            ' GetEntityType or m_GetSqlOp is replaced here.
            p_oCmd.CommandText = l_sbSql.ToString

            l_oRs = p_oCmd.Execute

            ' An empty result writes no <rows> element at all, but the <colspan> element below is
            ' still emitted.
            If Not l_oRs.EOF Then
                'XML TRANSLATION PART
                'XML LINE
                p_hwdXmlFile.Write("<rows>")
                ' The first row always has id 1 and carries p_strXmlId written verbatim, with no
                ' CDATA wrapping, so the caller must pass well-formed markup.
                p_hwdXmlFile.Write("<row id=""1"">")
                p_hwdXmlFile.Write(p_strXmlId)
                p_hwdXmlFile.Write("</row>")
                While Not l_oRs.EOF
                    p_hwdXmlFile.Write("<row>")
                    ' Both flags are reset per record so that each output row gets at most one
                    ' IDTRSVIR column and one IDREMISE column. For fields IDTRSVIR, AMOUNT,
                    ' IDTRSVIR the row gets col i=2, the AMOUNT column, and the second IDTRSVIR is
                    ' skipped.
                    l_blnHaveIdTrsVir = False
                    l_blnHaveRemiseId = False
                    For intIndex = 0 To l_oRs.Fields.Count - 1
                        ' The field name is upper-cased before comparing, so idtrsvir or IdTrsVir
                        ' are also caught and given the fixed column index 2.
                        If String.Compare(l_oRs.Fields(intIndex).Name.ToUpper, "IDTRSVIR") = 0 Then
                            If Not l_blnHaveIdTrsVir Then
                                p_hwdXmlFile.Write("<col i=""2""><![CDATA[")
                                p_hwdXmlFile.Write(l_oRs.Fields(intIndex).Value.ToString)
                                p_hwdXmlFile.Write("]]></col>")
                                l_blnHaveIdTrsVir = True
                            End If
                        ElseIf String.Compare(l_oRs.Fields(intIndex).Name.ToUpper(), "IDREMISE") = 0 Then
                            If Not l_blnHaveRemiseId Then
                                ' The remise id always goes to the fixed column index 146,
                                ' independent of p_HashXmlId.
                                p_hwdXmlFile.Write("<col i=""146""><![CDATA[")
                                p_hwdXmlFile.Write(l_oRs.Fields(intIndex).Value.ToString)
                                p_hwdXmlFile.Write("]]></col>")
                                l_blnHaveRemiseId = True
                            End If
                        Else
                            p_hwdXmlFile.Write("<col i=""")
                            ' Every other field name must be a key of p_HashXmlId exactly as the
                            ' recordset reports it; a missing key makes Item return Nothing,
                            ' ToString then throws, and the error surfaces as a 9007 exception.
                            p_hwdXmlFile.Write(p_HashXmlId.Item(l_oRs.Fields(intIndex).Name).ToString)
                            p_hwdXmlFile.Write("""><![CDATA[")
                            ' A database null value converts to an empty string through ToString,
                            ' so a null column becomes an empty CDATA section.
                            p_hwdXmlFile.Write(l_oRs.Fields(intIndex).Value.ToString)
                            p_hwdXmlFile.Write("]]></col>")
                        End If
                    Next
                    p_hwdXmlFile.Write("</row>")
                    l_oRs.MoveNext()
                End While
                p_hwdXmlFile.Write("</rows>")
            End If
            l_oRs.Close()
            l_oRs = Nothing

            ' m_blnHaveColFact and m_intCol are class fields, not local state; when the flag is
            ' set one extra column is counted, for example m_intCol 5 gives a colspan of 6.
            If m_blnHaveColFact Then
                p_hwdXmlFile.Write("<colspan>")
                p_hwdXmlFile.Write((m_intCol + 1).ToString)
                p_hwdXmlFile.Write("</colspan>")
            Else
                p_hwdXmlFile.Write("<colspan>")
                p_hwdXmlFile.Write((m_intCol).ToString)
                p_hwdXmlFile.Write("</colspan>")
            End If

            ' This test leaves out the TYPETRANS check made at the top, so the remise summary is
            ' also written for type 7 even though no REMISE join was added to its query.
            If Not p_oValues.Item("typetransact") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues.Item("typetransact").ToString().Trim()) Then
                Call m_GetRemiseId(p_strConstraint, p_hwdXmlFile, p_oCmd, p_oValues)
            End If

        Catch ex As Exception
            ' The recordset is released before raising, since the COM exception leaves the method
            ' and the Close above would otherwise be skipped.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            ' WriteStackTrace is shared instance state: only the first error adds the stack trace
            ' inside an XML comment, and later errors report the message alone.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[9007]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[9007]" & ex.Message)
            End If
        Finally
            l_sbSql = Nothing
            l_sbSelect = Nothing
            l_sbField = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes a &lt;remises&gt; block with one row per REMISE id linked to VIR rows of the current
    ''' TYPETRANS and entity, sorted by id, each giving the id, the summed AMOUNT and the count of
    ''' transfers, as unlabelled columns in that order. For remise 4 holding two transfers of 10 and
    ''' 15 the row reads 4, 25, 2.
    ''' </summary>
    Private Sub m_GetRemiseId(ByVal p_strWhere As String, ByRef p_hwdXmlFile As StreamWriter, ByRef p_oCmd As Command, ByRef p_oValues As REQUESTDATA)
        Dim l_oRs As Recordset = Nothing
        Dim l_sbSql As New StringBuilder("", 1024)
        Dim intIndex As Integer

        Try
            l_sbSql.Append(" SELECT DISTINCT(REMISE.IDREMISE), SUM(VIR.AMOUNT), COUNT(VIR.IDTRSVIR) FROM REMISE, VIR WHERE REMISE.IDREMISE = VIR.IDREMISE AND VIR.VIR_TYPE = ")
            ' TYPETRANS is inserted unquoted, so it must be a numeric value for the comparison
            ' with VIR_TYPE to parse.
            l_sbSql.Append(p_oValues.Item("TYPETRANS").ToString)
            l_sbSql.Append(" AND VIR.VPNAME = '")
            l_sbSql.Append(Replace(Entity_Name, "'", "''"))
            l_sbSql.Append("'")
            ' p_strWhere is the same constraint used by the main query and is appended after the
            ' entity filter, so it has to continue that WHERE clause and can only refer to columns
            ' reachable from REMISE and VIR.
            l_sbSql.Append(p_strWhere)
            l_sbSql.Append(" GROUP BY REMISE.IDREMISE ORDER BY REMISE.IDREMISE ASC")
            ' Reusing the caller's command replaces the CommandText of the main query, which has
            ' already been executed and closed by this point.
            p_oCmd.CommandText = l_sbSql.ToString

            l_oRs = p_oCmd.Execute()

            ' The <remises> element is written even when no remise matches, giving an empty
            ' <remises></remises> pair.
            p_hwdXmlFile.Write("<remises>")
            If Not l_oRs.EOF Then
                While Not l_oRs.EOF
                    p_hwdXmlFile.Write("<row>")
                    For intIndex = 0 To l_oRs.Fields.Count - 1
                        ' Columns carry no index attribute; readers must rely on position: remise
                        ' id first, then the sum, then the count.
                        p_hwdXmlFile.Write("<col><![CDATA[")
                        p_hwdXmlFile.Write(l_oRs.Fields(intIndex).Value.ToString)
                        p_hwdXmlFile.Write("]]></col>")
                    Next
                    p_hwdXmlFile.Write("</row>")
                    l_oRs.MoveNext()
                End While
            End If
            p_hwdXmlFile.Write("</remises>")
            l_oRs.Close()
            l_oRs = Nothing
            l_sbSql = Nothing

        Catch ex As Exception
            l_sbSql = Nothing
            ' Errors from this summary use code 9008 so they can be told apart from the main
            ' query's 9007, and they follow the same one-time stack trace rule.
            FreeDbContext(l_oRs, Nothing, Nothing, 0)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[9008]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[9008]" & ex.Message)
            End If
        End Try
    End Sub
#End Region

End Class

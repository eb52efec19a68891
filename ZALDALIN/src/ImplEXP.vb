' Builds the text of SELECT statements that list transfer records of several kinds (VIR_TYPE 1 to
' 5 in VIR, and 7 in ORDERPAYDATA) that the current user is allowed to see. Every builder appends
' the same pieces in the same order: the caller's field list, a fixed FROM list that joins
' FACT_VIRCOM unless p_intFact is 1, the caller's extra tables, fixed join conditions, the
' caller's WHERE fragment, account and category access filters keyed on User_Name and Entity_Name,
' the caller's constraint, and an ORDER BY ending in VIR.IDTRSVIR. Values read from User_Name,
' Entity_Name and CP_Name go through m_SqlLiteral, while the caller's fragments are inserted
' exactly as given. Each builder returns the finished string to its caller.
Imports System.Text
Imports ADODB

Partial Public Class ImplEXP
    Inherits ZALDALIN.BASE
    Protected m_intCol As Short = 0
    Protected m_blnHaveColFact As Boolean = False
    Protected m_strVirTab As String = ""
    Protected m_strStatusTab As String = ""
    ''' <summary>
    ''' These capacities are only starting sizes; each Hashtable grows as entries are added.
    ''' </summary>
    Protected m_HashTransco As New Hashtable(10)
    Protected m_HashProfil As New Hashtable(50)

    ''' <summary>
    ''' Builds the query for VIR_TYPE 1 transfers. Both ends are accounts held at the bank, so CPTE,
    ''' AGENCE and SIGN_ENT are each joined twice, under PAYEUR aliases for the debited side and
    ''' PAYE aliases for the credited side. p_strField is placed after SELECT distinct and must be a
    ''' valid column list over these aliases.
    ''' </summary>
    Private Function m_GetSqlVircpteacpte(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String) As String
        ' 4096 is only the initial capacity; the builder grows past it when the fragments are
        ' longer.
        Dim l_strSql As New StringBuilder("", 4096)
        ' DISTINCT collapses the duplicate rows that the extra joins can produce, such as the
        ' caller's tables or the USCPT/AMITIE union matching one account more than once.
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        ' p_intFact = 1 leaves FACT_VIRCOM out of the join. Any other value, for example 0, adds
        ' FACT_VIRCOM to FROM and later adds the FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR condition.
        ' The two branches must stay paired, or the table is joined without a condition.
        If p_intFact = 1 Then
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,CPTE CPTE_PAYE,AGENCE AG_PAYE,SIGN_ENT ENT_PAYE,VIR,CAT_TRANS_PAY ")
            ' p_strRemiseTab follows CAT_TRANS_PAY (or FACT_VIRCOM) with no separator, so a
            ' non-empty value has to begin with its own comma. An empty string leaves the FROM
            ' list unchanged.
            l_strSql.Append(p_strRemiseTab)
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,CPTE CPTE_PAYE,AGENCE AG_PAYE,SIGN_ENT ENT_PAYE,VIR,CAT_TRANS_PAY,FACT_VIRCOM ")
            l_strSql.Append(p_strRemiseTab)
        End If
        ' rtrim through the ODBC escape compares names while ignoring trailing spaces. The payer
        ' account may belong either to the paying entity or to the party in VIR.DONORDRE, which
        ' lets the query find transfers ordered on behalf of another holder.
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYE.CODEAGENCE = AG_PAYE.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND CPTE_PAYE.COMPTE = VIR.ACCT_TO AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND {fn rtrim(ENT_PAYE.VPNAME)} = {fn rtrim(VIR.PAYE)} AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND CPTE_PAYE.VPNAME = ENT_PAYE.VPNAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 1 ")
        ' p_strRemiseWhere is appended directly after VIR.VIR_TYPE = 1, so a non-empty value has
        ' to start with AND (or OR with its own parentheses).
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        ' Each account must be active and must appear either in the user's own USCPT rows or in
        ' AMITIE for the same VUNAME. In this builder the check applies to both the payer and the
        ' payee account, unlike the other builders, which check only the payer.
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' ) AND CPTE_PAYE.COMPTE_ACTIF = 1 AND CPTE_PAYE.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='" & m_SqlLiteral(User_Name) & "' )")
        ' Categories listed in AUTOACCTRANS for the user are excluded. The category must also be
        ' of transfer type 1 and owned by Entity_Name.
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=1 and CAT_TRANS_PAY.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("'")
        ' p_strConstraint is appended after the closing quote of the entity filter, so it also
        ' needs a leading AND. An empty string adds nothing.
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        ' p_strRemiseOrder comes before the fixed key, so a non-empty value must end with a comma.
        ' For example, "A.B DESC," gives ORDER BY A.B DESC, VIR.IDTRSVIR ASC, and an empty value
        ' leaves ORDER BY VIR.IDTRSVIR ASC alone.
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        Return l_strSql.ToString
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. For example,
    ''' O'Neil becomes O''Neil. Nothing becomes an empty string, so a missing name produces the
    ''' comparison VUNAME='' rather than an exception.
    ''' </summary>
    Private Function m_SqlLiteral(ByVal p_strValue As String) As String
        If p_strValue Is Nothing Then Return ""
        Return p_strValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns a derived table aliased BENEF that joins registered beneficiaries (IS_TIERS_OCC 0)
    ''' with BENEF_TMP rows marked as occasional (IS_TIERS_OCC 1). Both SELECTs list the same
    ''' columns in the same order, which UNION requires. UNION also drops rows that are identical
    ''' across the two sources.
    ''' </summary>
    Private Function GetBenefTable() As String
        GetBenefTable = "(SELECT 0 AS IS_TIERS_OCC,BENEF_NAME,VPNAME,BENEF_TYPE,BENEF_SIREN,BENEF_ADDRESS,BENEF_POST_CODE,BENEF_TOWN,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_ADDRESS,BENEF_BANK_POST_CO,BENEF_BANK_TOWN,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_RIB_TYPE,BENEF_RIB,BENEF_NON_RESIDENT,BENEF_TELEPHONE,BENEF_FAX,ID_NATIONAL,BENEF_ID_OTHER_TYPE,BENEF_ID_OTHER,BENEF_INTERLOCUTEUR,BENEF_SERVICE,BENEF_EMAIL,BANK_ID_OTHER_TYPE,BANK_ID_OTHER,DEVISE_ACCT,DOM_ACCT,BENEF_CODE_PROV,BANK_CODE_PROV,BENEF_STATE,BANK_STATE,SOURCE,TYPE,PROPRIO_COMPTE,NOM_PROPRIO,ADDR_PROPRIO,CP_PROPRIO,VILLE_PROPRIO,POSTAL_ACCOUNT,AUTH_NUMBER,VALIDTIERS,STATUS_VUNAME,STATUS_FULLVUNAME,STATUS_CAUSE,STATUS_ACTION,BENEF_LABEL,VPNAMEORI,BENEF_BIC_CODE1 FROM BENEF " & _
            "UNION SELECT 1 AS IS_TIERS_OCC,BENEF_NAME,VPNAME,BENEF_TYPE,BENEF_SIREN,BENEF_ADDRESS,BENEF_POST_CODE,BENEF_TOWN,BENEF_COUNTRY,BENEF_BANK_NAME,BENEF_BANK_ADDRESS,BENEF_BANK_POST_CO,BENEF_BANK_TOWN,BENEF_BANK_COUNTRY,BENEF_BIC_CODE,BENEF_RIB_TYPE,BENEF_RIB,BENEF_NON_RESIDENT,BENEF_TELEPHONE,BENEF_FAX,ID_NATIONAL,BENEF_ID_OTHER_TYPE,BENEF_ID_OTHER,BENEF_INTERLOCUTEUR,BENEF_SERVICE,BENEF_EMAIL,BANK_ID_OTHER_TYPE,BANK_ID_OTHER,DEVISE_ACCT,DOM_ACCT,BENEF_CODE_PROV,BANK_CODE_PROV,BENEF_STATE,BANK_STATE,SOURCE,TYPE,PROPRIO_COMPTE,NOM_PROPRIO,ADDR_PROPRIO,CP_PROPRIO,VILLE_PROPRIO,POSTAL_ACCOUNT,AUTH_NUMBER,VALIDTIERS,STATUS_VUNAME,STATUS_FULLVUNAME,STATUS_CAUSE,STATUS_ACTION,BENEF_LABEL,VPNAMEORI,BENEF_BIC_CODE1 FROM BENEF_TMP WHERE IS_TIERS_OCC = 1) BENEF "
    End Function

    ''' <summary>
    ''' Builds the query for VIR_TYPE 2 transfers. Only the payer side is a bank account; the payee
    ''' is looked up in the GetBenefTable derived table. The parameters follow the same rules as in
    ''' m_GetSqlVircpteacpte.
    ''' </summary>
    Private Function m_GetSqlVirdom(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String) As String
        Dim l_strSql As New StringBuilder("", 4096)
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        If p_intFact = 1 Then
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY ")
            l_strSql.Append(p_strRemiseTab)
            ' This comma separates the FROM list from the derived table, so an empty
            ' p_strRemiseTab yields "CAT_TRANS_PAY ,(SELECT ...". A non-empty value still needs
            ' its own leading comma.
            l_strSql.Append(",")
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY,FACT_VIRCOM ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",")
        End If
        l_strSql.Append(GetBenefTable())
        ' The payee is matched on both name and the occasional flag, so a registered beneficiary
        ' and an occasional one with the same name are never confused. BENEF.VPNAME limits the
        ' beneficiaries to Entity_Name.
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND VIR.IS_PAYE_TIERS_OCC = BENEF.IS_TIERS_OCC AND VIR.PAYE = BENEF.BENEF_NAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 2 AND BENEF.VPNAME = '" & m_SqlLiteral(Entity_Name) & "'")
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' )")
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=2 and CAT_TRANS_PAY.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("'")
        ' The beneficiary filter keeps rows with no VIR.BENEF_NAME, rows whose beneficiary belongs
        ' to no group in Entity_Name, and rows whose beneficiary's group is not listed in
        ' AUTOACCBENE for the user. This subquery's FROM names the BENEF table itself, so
        ' BENEF_TMP rows are not in its list.
        l_strSql.Append(" and ( (VIR.BENEF_NAME is null or VIR.BENEF_NAME='' or VIR.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & m_SqlLiteral(Entity_Name) & "' where BENEF.VPNAME='" & m_SqlLiteral(Entity_Name) & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        ' An occasional payee (IS_PAYE_TIERS_OCC = 1) passes whatever the group filter gives,
        ' which is how BENEF_TMP entries stay visible.
        l_strSql.Append("')) OR VIR.IS_PAYE_TIERS_OCC = 1 )")
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        Return l_strSql.ToString
    End Function

    ''' <summary>
    ''' Builds the query for VIR_TYPE 7 payment orders. p_oCmd is used only to look up a name
    ''' through ImplCPEntityName, and the result feeds the category clause. The other parameters
    ''' follow the same rules as in the VIR builders.
    ''' </summary>
    Private Function m_GetSqlOp(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String, ByRef p_oCmd As ADODB.Command) As String
        Dim l_strSql As New StringBuilder("", 4096)
        Dim l_oTransco As New ZALDALIN.ImplORDERPAY
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        If p_intFact = 1 Then
            ' ORDERPAYDATA is aliased VIR, and ORDERPAYFACT is aliased FACT_VIRCOM, so the shared
            ' join and filter text written for VIR works unchanged here.
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,ORDERPAYDATA VIR,CAT_TRANS_PAY ")
            l_strSql.Append(p_strRemiseTab)
            ' This builder joins the plain BENEF table rather than GetBenefTable, so occasional
            ' beneficiaries from BENEF_TMP never match here. The leading comma comes from this
            ' literal, so p_strRemiseTab still needs its own comma when it is non-empty.
            l_strSql.Append(",BENEF ")
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,ORDERPAYDATA VIR,CAT_TRANS_PAY,ORDERPAYFACT FACT_VIRCOM ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",BENEF ")
        End If
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND BENEF.BENEF_NAME = VIR.PAYE AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 7 ")
        ' When CP_Type is 1, beneficiaries are limited to those owned by Entity_Name; otherwise
        ' they are limited to those owned by CP_Name.
        If CP_Type = 1 Then
            l_strSql.Append(" AND BENEF.VPNAME = '" & m_SqlLiteral(Entity_Name) & "'")
        Else
            l_strSql.Append(" AND BENEF.VPNAME = '" & m_SqlLiteral(CP_Name) & "'")
        End If
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' )")
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("')")
        l_strSql.Append(" and CAT_TRANS_PAY.TYPETRANS=7 and ")
        ' The category predicate is built by GetCatTransPayClauseForOp from the type "7", the
        ' CAT_TRANS_PAY alias, CP_Type, the name returned by ImplCPEntityName and Entity_Name. It
        ' follows a bare "and", so the returned text must be a complete condition.
        l_strSql.Append(MyBase.GetCatTransPayClauseForOp("7", "CAT_TRANS_PAY", Me.CP_Type, l_oTransco.ImplCPEntityName(Entity_Name, p_oCmd), Me.Entity_Name))
        ' When CP_Type is 1, the same group-based beneficiary filter is used as in the VIR
        ' builders, but with no bypass for occasional payees. Any other CP_Type restricts the
        ' beneficiaries to those listed in BENEFFIACCESS for Entity_Name instead.
        If Me.CP_Type = 1 Then
            l_strSql.Append(" and (VIR.BENEF_NAME is null or VIR.BENEF_NAME='' or VIR.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & m_SqlLiteral(Entity_Name) & "' where BENEF.VPNAME='" & m_SqlLiteral(Entity_Name) & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
            l_strSql.Append(m_SqlLiteral(User_Name))
            l_strSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
            l_strSql.Append(m_SqlLiteral(Entity_Name))
            l_strSql.Append("'))")
        Else
            l_strSql.Append(" AND BENEF.BENEF_NAME IN (SELECT BENEF_NAME FROM BENEFFIACCESS WHERE VPNAME = '")
            l_strSql.Append(m_SqlLiteral(Entity_Name))
            l_strSql.Append("')")
        End If
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        ' Drops the reference to the helper once the clause text has been built; the returned
        ' string does not depend on it.
        l_oTransco = Nothing
        Return l_strSql.ToString
    End Function

    ''' <summary>
    ''' Builds the query for VIR_TYPE 3 transfers with category type 3. Apart from these two values,
    ''' the joins, access filters and beneficiary rules are the same as in m_GetSqlVirdom.
    ''' </summary>
    Private Function m_GetSqlVirint(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String) As String
        Dim l_strSql As New StringBuilder("", 4096)
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        If p_intFact = 1 Then
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",")
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY,FACT_VIRCOM ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",")
        End If
        l_strSql.Append(GetBenefTable())
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND VIR.IS_PAYE_TIERS_OCC = BENEF.IS_TIERS_OCC AND VIR.PAYE = BENEF.BENEF_NAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 3 AND BENEF.VPNAME = '" & m_SqlLiteral(Entity_Name) & "'")
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' )")
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=3 and CAT_TRANS_PAY.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("'")
        l_strSql.Append(" and ( (VIR.BENEF_NAME is null or VIR.BENEF_NAME='' or VIR.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & m_SqlLiteral(Entity_Name) & "' where BENEF.VPNAME='" & m_SqlLiteral(Entity_Name) & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("')) OR VIR.IS_PAYE_TIERS_OCC = 1 )")
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        Return l_strSql.ToString
    End Function

    ''' <summary>
    ''' Builds the query for VIR_TYPE 5 records with category type 5. Here the beneficiary side is
    ''' VIR.BENEF_NAME, paired with IS_BENEF_NAME_TIERS_OCC, instead of VIR.PAYE.
    ''' </summary>
    Private Function m_GetSqlChq(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String) As String
        Dim l_strSql As New StringBuilder("", 4096)
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        If p_intFact = 1 Then
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY ")
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY,FACT_VIRCOM ")
        End If
        ' p_strRemiseTab and the comma are appended once after either FROM branch, which gives the
        ' same text as the per-branch appends in the other builders.
        l_strSql.Append(p_strRemiseTab)
        l_strSql.Append(",")
        l_strSql.Append(GetBenefTable())
        ' The derived BENEF table is matched on VIR.BENEF_NAME and its own occasional flag, so the
        ' group filter and the bypass below both test that same column pair.
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND VIR.IS_BENEF_NAME_TIERS_OCC = BENEF.IS_TIERS_OCC AND VIR.BENEF_NAME = BENEF.BENEF_NAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 5 AND BENEF.VPNAME = '" & m_SqlLiteral(Entity_Name) & "'")
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' )")
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=5 and CAT_TRANS_PAY.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("'")
        l_strSql.Append(" and ( (VIR.BENEF_NAME is null or VIR.BENEF_NAME='' or VIR.BENEF_NAME in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & m_SqlLiteral(Entity_Name) & "' where BENEF.VPNAME='" & m_SqlLiteral(Entity_Name) & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("')) OR VIR.IS_BENEF_NAME_TIERS_OCC = 1 )")
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        Return l_strSql.ToString
    End Function

    ''' <summary>
    ''' Builds the query for VIR_TYPE 4 transfers with category type 4. The joins are the same as in
    ''' m_GetSqlVirdom, but the beneficiary filter tests VIR.PAYE.
    ''' </summary>
    Private Function m_GetSqlVircom(ByVal p_strField As String, ByVal p_strConstraint As String, ByVal p_intFact As Short, ByVal p_strRemiseTab As String, ByVal p_strRemiseWhere As String, ByVal p_strRemiseOrder As String) As String
        Dim l_strSql As New StringBuilder("", 4096)
        l_strSql.Append("SELECT distinct ")
        l_strSql.Append(p_strField)
        If p_intFact = 1 Then
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",")
        Else
            l_strSql.Append(" FROM CPTE CPTE_PAYEUR,AGENCE AG_PAYEUR,SIGN_ENT ENT_PAYEUR,VIR,CAT_TRANS_PAY,FACT_VIRCOM ")
            l_strSql.Append(p_strRemiseTab)
            l_strSql.Append(",")
        End If
        l_strSql.Append(GetBenefTable())
        l_strSql.Append(" WHERE CPTE_PAYEUR.CODEAGENCE = AG_PAYEUR.CODEAGENCE AND CPTE_PAYEUR.COMPTE = VIR.ACCT_FROM AND ENT_PAYEUR.VPNAME = VIR.PAYEUR AND (CPTE_PAYEUR.VPNAME = ENT_PAYEUR.VPNAME OR {fn rtrim(CPTE_PAYEUR.VPNAME)} = {fn rtrim(VIR.DONORDRE)}) AND VIR.IS_PAYE_TIERS_OCC = BENEF.IS_TIERS_OCC AND VIR.PAYE = BENEF.BENEF_NAME AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND VIR.VIR_TYPE = 4 AND BENEF.VPNAME = '" & m_SqlLiteral(Entity_Name) & "'")
        l_strSql.Append(p_strRemiseWhere)
        If p_intFact <> 1 Then
            l_strSql.Append(" AND FACT_VIRCOM.IDTRSVIR = VIR.IDTRSVIR ")
        End If
        l_strSql.Append(" AND CPTE_PAYEUR.COMPTE_ACTIF = 1 AND CPTE_PAYEUR.COMPTE IN ( select COMPTE as UCMPT from USCPT where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' Union select COMPTE as UCMPT from AMITIE where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("' )")
        l_strSql.Append(" and VIR.IDCAT not in (select IDCAT from AUTOACCTRANS where VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') and VIR.IDCAT=CAT_TRANS_PAY.IDCAT and CAT_TRANS_PAY.TYPETRANS=4 and CAT_TRANS_PAY.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("'")
        ' The group filter is applied to VIR.PAYE here rather than VIR.BENEF_NAME. An empty or
        ' null PAYE passes, and an occasional payee passes through the IS_PAYE_TIERS_OCC = 1
        ' branch.
        l_strSql.Append(" and ( (VIR.PAYE is null or VIR.PAYE='' or VIR.PAYE in (select distinct BENEF.BENEF_NAME AS BENEF from BENEF LEFT OUTER JOIN GRP_BENEF_LIST ON BENEF.BENEF_NAME = GRP_BENEF_LIST.BENEF_NAME AND GRP_BENEF_LIST.VPNAME='" & m_SqlLiteral(Entity_Name) & "' where BENEF.VPNAME='" & m_SqlLiteral(Entity_Name) & "' AND GRP_BENEF_LIST.IDGRP is null UNION ALL select distinct GRP_BENEF_LIST.BENEF_NAME AS BENEF FROM GRP_BENEF_LIST WHERE GRP_BENEF_LIST.IDGRP not in (select  IDGRP from  AUTOACCBENE where AUTOACCBENE.VUNAME='")
        l_strSql.Append(m_SqlLiteral(User_Name))
        l_strSql.Append("') AND GRP_BENEF_LIST.VPNAME='")
        l_strSql.Append(m_SqlLiteral(Entity_Name))
        l_strSql.Append("')) OR VIR.IS_PAYE_TIERS_OCC = 1 )")
        l_strSql.Append(p_strConstraint)
        l_strSql.Append(" ORDER BY ")
        l_strSql.Append(p_strRemiseOrder)
        l_strSql.Append(" VIR.IDTRSVIR ASC")
        Return l_strSql.ToString
    End Function

End Class

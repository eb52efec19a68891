Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices
Imports Sage.fcs.client

Public Class ImplHISTORY
    Inherits BASE

    Public Function ImplLstHstTrs(ByVal p_strType As String, ByVal p_strSqlWhere As String, ByVal p_strCurrentPage As String, ByVal p_strPageSize As String) As String
        Dim strReturn As String
        Dim bolCount As Boolean
        Dim bolPaging As Boolean
        Dim sbPaging As StringBuilder = New StringBuilder("", 4096)
        Dim sbCount As StringBuilder = New StringBuilder("", 1024)
        Dim sbXml As StringBuilder = New StringBuilder("", 1024)
        Dim cn As ADODB.Connection = New ADODB.Connection
        Dim cmd As ADODB.Command = New ADODB.Command
        Dim rs As ADODB.Recordset = Nothing
        Dim myArray As Array
        Dim i As Integer
        Dim myDate As String
        Dim idTran As Integer = 0

        strReturn = ""

        Try

            InitCommand(cmd, True)
            cn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            cn.Open(Dsn_Fi, "", "", -1)
            InitConnection(cn)
            cmd.ActiveConnection = cn

            MyBase.OptionViewList("PAYEFR", "3", Entity_Name, cmd, bolCount, bolPaging)

            If bolCount AndAlso Dsn_FiType = 1 Then
                cn.IsolationLevel = ADODB.IsolationLevelEnum.adXactReadUncommitted
            End If

            If bolPaging AndAlso String.IsNullOrEmpty(p_strPageSize) Then

                'Création de la pagination
                sbPaging.Append(MyBase.GetPagination(p_strCurrentPage, "20",
                            If(Dsn_FiType = 1, "SELECT 0 AS NUMELMNT", "SELECT 0 AS NUMELMNT FROM DUAL"), cmd, ""))
                cmd = Nothing
                cn.Close()
                cn = Nothing

                strReturn = sbPaging.ToString()
                GoTo Exit_Function
            End If

            If String.IsNullOrEmpty(p_strPageSize) Then
                p_strPageSize = "20"
            End If

            'On déclare une transaction dautomatisme
            idTran = cn.BeginTrans()

            If String.Compare(p_strType, "1") = 0 Then

                'Init SqlCount
                sbCount.Append(" Select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(" LEFT OUTER JOIN ENTITE ON VIR.VPNAME = ENTITE.VPNAME ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=1 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append("Select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,ENTITE.VPNAME,ENTITE.NOM,VIR.ACCT_TO from CAT_TRANS_PAY,CPTE,VIR")
                sbXml.Append(" LEFT OUTER JOIN ENTITE ON VIR.VPNAME = ENTITE.VPNAME ")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=1 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "2") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=2 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                sbXml.Append(" from CAT_TRANS_PAY,CPTE,VIR")
                sbXml.Append(" left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                sbXml.Append(" left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=2 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "3") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=3 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                sbXml.Append("  from CAT_TRANS_PAY,CPTE,VIR")
                sbXml.Append("  left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                sbXml.Append("  left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=3 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "4") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=4 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                sbXml.Append(" case when VIR.IS_PAYE_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB, VIR.IDTRSOP")
                sbXml.Append("  from CAT_TRANS_PAY,CPTE,VIR")
                sbXml.Append("  left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                sbXml.Append("  left outer join BENEF_TMP on VIR.PAYE=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=4 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "5") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=5 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB")
                sbXml.Append("  from CAT_TRANS_PAY,CPTE,VIR ")
                sbXml.Append("  left outer join BENEF on VIR.BENEF_NAME=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                sbXml.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=5 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "6") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=6 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.BENEF_NAME,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                'FS#81852 - recuperer la date de notification debteur dans le showtrfdet
                sbXml.Append(" case when VIR.IS_BENEF_NAME_TIERS_OCC=1 or VIR.STATUS=8 OR (VIR.STATUS >= 2001 AND VIR.STATUS <= 2003) OR (VIR.STATUS >= 3001 AND VIR.STATUS <= 3009) OR (VIR.STATUS >= 4001 AND VIR.STATUS <= 4003) OR (VIR.STATUS >= 10001 AND VIR.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB,VIR.NOTIFDEBTOR_DATE")
                sbXml.Append("  from CAT_TRANS_PAY,CPTE,VIR ")
                sbXml.Append("  left outer join BENEF on VIR.BENEF_NAME=BENEF.BENEF_NAME and VIR.VPNAME=BENEF.VPNAME")
                sbXml.Append("  left outer join BENEF_TMP on VIR.BENEF_NAME=BENEF_TMP.BENEF_NAME and VIR.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIR.IS_BENEF_NAME_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR_TYPE=6 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

            ElseIf String.Compare(p_strType, "7") = 0 Then

                'Init SqlCount
                sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR ")
                sbCount.Append(p_strSqlWhere)
                sbCount.Append(" AND VIR_TYPE=7 AND VIR.VPNAME='")
                sbCount.Append(Entity_Name)
                sbCount.Append("'")

                'Init xml
                sbXml.Append(" select VIR.IDBATCH,'0' AS IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB,VIR.IDBATCHVIRCP")

                If CP_Type <> 1 Then
                    sbXml.Append(",VIR.IDBATCHOPCP,VIRTRANSLATE.STATUS AS STATUSVIRCP,VIRTRANSLATE.IDTRSVIR AS IDTRSVIRCP")
                End If

                sbXml.Append(" from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR")
                sbXml.Append(" left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME ")

                If CP_Type <> 1 Then
                    sbXml.Append(" and VIR.PAYEUR=BENEF.VPNAME ")
                Else
                    sbXml.Append(" and VIR.VPNAME=BENEF.VPNAME ")
                End If

                sbXml.Append(" LEFT OUTER JOIN VIR VIRTRANSLATE on VIRTRANSLATE.IDTRSOP = VIR.IDTRSVIR")
                sbXml.Append(" left outer join BENEF_TMP on VIRTRANSLATE.PAYE=BENEF_TMP.BENEF_NAME and VIRTRANSLATE.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIRTRANSLATE.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                sbXml.Append(p_strSqlWhere)
                sbXml.Append(" AND VIR.VIR_TYPE=7 AND VIR.VPNAME='")
                sbXml.Append(Entity_Name)
                sbXml.Append("'")

                ' Cas opérations CP depuis le chargement des OP
                If CP_Type = 1 Then

                    ' Modifier chaine sql count pour prendre aussi les opérations XML si FI commonpay
                    p_strSqlWhere = p_strSqlWhere.Replace("CAT_TRANS_PAY.RESCP = 1", "CAT_TRANS_PAY.RESCP = 0")
                    p_strSqlWhere = p_strSqlWhere.Replace("VIR.IDBATCH", "VIR.IDBATCHOPCP")

                    sbCount.Append(" UNION ALL ")
                    sbCount.Append(" select count(*) AS NUMELMNT from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR ")
                    sbCount.Append(p_strSqlWhere)
                    sbCount.Append(" AND VIR_TYPE=7 AND VIR.VPNAME in (select VPNAME from ENTITE where NAME_CP = '")
                    sbCount.Append(Entity_Name)
                    sbCount.Append("')")

                    sbXml.Insert(0, "select VIR.IDBATCH,VIR.IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,VIR.BENEF_COUNTRY,VIR.BENEF_BANK_NAME,VIR.BENEF_BANK_COUNTRY,VIR.BENEF_BIC_CODE,VIR.BENEF_RIB_TYPE,VIR.BENEF_TOWN,VIR.BENEF_BANK_TOWN,VIR.BENEF_LABEL,VIR.BENEF_RIB,VIR.IDBATCHVIRCP FROM (")

                    sbXml.Append(" UNION ")

                    sbXml.Append(" select VIR.IDBATCHOPCP AS IDBATCH,'1' AS IDREMISE,VIR.IDTRSVIR,VIR.STATUS,VIR.ACCT_FROM,VIR.REFERENCE,VIR.OP_DATE,VIR.AMOUNT,VIR.CURRENCY_AMOUNT,VIR.PAYE,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_COUNTRY  else BENEF.BENEF_COUNTRY end as BENEF_COUNTRY,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_NAME  else BENEF.BENEF_BANK_NAME end as BENEF_BANK_NAME,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_COUNTRY  else BENEF.BENEF_BANK_COUNTRY end as BENEF_BANK_COUNTRY,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BIC_CODE  else BENEF.BENEF_BIC_CODE end as BENEF_BIC_CODE,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_RIB_TYPE  else BENEF.BENEF_RIB_TYPE end as BENEF_RIB_TYPE,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_TOWN  else BENEF.BENEF_TOWN end as BENEF_TOWN,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_BANK_TOWN  else BENEF.BENEF_BANK_TOWN end as BENEF_BANK_TOWN,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_LABEL  else BENEF.BENEF_LABEL end as BENEF_LABEL,")
                    sbXml.Append(" case when VIRTRANSLATE.STATUS=8 OR (VIRTRANSLATE.STATUS >= 2001 AND VIRTRANSLATE.STATUS <= 2003) OR (VIRTRANSLATE.STATUS >= 3001 AND VIRTRANSLATE.STATUS <= 3009) OR ( VIRTRANSLATE.STATUS >= 4001 AND  VIRTRANSLATE.STATUS <= 4003) OR (VIRTRANSLATE.STATUS >= 10001 AND VIRTRANSLATE.STATUS <= 10011) then BENEF_TMP.BENEF_RIB  else BENEF.BENEF_RIB end as BENEF_RIB,VIR.IDBATCHVIRCP")
                    sbXml.Append(" from CAT_TRANS_PAY,CPTE,ORDERPAYDATA VIR")
                    sbXml.Append(" left outer join BENEF on VIR.PAYE=BENEF.BENEF_NAME and VIR.PAYEUR=BENEF.VPNAME")
                    sbXml.Append(" LEFT OUTER JOIN VIR VIRTRANSLATE on VIRTRANSLATE.IDTRSOP = VIR.IDTRSVIR")
                    sbXml.Append(" left outer join BENEF_TMP on VIRTRANSLATE.PAYE=BENEF_TMP.BENEF_NAME and VIRTRANSLATE.IDTRSVIR=BENEF_TMP.IDTRSVIRPROD and VIRTRANSLATE.IS_PAYE_TIERS_OCC=BENEF_TMP.IS_TIERS_OCC")
                    sbXml.Append(p_strSqlWhere)
                    sbXml.Append(" AND VIR.VIR_TYPE=7 AND VIR.VPNAME in (select VPNAME from ENTITE where NAME_CP = '")
                    sbXml.Append(Entity_Name)
                    sbXml.Append("')")
                    sbXml.Append(") VIR ")

                End If
            End If

            'Création de la pagination
            sbPaging.Append(MyBase.GetPagination(p_strCurrentPage, p_strPageSize, sbCount.ToString(), cmd, ""))

            'Requete principale
            cmd.CommandText = MyBase.LimiteRow(sbXml.ToString(), p_strPageSize, p_strCurrentPage, "VIR.IDTRSVIR DESC", Dsn_FiType)
            sbXml.Remove(0, sbXml.Length)
            rs = cmd.Execute()

            If Not rs.EOF Then

                myArray = rs.GetRows()
                rs.Close()
                rs = Nothing
                'Création de la chaine XML
                sbPaging.Append("<lsthsttrs>")

                For i = 0 To myArray.GetLength(1) - 1
                    sbPaging.Append("<row>")
                    sbPaging.Append("<idbatch>")
                    sbPaging.Append(myArray.GetValue(0, i).ToString())
                    sbPaging.Append("</idbatch>")
                    sbPaging.Append("<idremise>")
                    sbPaging.Append(myArray.GetValue(1, i).ToString())
                    sbPaging.Append("</idremise>")
                    sbPaging.Append("<idtrsvir>")
                    sbPaging.Append(myArray.GetValue(2, i).ToString())
                    sbPaging.Append("</idtrsvir>")
                    sbPaging.Append("<status>")
                    sbPaging.Append(myArray.GetValue(3, i).ToString())
                    sbPaging.Append("</status>")
                    sbPaging.Append("<acct_from>")
                    sbPaging.Append(myArray.GetValue(4, i).ToString())
                    sbPaging.Append("</acct_from>")
                    sbPaging.Append("<reference><![CDATA[")
                    sbPaging.Append(myArray.GetValue(5, i).ToString())
                    sbPaging.Append("]]></reference>")
                    If myArray.GetValue(6, i) IsNot DBNull.Value Then
                        If GetThreadLocale() = 1033 Then
                            myDate = CDate(myArray.GetValue(6, i)).ToString("MM/dd/yyyy")
                        Else
                            myDate = CDate(myArray.GetValue(6, i)).ToString("dd/MM/yyyy")
                        End If
                    Else
                        myDate = ""
                    End If
                    sbPaging.Append("<op_date>")
                    sbPaging.Append(myDate)
                    sbPaging.Append("</op_date>")
                    sbPaging.Append("<amount>")
                    sbPaging.Append(MyBase.FormatISOAmount(myArray.GetValue(8, i).ToString(), Math.Round(MyBase.AmountToDbl(myArray.GetValue(7, i).ToString()), 3)))
                    sbPaging.Append("</amount>")
                    sbPaging.Append("<currency_amount>")
                    sbPaging.Append(myArray.GetValue(8, i).ToString())
                    sbPaging.Append("</currency_amount>")
                    sbPaging.Append("<paye><![CDATA[")
                    sbPaging.Append(myArray.GetValue(9, i).ToString())
                    sbPaging.Append("]]></paye>")

                    'p_strType = 1 :  hideTrsVir
                    If String.Compare(p_strType, "1") = 0 Then
                        sbPaging.Append("<vpname><![CDATA[")
                        sbPaging.Append(myArray.GetValue(10, i).ToString())
                        sbPaging.Append("]]></vpname>")
                        sbPaging.Append("<nom><![CDATA[")
                        sbPaging.Append(myArray.GetValue(11, i).ToString())
                        sbPaging.Append("]]></nom>")
                        sbPaging.Append("<acct_to><![CDATA[")
                        sbPaging.Append(myArray.GetValue(12, i).ToString())
                        sbPaging.Append("]]></acct_to>")
                    Else

                        sbPaging.Append("<FormatToolTipPay>")
                        'p_strType = 2 :  vir
                        'p_strType = 3 :  COLLECT
                        'p_strType = 4 :  SALAIRE
                        'p_strType = 5 :  EFR
                        'p_strType = 6 :  IMPAY
                        'p_strType = 7 :  ORDERPAY

                        '- Pays
                        sbPaging.Append("<benef_country><![CDATA[")
                        sbPaging.Append(myArray.GetValue(10, i).ToString())
                        sbPaging.Append("]]></benef_country>")
                        '- Banque : Nom de la Banque - table bank_office
                        sbPaging.Append("<benef_bank_name><![CDATA[")
                        sbPaging.Append(myArray.GetValue(11, i).ToString())
                        sbPaging.Append("]]></benef_bank_name>")
                        '- Banque : Pays - table bank_office
                        sbPaging.Append("<benef_bank_country><![CDATA[")
                        sbPaging.Append(myArray.GetValue(12, i).ToString())
                        sbPaging.Append("]]></benef_bank_country>")
                        '- Banque : Code BIC  - table bank_office
                        sbPaging.Append("<benef_bic_code><![CDATA[")
                        sbPaging.Append(myArray.GetValue(13, i).ToString())
                        sbPaging.Append("]]></benef_bic_code>")
                        '- Banque : Type Rib  - table bank_office
                        sbPaging.Append("<benef_rib_type>")
                        sbPaging.Append(myArray.GetValue(14, i).ToString())
                        sbPaging.Append("</benef_rib_type>")
                        '- Ville du bénéf
                        sbPaging.Append("<benef_town><![CDATA[")
                        sbPaging.Append(myArray.GetValue(15, i).ToString())
                        sbPaging.Append("]]></benef_town>")
                        '- Ville agence bancaire
                        sbPaging.Append("<benef_bank_town><![CDATA[")
                        sbPaging.Append(myArray.GetValue(16, i).ToString())
                        sbPaging.Append("]]></benef_bank_town>")
                        '- Libellé du rib de paiement
                        sbPaging.Append("<benef_label><![CDATA[")
                        sbPaging.Append(myArray.GetValue(17, i).ToString())
                        sbPaging.Append("]]></benef_label>")
                        '- Valeur du rib de paiement
                        sbPaging.Append("<benef_rib><![CDATA[")
                        sbPaging.Append(myArray.GetValue(18, i).ToString())
                        sbPaging.Append("]]></benef_rib>")

                        sbPaging.Append("</FormatToolTipPay>")

                    End If

                    If (String.Compare(p_strType, "2") = 0) _
                            OrElse (String.Compare(p_strType, "3") = 0) _
                            OrElse (String.Compare(p_strType, "4") = 0) Then
                        sbPaging.Append("<idtrsop>")
                        sbPaging.Append(myArray.GetValue(19, i).ToString())
                        sbPaging.Append("</idtrsop>")
                    End If

                    ' Commonpay ( idbatchvircp : champ qui n'est pas nul si opération issue dune import CP)
                    If String.Compare(p_strType, "7") = 0 Then

                        sbPaging.Append("<idbatchvircp>")
                        sbPaging.Append(myArray.GetValue(19, i).ToString())
                        sbPaging.Append("</idbatchvircp>")

                        ' CP complet
                        If CP_Type <> 1 Then

                            sbPaging.Append("<idbatchopcp>")
                            sbPaging.Append(myArray.GetValue(20, i).ToString())
                            sbPaging.Append("</idbatchopcp>")
                            sbPaging.Append("<statusvircp>")
                            sbPaging.Append(myArray.GetValue(21, i).ToString())
                            sbPaging.Append("</statusvircp>")
                            sbPaging.Append("<idtrsvircp>")
                            sbPaging.Append(myArray.GetValue(22, i).ToString())
                            sbPaging.Append("</idtrsvircp>")

                        End If

                    End If

                    ' FS#81852 - recuperer la date de notification debteur dans le showtrfdet
                    If String.Compare(p_strType, "6") = 0 Then

                        If myArray.GetValue(19, i) IsNot DBNull.Value Then
                            If GetThreadLocale() = 1033 Then
                                myDate = CDate(myArray.GetValue(19, i)).ToString("MM/dd/yyyy HH:mm:ss")
                            Else
                                myDate = CDate(myArray.GetValue(19, i)).ToString("dd/MM/yyyy HH:mm:ss")
                            End If
                        Else
                            myDate = ""
                        End If
                        sbPaging.Append("<ndebdt>")
                        sbPaging.Append(myDate)
                        sbPaging.Append("</ndebdt>")

                    End If

                    sbPaging.Append("</row>")
                Next
                sbPaging.Append("</lsthsttrs>")

            Else
                rs = Nothing
            End If

            cmd = Nothing

            'On révoque la transaction dautomatisme
            cn.RollbackTrans()

            cn.Close()
            cn = Nothing
            sbCount = Nothing
            sbXml = Nothing

            strReturn = sbPaging.ToString()

        Catch ex As Exception

            sbCount = Nothing
            sbXml = Nothing
            sbPaging = Nothing

            FreeDbContext(rs, cmd, cn, idTran)
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[17002]" _
                                    & ex.Message _
                                    & "<!--" & ex.StackTrace & "-->")
            Else
                RaiseComException("[17002]" _
                                    & ex.Message)
            End If

        End Try

Exit_Function:
        ImplLstHstTrs = strReturn
        Exit Function

    End Function

End Class

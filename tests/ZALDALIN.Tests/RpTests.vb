Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' RPObjectif and RPSchema as a COM client calls them: the progress of the pool and quota objectives of an entity,
''' and a batch dispatched to accounts by a distribution schema, simulated then run.
''' </summary>
Public Class RpTests

    <Fact>
    Public Sub RunObjectifTask_RunAllPools_RunAllQuotas()
        TestEnv.Sql("INSERT INTO DEVISE_REF_WEB (VPNAME, DEVISE) VALUES ('ZTOBJ', 'EUR')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTOBJ', 'Suppliers')")
        For Each l_strBank As String In New String() {"BANK1", "BANK2"}
            TestEnv.Sql("INSERT INTO PROFIL_PAY (PROFORMNAME, CATEGORIE, TYPETRANS, VPNAME, CODEAGENCE, FINAL_STATUS) SELECT 'ZTPRF', IDCAT, 1, 'ZTOBJ', ?, 8 FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTOBJ'", l_strBank)
        Next
        TestEnv.Sql("INSERT INTO RP_OBJECTIF (VPNAME, OBJ_TYPE, VIR_TYPE, DATE_INIT, MANUAL_INIT) VALUES ('ZTOBJ', 1, 1, {ts '2024-01-01 00:00:00'}, 0), ('ZTOBJ', 2, 1, {ts '2024-01-01 00:00:00'}, 0)")
        TestEnv.Sql("INSERT INTO RP_OBJECTIF_POOL (IDOBJ, PAYEUR, BANQUE, CPTE, POURCENT) SELECT IDOBJ, 'PAYER1', 'BANK1', 'ACC1', 60 FROM RP_OBJECTIF WHERE VPNAME = 'ZTOBJ' AND OBJ_TYPE = 1 " &
                    "UNION ALL SELECT IDOBJ, 'PAYER1', 'BANK2', 'ACC2', 40 FROM RP_OBJECTIF WHERE VPNAME = 'ZTOBJ' AND OBJ_TYPE = 1")
        TestEnv.Sql("INSERT INTO RP_OBJECTIF_QUOTA (IDOBJ, PAYEUR, BANQUE, CPTE, EXPRESSION, HORIZON) SELECT IDOBJ, 'PAYER1', 'BANK1', 'ACC1', 0, 5 FROM RP_OBJECTIF WHERE VPNAME = 'ZTOBJ' AND OBJ_TYPE = 2 " &
                    "UNION ALL SELECT IDOBJ, 'PAYER1', 'BANK2', 'ACC2', 1, 1 FROM RP_OBJECTIF WHERE VPNAME = 'ZTOBJ' AND OBJ_TYPE = 2")
        ' sent today: 300 (final status) and 50 (not yet) on account 1, 100 (final status) on account 2
        For Each l_arrVir As Object() In New Object()() {New Object() {"BANK1", "ACC1", 300, 8}, New Object() {"BANK2", "ACC2", 100, 8}, New Object() {"BANK1", "ACC1", 50, 5}}
            TestEnv.Sql("INSERT INTO VIR (VPNAME, VIR_TYPE, IDCAT, PAYEUR, BANKEMET, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, STATUS, REC_DATE) SELECT 'ZTOBJ', 1, IDCAT, 'PAYER1', ?, ?, ?, 'EUR', ?, SYSDATE FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTOBJ'",
                        l_arrVir(0), l_arrVir(1), l_arrVir(2), l_arrVir(3))
        Next
        Dim l_oObjectif As Object = Facades.Facade("ZALDALIN.RPObjectif", "ZTOBJ")

        Assert.True(l_oObjectif.RunObjectifTask())
        Assert.True(l_oObjectif.RunAllPools())
        Assert.True(l_oObjectif.RunAllQuotas())

        ' per account: share, target, assigned (final), then the same counting the transfers not yet final
        Const POOLS As String = "ACC1 75 240 300 78 270 350|ACC2 25 160 100 22 180 100"
        Assert.Equal(POOLS & "|" & POOLS, TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', P.CPTE, ROUND(J.POURCENT), ROUND(J.TOTAL_CIBLE), ROUND(J.TOTAL_AFFECTE), ROUND(J.POURCENT_PREV), ROUND(J.TOTAL_CIBLE_PREV), ROUND(J.TOTAL_AFFECTE_PREV)) ORDER BY J.IDJOB, P.CPTE SEPARATOR '|') " &
                                                         "FROM RP_OBJECTIF_JOB_POOL J, RP_OBJECTIF_POOL P, RP_OBJECTIF O WHERE J.IDCPTEPOOL = P.IDCPTEPOOL AND P.IDOBJ = O.IDOBJ AND O.VPNAME = 'ZTOBJ'"))
        ' per account: a count on account 1 (final, all), an amount on account 2
        Const QUOTAS As String = "ACC1 1 2|ACC2 100 100"
        Assert.Equal(QUOTAS & "|" & QUOTAS, TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', Q.CPTE, ROUND(J.QUOTA), ROUND(J.QUOTA_PREV)) ORDER BY J.IDJOB, Q.CPTE SEPARATOR '|') " &
                                                           "FROM RP_OBJECTIF_JOB_QUOTA J, RP_OBJECTIF_QUOTA Q, RP_OBJECTIF O WHERE J.IDCPTEQUOTA = Q.IDCPTEQUOTA AND Q.IDOBJ = O.IDOBJ AND O.VPNAME = 'ZTOBJ'"))
    End Sub

    <Fact>
    Public Sub RunSimulations_RunSchema()
        TestEnv.Sql("INSERT INTO DEVISE_REF_WEB (VPNAME, DEVISE) VALUES ('ZTSCH', 'EUR')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTSCH', 'Suppliers')")
        TestEnv.Sql("INSERT INTO CPTE (COMPTE, VPNAME, AS_TRANSITION_CPTE) VALUES ('ZTTRANSIT', 'ZTSCH', 1)")
        TestEnv.Sql("INSERT INTO PAYBATCH (APP_ORI, APP_DESC, STATUS) VALUES ('ZTSCH', 'to dispatch', 6)")
        Dim l_lngBatch As Long = CLng(TestEnv.Scalar("SELECT MAX(IDBATCH) FROM PAYBATCH WHERE APP_ORI = 'ZTSCH'"))
        ' on the transition account: two transfers of PAYER1 that the schema dispatches, one of PAYER2 that it leaves
        For Each l_arrVir As Object() In New Object()() {New Object() {"PAYER1", 120}, New Object() {"PAYER1", 80}, New Object() {"PAYER2", 50}}
            TestEnv.Sql("INSERT INTO VIR_TMP (IDBATCH, VPNAME, VIR_TYPE, IDCAT, STATUS, REPARTI, PAYEUR, ACCT_FROM, AMOUNT, CURRENCY_AMOUNT, OP_DATE) " &
                        "SELECT ?, 'ZTSCH', 1, IDCAT, 12, 0, ?, 'ZTTRANSIT', ?, 'EUR', SYSDATE FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTSCH'", l_lngBatch, l_arrVir(0), l_arrVir(1))
        Next
        TestEnv.Sql("INSERT INTO RP_SCHEMA (LIBELLE, VPNAME, VIR_TYPE) VALUES ('By category', 'ZTSCH', 1), ('Nothing', 'ZTSCH', 1)")
        Dim l_lngSchema As Long = CLng(TestEnv.Scalar("SELECT IDSCH FROM RP_SCHEMA WHERE VPNAME = 'ZTSCH' AND LIBELLE = 'By category'"))
        TestEnv.Sql("INSERT INTO RP_SCHEMA_REGLE (IDSCH, REG_TYPE, RANK) VALUES (?, 1, 1)", l_lngSchema)
        TestEnv.Sql("INSERT INTO RP_SCHEMA_REGLE_AFF (IDREG, PAYEUR, BANQUE, CPTE, IDNUM) SELECT R.IDREG, 'PAYER1', 'BANK2', 'ACC2', C.IDCAT FROM RP_SCHEMA_REGLE R, CAT_TRANS_PAY C WHERE R.IDSCH = ? AND C.VPNAME = 'ZTSCH'", l_lngSchema)
        Dim l_strSchemas As String = TestEnv.Scalar("SELECT GROUP_CONCAT(IDSCH ORDER BY IDSCH) FROM RP_SCHEMA WHERE VPNAME = 'ZTSCH'").ToString()
        Dim l_oSchema As Object = Facades.Facade("ZALDALIN.RPSchema", "ZTSCH")
        Dim l_strSimulation As String = "", l_strRun As String = ""

        Assert.True(l_oSchema.RunSimulations(l_strSchemas, l_lngBatch, l_strSimulation))
        Assert.Equal("12,12,12", TestEnv.Scalar("SELECT GROUP_CONCAT(STATUS) FROM VIR_TMP WHERE IDBATCH = ?", l_lngBatch))
        Assert.True(l_oSchema.RunSchema(l_lngSchema, l_lngBatch, l_strRun))

        Const DISPATCH As String = "<libelle>By category</libelle><vir_rep>2</vir_rep><cpt_rep>1</cpt_rep><mnt_rep>200</mnt_rep><mntdev_rep>EUR</mntdev_rep><details><detail bank='BANK2' pay='PAYER1' cpte='ACC2'><vir_rep>2</vir_rep><mnt_rep>200</mnt_rep><mntdev_rep>EUR</mntdev_rep></detail></details>"
        Assert.Matches("<vir>3</vir><vir_arep>3</vir_arep><details><schema><id>" & l_lngSchema & "</id><date>[^<]*</date>" & Regex.Escape(DISPATCH) & ".*<schema><id>\d+</id><date>[^<]*</date><libelle>Nothing</libelle><details></details>", l_strSimulation)
        Assert.Contains(DISPATCH, l_strRun)
        Assert.Equal("1 1 ACC2 BANK2,1 1 ACC2 BANK2,11 0 ZTTRANSIT", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', STATUS, REPARTI, ACCT_FROM, BANKEMET) ORDER BY IDTRSVIR) FROM VIR_TMP WHERE IDBATCH = ?", l_lngBatch))
    End Sub

End Class

Imports Xunit

''' <summary>
''' RTRANSACTIONS as a COM client calls it: incident types, withdrawal and replay rules, and the direct debits in
''' incident listed, signalled, typed, cancelled and withdrawn.
''' </summary>
Public Class RTransactionsTests

    Private Const PAGE As String = "<pagination><pagesize>10</pagesize><numelmt>2</numelmt><maxpages>1</maxpages><currentpage>1</currentpage></pagination>"

    <Fact>
    Public Sub CreaTypeInc_ListTypeInc()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTBANK1', 'First bank')")
        Dim l_oRtrn As Object = Facades.Facade("ZALDALIN.RTRANSACTIONS", "ZTINCTYPE")

        l_oRtrn.CreaTypeInc(Facades.Values("BANK", "ZTBANK1", "MOTIFINC", "AC01", "DATEINC", "5", "TYPEINC", "20003"))
        l_oRtrn.CreaTypeInc(Facades.Values("BANK", "ZTBANK2", "MOTIFINC", "MD06", "DATEINC", "10", "TYPEINC", "20007"))

        Assert.Equal(PAGE & "<lsttypeinc><row><nom>First bank</nom><bank>ZTBANK1</bank><motifinc>AC01</motifinc><dateinc>5</dateinc><typeinc>20003</typeinc></row>" &
                     "<row><nom></nom><bank>ZTBANK2</bank><motifinc>MD06</motifinc><dateinc>10</dateinc><typeinc>20007</typeinc></row></lsttypeinc>", l_oRtrn.ListTypeInc("1", "10"))
    End Sub

    <Fact>
    Public Sub CreaRegRetrait_ListRegRetrait_CreaRegleRep_ListRegleRep()
        Dim l_oRtrn As Object = Facades.Facade("ZALDALIN.RTRANSACTIONS", "ZTINCRULE")

        l_oRtrn.CreaRegRetrait(Facades.Values("BANK", "ZTBANKA", "MOTIFINC", "AM04", "TYPEINC", "20003", "FLAG_MODE_RET", "1", "OPTION_MODE_RET", "2",
                                               "ALTREGTRAITFLAG", "1", "ALTREGTRAITDEST_AL", "ops@example.test", "ALTREGTRAITOBJECT", "Debit withdrawn", "ALTREGTRAITMSG", "See the debit"))
        l_oRtrn.CreaRegRetrait(Facades.Values("BANK", "ZTBANKB", "MOTIFINC", "MS02", "TYPEINC", "20004", "FLAG_MODE_RET", "0"))
        l_oRtrn.CreaRegleRep(Facades.Values("BANK", "ZTBANKA", "RSTATUS", "20003", "SEQINIT", "1", "SEQREP", "2"))
        l_oRtrn.CreaRegleRep(Facades.Values("BANK", "ZTBANKB", "RSTATUS", "20004", "SEQINIT", "2", "SEQREP", "2"))

        Assert.Equal(PAGE & "<lstregretrait><row><nom></nom><bank>ZTBANKA</bank><motifinc>AM04</motifinc><typeinc>20003</typeinc><flag_mode_ret>1</flag_mode_ret></row>" &
                     "<row><nom></nom><bank>ZTBANKB</bank><motifinc>MS02</motifinc><typeinc>20004</typeinc><flag_mode_ret>0</flag_mode_ret></row></lstregretrait>", l_oRtrn.ListRegRetrait("1", "10"))
        Assert.Equal(PAGE & "<lstreglerep><row><nom></nom><bank>ZTBANKA</bank><rstatus>20003</rstatus><seqinit>1</seqinit><seqrep>2</seqrep></row>" &
                     "<row><nom></nom><bank>ZTBANKB</bank><rstatus>20004</rstatus><seqinit>2</seqinit><seqrep>2</seqrep></row></lstreglerep>", l_oRtrn.ListRegleRep("1", "10"))
        Assert.Equal("2 ops@example.test Debit withdrawn See the debit", TestEnv.Scalar("SELECT CONCAT_WS(' ', OPTION_MODE_RET, ALERTDEST, ALERTOBJ, ALERTMESS) FROM PAYREGLERET WHERE BANK = 'ZTBANKA'"))
    End Sub

    <Fact>
    Public Sub LstIncTrs_SignalInc_RunTypageInc_AnnulInc_RetraitInc()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (6, 'ZTINC', 'Debits')")
        TestEnv.Sql("INSERT INTO CPTE (COMPTE, VPNAME) VALUES ('FR7630001007941234567890185', 'ZTINC')")
        TestEnv.Sql("INSERT INTO REMISE (IDREMISE, LIB_REMISE, STATUS, VPNAME) VALUES ('93001', 'Debits of June', 8, 'ZTINC')")
        For Each l_strPayer As String In New String() {"PAYER1", "PAYER2", "PAYER3"}
            TestEnv.Sql("INSERT INTO VIR (VPNAME, VIR_TYPE, STATUS, IDREMISE, IDCAT, IDMANDAT, ACCT_FROM, REFERENCE, OP_DATE, AMOUNT, CURRENCY_AMOUNT, BENEF_NAME) " &
                        "SELECT 'ZTINC', 6, 2002, '93001', IDCAT, 93007, 'FR7630001007941234567890185', ?, {ts '2024-06-07 00:00:00'}, 80, 'EUR', ? FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTINC'", "DD-" & l_strPayer, l_strPayer)
        Next
        Dim l_arrIds As String() = TestEnv.Scalar("SELECT GROUP_CONCAT(IDTRSVIR ORDER BY IDTRSVIR) FROM VIR WHERE VPNAME = 'ZTINC'").ToString().Split(","c)
        TestEnv.Sql("INSERT INTO TYPAGEINC (IDTRSVIR, VPNAME, PROFORMNAME, TYPEINC) VALUES (?, 'ZTINC', 'ZTPRFSDD', 20003), (?, 'ZTINC', 'ZTPRFSDD', 20004)", CLng(l_arrIds(0)), CLng(l_arrIds(1)))
        TestEnv.Sql("INSERT INTO PROFIL_PAY_VAR (PROFORMNAME, VARNAME, VARVALUE) VALUES ('ZTPRFSDD', 'prformatregime', '790')")
        TestEnv.Sql("INSERT INTO GESTION_REGLE (VPNAME, SIGNALINC) VALUES ('ZTINC', 1)")
        Dim l_oRtrn As Object = Facades.Facade("ZALDALIN.RTRANSACTIONS", "ZTINC")

        Dim l_strList As String = l_oRtrn.LstIncTrs("1006", " WHERE CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND CPTE.COMPTE = VIR.ACCT_FROM", "1", "10")
        l_oRtrn.SignalInc(Facades.Values("page", "signalinctrs", "NB_REF", "&ref=" & String.Join("&ref=", l_arrIds), "MOTIFINC", "AC01", "DATEINC", "10/06/2024"))
        Dim l_strUntyped As String = l_oRtrn.RunTypageInc()
        l_oRtrn.AnnulInc(Facades.Values("page", "retraitinctrs", "NB_REF", "&ref=" & l_arrIds(1)))
        l_oRtrn.RetraitInc(Facades.Values("page", "retraitinctrs", "NB_REF", "&ref=" & l_arrIds(2)))

        Assert.Contains("<numelmt>3</numelmt>", l_strList)
        Assert.Contains("<lstinctrs><row><idremise>93001</idremise><idtrsvir>" & l_arrIds(2) & "</idtrsvir><status>2002</status><acct_from>FR7630001007941234567890185</acct_from><reference><![CDATA[DD-PAYER3]]></reference><op_date>07/06/2024</op_date><amount>80.00</amount><currency_amount>EUR</currency_amount><payeur><![CDATA[PAYER3]]></payeur>", l_strList)
        Assert.Equal(l_arrIds(2), l_strUntyped)
        Assert.Equal("20003 AC01 2024-06-10,13 AC01,20 AC01", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', STATUS, RTRN_MOTIFINC, CASE WHEN STATUS = 20003 THEN DATE(RTRN_DATEINC) END) ORDER BY IDTRSVIR) FROM VIR WHERE VPNAME = 'ZTINC'"))
        Assert.Equal("20000:AC01,20000:AC01,20000:AC01,20004:,20003:,20:7,13:9", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT(S.STATUS, ':', COALESCE(S.CAUSE, S.IDCAUSE, '')) ORDER BY S.STATUS = 20000 DESC, S.STATUS DESC) FROM STATUS_VIR S, VIR V WHERE S.IDTRSVIR = V.IDTRSVIR AND V.VPNAME = 'ZTINC'"))
    End Sub

    <Fact>
    Public Sub SignalInc_SignalsADebitGivenWithoutIncidentDate()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (6, 'ZTINCND', 'Debits')")
        TestEnv.Sql("INSERT INTO VIR (VPNAME, VIR_TYPE, STATUS, IDCAT, ACCT_FROM, REFERENCE, OP_DATE, AMOUNT, CURRENCY_AMOUNT, BENEF_NAME) " &
                    "SELECT 'ZTINCND', 6, 2002, IDCAT, 'FR7630001007941234567890185', 'DD-NODATE', {ts '2024-06-07 00:00:00'}, 80, 'EUR', 'PAYER1' FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTINCND'")
        Dim l_strId As String = TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE VPNAME = 'ZTINCND'").ToString()

        Facades.Facade("ZALDALIN.RTRANSACTIONS", "ZTINCND").SignalInc(Facades.Values("page", "signalinctrs", "NB_REF", "&ref=" & l_strId, "MOTIFINC", "AC01"))

        Assert.Equal("20000 AC01", TestEnv.Scalar("SELECT CONCAT_WS(' ', STATUS, RTRN_MOTIFINC, RTRN_DATEINC) FROM VIR WHERE VPNAME = 'ZTINCND'"))
    End Sub

End Class

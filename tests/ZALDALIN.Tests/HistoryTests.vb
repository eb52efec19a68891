Imports Xunit

''' <summary>
''' Histories of the payments (ZALDALIN.HISTORY, PAYMENT.HST): remittances, transfers, files and bulk payment jobs.
''' RelaunchPayJob deletes through subqueries that MariaDB reads with share locks on every row of DTSPAYVIR and
''' DTSPAYBATCH (Oracle takes none): the class runs after the parallel ones, so no other class deadlocks with it.
''' </summary>
<Collection("RelaunchPayJob")>
Public Class HistoryTests

    <Fact>
    Public Sub RemittanceTransferFileAndJobHistories_ShowTheEntityPaymentsAndRelaunchAJob()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM) VALUES ('ZTHST', 'History entity')")
        TestEnv.Sql("INSERT INTO CPTE (COMPTE, NOM_COMPTE, VPNAME, DEVISE) VALUES ('ZTHST-ACC1', 'Main account', 'ZTHST', 'EUR')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTHST', 'Suppliers')")
        Dim l_iCat As Integer = CInt(TestEnv.Scalar("SELECT IDCAT FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTHST'"))
        TestEnv.Sql("INSERT INTO DTSPAYJOB (IDJOB, JOBSTATUS, DATECREA, VPNAME, NBRTRN) VALUES ('ZTHSTJOB1', 3, {fn timestampadd(SQL_TSI_DAY, -1, {fn now()})}, 'ZTHST', 3)")
        TestEnv.Sql("INSERT INTO DTSPAYORIFILE (FILENAME, IDJOB) VALUES ('pay.json', 'ZTHSTJOB1')")
        TestEnv.Sql("INSERT INTO DTSPAYBATCH (FILENAME, STATUS, IDFILE) SELECT 'pay.json', 1, IDFILE FROM DTSPAYORIFILE WHERE IDJOB = 'ZTHSTJOB1'")
        Dim l_strBatch As String = TestEnv.Scalar("SELECT IDBATCH FROM DTSPAYBATCH, DTSPAYORIFILE WHERE DTSPAYBATCH.IDFILE = DTSPAYORIFILE.IDFILE AND IDJOB = 'ZTHSTJOB1'").ToString()
        For Each l_strRm As String In New String() {"8801", "8802"}
            TestEnv.Sql("INSERT INTO REMISE (IDREMISE, LIB_REMISE, STATUS, VPNAME, REC_DATE, VUNAME, FULLVUNAME) VALUES (?, ?, 4, 'ZTHST', {ts '2026-12-14 10:00:00'}, 'ALICE', 'Alice Martin')", l_strRm, "Remittance " & l_strRm)
            TestEnv.Sql("INSERT INTO STATUS_REMISE (IDREMISE, STATUS, STATUS_DATE, STATUS_FULLVUNAME, CAUSE) VALUES (?, 4, {ts '2026-12-14 10:05:00'}, 'Alice Martin', 'sent')", l_strRm)
        Next
        For Each l_strRow As String() In New String()() {New String() {"8801", "ZTHST-T1"}, New String() {"8801", "ZTHST-T2"}, New String() {"8802", "ZTHST-T3"}}
            TestEnv.Sql("INSERT INTO VIR (IDBATCH, IDREMISE, VIR_TYPE, IDCAT, ACCT_FROM, ACCT_TO, PAYE, VPNAME, REFERENCE, STATUS, AMOUNT, CURRENCY_AMOUNT, OP_DATE, EXECPRIORIT) " &
                        "VALUES (?, ?, 1, ?, 'ZTHST-ACC1', 'DE89370400440532013000', 'SUPPLIER1', 'ZTHST', ?, 4, 100, 'EUR', {ts '2026-12-15 00:00:00'}, 0)", l_strBatch, l_strRow(0), l_iCat, l_strRow(1))
        Next
        Dim l_strTrs As String = TestEnv.Scalar("SELECT IDTRSVIR FROM VIR WHERE REFERENCE = 'ZTHST-T3'").ToString()
        TestEnv.Sql("INSERT INTO STATUS_VIR (IDTRSVIR, STATUS, STATUS_DATE, STATUS_FULLVUNAME, CAUSE) VALUES (?, 1, {ts '2026-12-14 09:00:00'}, 'Alice Martin', 'created'), (?, 4, {ts '2026-12-14 10:05:00'}, 'Alice Martin', 'sent')", CLng(l_strTrs), CLng(l_strTrs))
        TestEnv.Sql("INSERT INTO PAYCORRID (IDFIC, IDREMISE, IDTRSVIR) SELECT '9901', IDREMISE, IDTRSVIR FROM VIR WHERE VPNAME = 'ZTHST'")
        Dim l_oHst As Object = ComClient.Payment("ZTHST").HST()
        Dim l_strWhere As String = " WHERE VIR.IDCAT = CAT_TRANS_PAY.IDCAT AND VIR.ACCT_FROM = CPTE.COMPTE"

        Dim l_strRms As String = l_oHst.LstHstRm("1", l_strWhere, "1", "10")
        Assert.Contains("<idremise>8801</idremise>", l_strRms)
        Assert.Contains("<lib_remise><![CDATA[Remittance 8802]]></lib_remise>", l_strRms)
        Assert.Contains("<sf><![CDATA[Alice Martin]]></sf>", l_oHst.HstRmStatusList("1", "8801"))
        Dim l_strTrss As String = l_oHst.LstHstTrs("1", l_strWhere, "1", "10")
        Assert.Contains("ZTHST-T1", l_strTrss)
        Assert.Contains("ZTHST-T3", l_strTrss)
        Assert.Contains("sent", l_oHst.HstTrsStatusList("1", l_strTrs))
        Assert.Contains("<idfic>9901</idfic><nbtrs>3</nbtrs><nbrm>2</nbrm>", l_oHst.LstHstFile("1", l_strWhere, "", "1", "10"))

        Dim l_oParams As New ZALDALIN.PayJobListParams With {.sortedcolumn = "IDJOB", .sortorder = "ASC", .pagesize = 10, .currentpage = 1, .filter = New ZALDALIN.PayJobListFilter With {.idjob = "ZTHSTJOB"}}
        Dim l_iTotal As Integer
        Dim l_lstJobs As List(Of ZALDALIN.PayJob) = l_oHst.PayJobList(l_oParams, l_iTotal)
        Assert.Equal("ZTHSTJOB1", l_lstJobs.Single().idjob)
        l_oParams = New ZALDALIN.PayJobListParams With {.sortedcolumn = "REFERENCE", .sortorder = "ASC", .pagesize = 10, .currentpage = 1, .filter = New ZALDALIN.PayJobListFilter()}
        Dim l_lstTrns As List(Of ZALDALIN.PayTrn) = l_oHst.PayTrnListByJob("ZTHSTJOB1", l_oParams, l_iTotal)
        Assert.Equal(3, l_iTotal)
        Assert.Equal("ZTHST-T2", l_lstTrns(1).ref)
        ' A transaction type filter joins the job's conditions.
        l_oParams.filter = New ZALDALIN.PayJobListFilter With {.trntype = "2", .trnref = "T3"}
        l_lstTrns = l_oHst.PayTrnListByJob("ZTHSTJOB1", l_oParams, l_iTotal)
        Assert.Equal("ZTHST-T3", l_lstTrns.Single().ref)
        Assert.Equal(1, l_iTotal)

        l_oHst.RelaunchPayJob("ZTHSTJOB1", "0", Date.Now)
        Assert.Equal(0, CInt(TestEnv.Scalar("SELECT JOBSTATUS FROM DTSPAYJOB WHERE IDJOB = 'ZTHSTJOB1'")))
        Assert.Equal(3, CInt(TestEnv.Scalar("SELECT JOBSTATUS FROM DTSPAYJOBHST WHERE IDJOB = 'ZTHSTJOB1' AND RELANCE = 1")))
        Assert.Equal(0L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM VIR WHERE VPNAME = 'ZTHST'")))
    End Sub

End Class

<CollectionDefinition("RelaunchPayJob", DisableParallelization:=True)>
Public Class RelaunchPayJobCollection
End Class

Imports System.IO
Imports Xunit

''' <summary>
''' APRUN as the scheduler calls it (a COM client): batches associated with their series and the tasks due queued,
''' purges, mandates closed, payment-order operations of a central entity, and the triggers that keep the unified
''' tables in step with the system tables of a product.
''' </summary>
Public Class ApRunTests

    <Fact>
    Public Sub AssoBatchWithAp_RunApSeries()
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (1, 'ZTAPRUN', 'Suppliers')")
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE, APLEVEL) VALUES (0, 1, 'ZTAPRUN', 'series', 1, 0)")
        TestEnv.Sql("INSERT INTO AP_CAT (IDCAT, IDAP) SELECT C.IDCAT, A.IDAP FROM CAT_TRANS_PAY C, AP A WHERE C.VPNAME = 'ZTAPRUN' AND A.VPNAME = 'ZTAPRUN'")
        TestEnv.Sql("INSERT INTO AP_TASK (IDAP, TASKPOS, LABEL, TASKTYPE, RUNTASK) SELECT IDAP, 1, 'Enrich', 1, 1 FROM AP WHERE VPNAME = 'ZTAPRUN' UNION ALL SELECT IDAP, 2, 'Control', 2, 1 FROM AP WHERE VPNAME = 'ZTAPRUN'")
        ' an imported batch, and two transactions typed in without a batch yet
        TestEnv.Sql("INSERT INTO PAYBATCH (APP_ORI, APP_DESC, STATUS, IMPLEVEL, VUNAME) VALUES ('ZTAPRUN', 'imported', 0, 0, 'ZTAPUSER')")
        Dim l_lngImported As Long = CLng(TestEnv.Scalar("SELECT MAX(IDBATCH) FROM PAYBATCH WHERE APP_ORI = 'ZTAPRUN'"))
        For Each l_objBatch As Object In New Object() {l_lngImported, DBNull.Value, DBNull.Value}
            TestEnv.Sql("INSERT INTO VIR_TMP (IDBATCH, VPNAME, IDCAT, VIR_TYPE, VUNAME) SELECT ?, 'ZTAPRUN', IDCAT, 1, 'ZTAPUSER' FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTAPRUN'", l_objBatch)
        Next
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTAPRUN")
        Dim l_iAsso As Integer = 0, l_strWarning As String = ""

        Assert.False(l_oRun.AssoBatchWithAp(l_iAsso))
        Assert.False(l_oRun.RunApSeries("https://pay.example.test:8443/", l_strWarning))

        Dim l_lngTyped As Long = CLng(TestEnv.Scalar("SELECT IDBATCH FROM PAYBATCH WHERE VUNAME = 'ZTAPUSER' AND FILENAME = '$GENIDBATCHFORSYNC$'"))
        Assert.Equal(2, l_iAsso)
        Assert.Equal("", l_strWarning)
        Assert.Equal(2L, CLng(TestEnv.Scalar("SELECT COUNT(*) FROM VIR_TMP WHERE VPNAME = 'ZTAPRUN' AND IDBATCH = ?", l_lngTyped)))
        Assert.Equal("Enrich,Control,Enrich,Control", TestEnv.Scalar("SELECT GROUP_CONCAT(H.LABEL ORDER BY H.IDBATCH, H.IDTASK) FROM AP_EXEC_HST H, AP A WHERE H.IDAP = A.IDAP AND A.VPNAME = 'ZTAPRUN' AND H.STATUS = 0"))
        ' the first task of the series is due on each batch; the second waits for it
        Assert.Equal(":/APTFRFRS?IDBATCH=" & l_lngImported & "&TASKTYPE=1&IDTASK=%&TRANSPORT_PROTOCOL=https&SERVER_PORT=8443&SERVER_NAME=pay.example.test|" &
                     ":/APTFRFRS?IDBATCH=" & l_lngTyped & "&TASKTYPE=1&IDTASK=%&TRANSPORT_PROTOCOL=https&SERVER_PORT=8443&SERVER_NAME=pay.example.test",
                     System.Text.RegularExpressions.Regex.Replace(TestEnv.Scalar("SELECT GROUP_CONCAT(HTTPREQUEST ORDER BY IDBATCH SEPARATOR '|') FROM JOBASYNC WHERE VPNAME = 'ZTAPRUN' AND VUNAME = 'ZTAPUSER' AND FNNAME = 'APTFR' AND STATUS = 0").ToString(), "IDTASK=\d+", "IDTASK=%"))
    End Sub

    <Fact>
    Public Sub RunApPurges_VirMandatBenef()
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE) VALUES (1, 1, 'ZTPRG', 'old transfers', 1), (1, 1, 'ZTPRG', 'old mandates', 20), (1, 1, 'ZTPRG', 'old payees', 0)")
        TestEnv.Sql("INSERT INTO AP_TASK (IDAP, TASKPOS, LABEL, TASKTYPE, RUNTASK) SELECT IDAP, 1, LABEL, 10, 0 FROM AP WHERE VPNAME = 'ZTPRG'")
        TestEnv.Sql("INSERT INTO AP_TASK_CAL (IDTASK, STARTDAYHOUR, CALTYPE) SELECT T.IDTASK, {ts '2024-01-01 01:00:00'}, 0 FROM AP_TASK T, AP A WHERE T.IDAP = A.IDAP AND A.VPNAME = 'ZTPRG'")
        ' transfers created 30 days ago or more, mandates closed 2 months ago or more, payees of the source 2
        For Each l_arrData As Object() In New Object()() {New Object() {1, "trncreanum", 30}, New Object() {1, "trncreasel", 0}, New Object() {20, "mandatinactnum", 2}, New Object() {20, "mandatinactsel", 1}, New Object() {0, "benefsrc", 2}}
            TestEnv.Sql("INSERT INTO AP_TASK_DATA (DATANAME, IDTASK, TSHORT) SELECT ?, T.IDTASK, ? FROM AP_TASK T, AP A WHERE T.IDAP = A.IDAP AND A.VPNAME = 'ZTPRG' AND A.DATATYPE = ?", l_arrData(1), l_arrData(2), l_arrData(0))
        Next
        TestEnv.Sql("INSERT INTO REMISE (IDREMISE, LIB_REMISE, STATUS, VPNAME) VALUES ('94001', 'old remittance', 8, 'ZTPRG')")
        TestEnv.Sql("INSERT INTO VIR (VPNAME, VIR_TYPE, REFERENCE, IDREMISE, REC_DATE, STATUS, BENEF_NAME) VALUES ('ZTPRG', 1, 'OLD-ALONE', NULL, SYSDATE - INTERVAL 60 DAY, 8, 'PAYEE1'), " &
                    "('ZTPRG', 1, 'OLD-IN-REMITTANCE', '94001', SYSDATE - INTERVAL 45 DAY, 8, 'PAYEE1'), ('ZTPRG', 1, 'RECENT', NULL, SYSDATE - INTERVAL 5 DAY, 1, 'PAYEE1')")
        TestEnv.Sql("INSERT INTO MANDAT (VPNAME, REFERENCE, STATUS) VALUES ('ZTPRG', 'MDT-CLOSED-LONG-AGO', 5), ('ZTPRG', 'MDT-CLOSED-LATELY', 5), ('ZTPRG', 'MDT-ACTIVE', 1)")
        TestEnv.Sql("INSERT INTO MANDATHST (IDMANDAT, VPNAME, STATUS, DATE_TIME_CREA) SELECT IDMANDAT, 'ZTPRG', 5, CASE REFERENCE WHEN 'MDT-CLOSED-LATELY' THEN SYSDATE - INTERVAL 10 DAY ELSE SYSDATE - INTERVAL 90 DAY END FROM MANDAT WHERE VPNAME = 'ZTPRG' AND STATUS = 5")
        TestEnv.Sql("INSERT INTO BENEF (BENEF_NAME, VPNAME, BENEF_LABEL, SOURCE) VALUES ('PAYEE1', 'ZTPRG', 'paid', '2'), ('PAYEE2', 'ZTPRG', 'unpaid', '2'), ('PAYEE3', 'ZTPRG', 'other source', '1')")
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTPRG")

        Assert.False(l_oRun.RunApPurges("VIR"))
        Assert.False(l_oRun.RunApPurges("MANDAT"))
        Assert.False(l_oRun.RunApPurges("BENEF"))

        Assert.Equal("RECENT/MDT-ACTIVE,MDT-CLOSED-LATELY/PAYEE1,PAYEE3/0", TestEnv.Scalar("SELECT CONCAT((SELECT GROUP_CONCAT(REFERENCE) FROM VIR WHERE VPNAME = 'ZTPRG'), '/', (SELECT GROUP_CONCAT(REFERENCE ORDER BY REFERENCE) FROM MANDAT WHERE VPNAME = 'ZTPRG'), '/', " &
                                                                                        "(SELECT GROUP_CONCAT(BENEF_NAME ORDER BY BENEF_NAME) FROM BENEF WHERE VPNAME = 'ZTPRG'), '/', (SELECT COUNT(*) FROM REMISE WHERE VPNAME = 'ZTPRG'))"))
    End Sub

    <Fact>
    Public Sub RunCloseMandat_ClosesTheMandatesUnusedForTheMonthsGivenAndNotifiesThoseAboutToBe()
        TestEnv.Sql("INSERT INTO MANDAT (VPNAME, REFERENCE, STATUS, DATE_SIGN) VALUES ('ZTCLOSE', 'MDT-UNUSED-OLD', 1, SYSDATE - INTERVAL 40 MONTH), ('ZTCLOSE', 'MDT-USED-OLD', 1, SYSDATE - INTERVAL 50 MONTH), " &
                    "('ZTCLOSE', 'MDT-USED-LATELY', 1, SYSDATE - INTERVAL 50 MONTH), ('ZTCLOSE2', 'MDT-SOON', 1, SYSDATE - INTERVAL 36 MONTH + INTERVAL 10 DAY)")
        TestEnv.Sql("INSERT INTO MDTMASTER (IDMANDAT, STATUS) VALUES (9501, 1)")
        TestEnv.Sql("UPDATE MANDAT SET IDMANDATORI = 9501 WHERE REFERENCE = 'MDT-USED-OLD'")
        TestEnv.Sql("INSERT INTO VIR (VPNAME, VIR_TYPE, STATUS, IDMANDAT, OP_DATE) SELECT VPNAME, 6, 8, IDMANDAT, CASE REFERENCE WHEN 'MDT-USED-OLD' THEN SYSDATE - INTERVAL 37 MONTH ELSE SYSDATE - INTERVAL 2 MONTH END " &
                    "FROM MANDAT WHERE REFERENCE IN ('MDT-USED-OLD', 'MDT-USED-LATELY')")
        Dim l_oNotif As Object = New ZALDALIN.REQUESTDATA()

        Facades.Facade("ZALDALIN.APRUN", "ZTCLOSE").RunCloseMandat(36, 30, l_oNotif)

        Assert.Equal("MDT-USED-OLD" & Environment.NewLine & "MDT-UNUSED-OLD" & Environment.NewLine, l_oNotif("ZTCLOSE"))
        Assert.Equal("MDT-SOON" & Environment.NewLine, l_oNotif("ZTCLOSE2"))
        Assert.Equal("MDT-SOON:1,MDT-UNUSED-OLD:5 7 $5$ $SYSTEM$,MDT-USED-LATELY:1,MDT-USED-OLD:1/5 7 $5$ $SYSTEM$",
                     TestEnv.Scalar("SELECT CONCAT(GROUP_CONCAT(CONCAT(REFERENCE, ':', CONCAT_WS(' ', STATUS, ID_LAST_ACTION, MOTIF_LAST_MODIF, VUNAME_LAST_ACTION)) ORDER BY REFERENCE), '/', " &
                                    "(SELECT CONCAT_WS(' ', STATUS, ID_LAST_ACTION, MOTIF_LAST_MODIF, VUNAME_LAST_ACTION) FROM MDTMASTER WHERE IDMANDAT = 9501)) FROM MANDAT WHERE VPNAME LIKE 'ZTCLOSE%'"))
    End Sub

    <Fact>
    Public Sub GenIdBatch_GivesTheCentralEntityOneOperationPerSeriesOfItsMembersOrders()
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, IS_CP) VALUES ('ZTCP', 'Central', 1)")
        TestEnv.Sql("INSERT INTO ENTITE (VPNAME, NOM, IS_CP, NAME_CP) VALUES ('ZTFI1', 'Member 1', 0, 'ZTCP'), ('ZTFI2', 'Member 2', 0, 'ZTCP')")
        TestEnv.Sql("INSERT INTO CAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (7, 'ZTCP', 'Orders A'), (7, 'ZTCP', 'Orders B')")
        TestEnv.Sql("INSERT INTO AP (APTYPE, STATUS, VPNAME, LABEL, DATATYPE, APLEVEL, CP) VALUES (0, 1, 'ZTCP', 'Orders A', 7, 0, 0), (0, 1, 'ZTCP', 'Orders B', 7, 0, 0)")
        TestEnv.Sql("INSERT INTO AP_CAT (IDCAT, IDAP) SELECT C.IDCAT, A.IDAP FROM CAT_TRANS_PAY C, AP A WHERE C.VPNAME = 'ZTCP' AND A.VPNAME = 'ZTCP' AND A.LABEL = C.LIBELLE")
        TestEnv.Sql("INSERT INTO AP_TASK (IDAP, TASKPOS, LABEL, TASKTYPE, RUNTASK) SELECT IDAP, 1, 'Group the orders', 10, 1 FROM AP WHERE VPNAME = 'ZTCP'")
        TestEnv.Sql("INSERT INTO ORDERPAYDATA (IDCAT, VPNAME, VIR_TYPE, STATUS) SELECT IDCAT, 'ZTFI1', 7, 14 FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTCP' " &
                    "UNION ALL SELECT IDCAT, 'ZTFI2', 7, 14 FROM CAT_TRANS_PAY WHERE VPNAME = 'ZTCP' AND LIBELLE = 'Orders A'")
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTCP")
        Dim l_strFirst As String = "", l_strSecond As String = "x"

        l_oRun.GenIdBatch("ZTCP", "ZTCPUSER", l_strFirst)
        ' the operations of the first call are still running: none again
        l_oRun.GenIdBatch("ZTCP", "ZTCPUSER", l_strSecond)

        Assert.Equal(TestEnv.Scalar("SELECT GROUP_CONCAT(IDBATCH ORDER BY IDBATCH) FROM PAYBATCH WHERE FILENAME = '$GENIDBATCH$' AND VUNAME = 'ZTCPUSER' AND IMPTYPE = 'op' AND STATUS = 0"), l_strFirst)
        Assert.Equal("", l_strSecond)
        Assert.Equal("Orders A,Orders B", TestEnv.Scalar("SELECT GROUP_CONCAT(A.LABEL ORDER BY E.IDBATCH) FROM AP_EXEC E, AP A WHERE E.IDAP = A.IDAP AND A.VPNAME = 'ZTCP' AND E.IDBATCH IN (" & l_strFirst & ")"))
    End Sub

    <Fact>
    Public Sub RunMigrDataRunSyncData_CarryTheRowsOfTheSystemTablesIntoTheUnifiedTablesWithKeyRows()
        TestEnv.Sql("CREATE TABLE ZT_SYS_CUST (CUST_ID INT NOT NULL PRIMARY KEY, CUST_NAME VARCHAR(64))")
        TestEnv.Sql("INSERT INTO UP_TCO_PARAM (IDPARAM, NAME) VALUES (9601, 'ZTPROD')")
        TestEnv.Sql("INSERT INTO UP_TCO_NAT (IDNAT, IDPARAM) VALUES (9611, 9601)")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_TAB (IDSTAB, NAME, IDNAT, ALIAS) VALUES (9621, 'ZT_SYS_CUST', 9611, 'ZTCUST')")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_ELM (IDSELM, IDSTAB, NAME) VALUES (9631, 9621, 'CUST_ID'), (9632, 9621, 'CUST_NAME')")
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_TAB (IDUTAB, NAME, IDNAT, ALIAS) VALUES (9641, 'ZT_UNI_PARTY', 9611, 'ZTPARTY')")
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_ELM (IDUELM, IDUTAB, NAME, USETOPK, CANINSERT, FORMULE) VALUES (9651, 9641, 'PARTY_ID', 1, 1, NULL), (9652, 9641, 'PARTY_NAME', 0, 1, NULL), (9653, 9641, 'HOLDING', 0, 1, '''$HOLDING$''')")
        TestEnv.Sql("INSERT INTO UP_TCO_MAP (IDSELM, IDUELM) VALUES (9631, 9651), (9632, 9652)")
        Dim l_strDir As String = Path.Combine(TestEnv.InstallPath(), "sync") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(l_strDir)
        ' the model makes the unified table, the data of the product its key rows
        File.WriteAllText(l_strDir & "xrtsolutionmodel.sql", "CREATE TABLE ZT_UNI_PARTY (PARTY_ID INT, PARTY_NAME VARCHAR(64), HOLDING VARCHAR(32))")
        File.WriteAllText(l_strDir & "xrtsolutiondata[ZTPROD].sql", "INSERT INTO UP_TCO_SYS_PK (STABNAME, FIELDNAME, NATURE, LNG, PKNAME, PKNATURE, PKLNG) VALUES ('ZT_SYS_CUST', 'CUST_ID', 'NUMERIC', '10,0', 'CUST_ID', 'NUMERIC', '10,0');" & vbLf &
                          "INSERT INTO UP_TCO_UNI_PK (UTABNAME, FIELDNAME, NATURE, LNG, PKNAME, PKNATURE, PKLNG) VALUES ('ZT_UNI_PARTY', 'PARTY_ID', 'NUMERIC', '10,0', 'PARTY_ID', 'NUMERIC', '10,0')")
        File.WriteAllText(l_strDir & "insteadofmap[ZTPROD].xml", "<lsttrt/>")
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTSYNC")

        l_oRun.RunMigrData("ZTPROD", "fcs.dbo", "fcs", "fcs.dbo", "fcs", l_strDir)
        l_oRun.RunSyncData("ZTPROD", "fcs.dbo", "fcs.dbo", "HOLD1", l_strDir)
        TestEnv.Sql("INSERT INTO ZT_SYS_CUST (CUST_ID, CUST_NAME) VALUES (1, 'Ann'), (2, 'Bob'), (3, 'Cid')")
        TestEnv.Sql("UPDATE ZT_SYS_CUST SET CUST_NAME = 'Anna' WHERE CUST_ID = 1")
        TestEnv.Sql("DELETE FROM ZT_SYS_CUST WHERE CUST_ID = 2")
        ' the key rows go: RunCleanSync's SQL Server branch has no MariaDB form of their columns
        TestEnv.Sql("DELETE FROM UP_TCO_SYS_PK WHERE STABNAME = 'ZT_SYS_CUST'")
        TestEnv.Sql("DELETE FROM UP_TCO_UNI_PK WHERE UTABNAME = 'ZT_UNI_PARTY'")

        Assert.Equal("1 Anna HOLD1,3 Cid HOLD1", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', PARTY_ID, PARTY_NAME, HOLDING) ORDER BY PARTY_ID) FROM ZT_UNI_PARTY"))
        Assert.Equal(3, Directory.GetFiles(l_strDir).Length)
    End Sub

    <Fact>
    Public Sub RunCleanSync_DropsTheTriggersOfRunSyncDataInTheSqlServerAndOracleBranches()
        TestEnv.Sql("CREATE TABLE ZT_SYS_ITEM (ITEM_ID INT NOT NULL PRIMARY KEY)")
        TestEnv.Sql("CREATE TABLE ZT_SYS_SITE (SITE_ID INT NOT NULL PRIMARY KEY)")
        TestEnv.Sql("CREATE TABLE ZT_UNI_REF (REF_ID INT)")
        TestEnv.Sql("INSERT INTO UP_TCO_PARAM (IDPARAM, NAME) VALUES (9701, 'ZTCLEAN')")
        TestEnv.Sql("INSERT INTO UP_TCO_NAT (IDNAT, IDPARAM) VALUES (9711, 9701)")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_TAB (IDSTAB, NAME, IDNAT, ALIAS) VALUES (9721, 'ZT_SYS_ITEM', 9711, 'ZTITEM'), (9722, 'ZT_SYS_SITE', 9711, 'ZTSITE')")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_ELM (IDSELM, IDSTAB, NAME) VALUES (9731, 9721, 'ITEM_ID'), (9732, 9722, 'SITE_ID')")
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_TAB (IDUTAB, NAME, IDNAT, ALIAS) VALUES (9741, 'ZT_UNI_REF', 9711, 'ZTREF')")
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_ELM (IDUELM, IDUTAB, NAME, USETOPK, CANINSERT) VALUES (9751, 9741, 'REF_ID', 1, 1)")
        TestEnv.Sql("INSERT INTO UP_TCO_MAP (IDSELM, IDUELM) VALUES (9731, 9751), (9732, 9751)")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_PK (STABNAME, FIELDNAME, NATURE, LNG, PKNAME, PKNATURE, PKLNG) VALUES ('ZT_SYS_ITEM', 'ITEM_ID', 'NUMERIC', '10,0', 'ITEM_ID', 'NUMERIC', '10,0')")
        Dim l_strTriggers As String = "SELECT COUNT(*) FROM information_schema.TRIGGERS WHERE TRIGGER_NAME LIKE 'UP\_ZTITEM\_%' OR TRIGGER_NAME LIKE 'UP\_ZTSITE\_%'"
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTCLEAN")

        For Each l_iType As Short In New Short() {2, 1}
            l_oRun.DsnFiType = 2
            l_oRun.RunSyncData("ZTCLEAN", "fcs.dbo", "fcs.dbo", "", Path.GetTempPath())
            Assert.Equal(6L, CLng(TestEnv.Scalar(l_strTriggers)))
            ' the Oracle branch with the key row, then the SQL Server one without it (its key-column forms have no MariaDB form)
            l_oRun.DsnFiType = l_iType
            l_oRun.RunCleanSync("ZTCLEAN", "fcs.dbo", "fcs.dbo")
            TestEnv.Sql("DELETE FROM UP_TCO_SYS_PK WHERE STABNAME = 'ZT_SYS_ITEM'")
            Assert.Equal(0L, CLng(TestEnv.Scalar(l_strTriggers)))
        Next
    End Sub

    <Fact>
    Public Sub RunMigrData_MakesOneMigrationProcedurePerSystemTableWhoseCallsFillTheUnifiedTable()
        m_Product("ZTMIGR", 9801, "BOOK", "ACCT", "BANK")
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_ELM (IDUELM, IDUTAB, NAME, USETOPK, CANINSERT, FORMULE) VALUES (9853, 9841, 'BOOK_ORIGIN', 0, 1, '''MIGR''')")
        TestEnv.Sql("INSERT INTO ZT_SYS_ACCT (ACCT_ID, ACCT_NAME) VALUES (1, 'acct one'), (2, 'acct two')")
        TestEnv.Sql("INSERT INTO ZT_SYS_BANK (BANK_ID, BANK_NAME) VALUES (11, 'bank eleven'), (12, 'bank twelve')")
        Dim l_strDir As String = Path.Combine(TestEnv.InstallPath(), "migr") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(l_strDir)
        ' the model makes the unified table, the data of the product marks its nature for the migration
        File.WriteAllText(l_strDir & "xrtsolutionmodel.sql", "CREATE TABLE ZT_UNI_BOOK (BOOK_ID INT, BOOK_NAME VARCHAR(64), BOOK_ORIGIN VARCHAR(8))")
        File.WriteAllText(l_strDir & "xrtsolutiondata[ZTMIGR].sql", "UPDATE UP_TCO_NAT SET MIGRSYSTOUNI = 1 WHERE IDNAT = 9811")
        File.WriteAllText(l_strDir & "insteadofmap[ZTMIGR].xml", "<lsttrt/>")
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTMIGR")

        l_oRun.RunMigrData("ZTMIGR", "fcs.dbo", "fcs", "fcs.dbo", "fcs", l_strDir)
        TestEnv.Sql("CALL UP_ZTACCT_MIGR()")
        TestEnv.Sql("CALL UP_ZTBANK_MIGR()")

        Assert.Equal("UP_ZTACCT_MIGR,UP_ZTBANK_MIGR", TestEnv.Scalar("SELECT GROUP_CONCAT(ROUTINE_NAME ORDER BY ROUTINE_NAME) FROM information_schema.ROUTINES WHERE ROUTINE_NAME IN ('UP_ZTACCT_MIGR', 'UP_ZTBANK_MIGR', 'UP_ZTBOOK_MIGR')"))
        Assert.Equal("1 acct one MIGR,2 acct two MIGR,11 bank eleven MIGR,12 bank twelve MIGR", TestEnv.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(' ', BOOK_ID, BOOK_NAME, BOOK_ORIGIN) ORDER BY BOOK_ID) FROM ZT_UNI_BOOK"))
    End Sub

    <Fact>
    Public Sub RunMigrData_MakesTheProcedureOfATableWithoutParentAfterASkippedChildTable()
        m_Product("ZTMSKIP", 9401, "LINK", "SUB", "TOP")
        ' SUB (first nature) is a child of TOP (second nature) and has a child of its own, so it is skipped; TOP has no parent
        TestEnv.Sql("INSERT INTO UP_TCO_NAT (IDNAT, IDPARAM) VALUES (9412, 9401)")
        TestEnv.Sql("UPDATE UP_TCO_SYS_TAB SET IDNAT = 9412 WHERE IDSTAB = 9422")
        TestEnv.Sql("UPDATE UP_TCO_SYS_TAB SET CHILDOF = 9422 WHERE IDSTAB = 9421")
        TestEnv.Sql("INSERT INTO UP_TCO_SYS_TAB (IDSTAB, NAME, IDNAT, CHILDOF, ALIAS) VALUES (9429, 'ZT_SYS_LEAF', 9413, 9421, 'ZTLEAF')")
        Dim l_strDir As String = Path.Combine(TestEnv.InstallPath(), "migrskip") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(l_strDir)
        File.WriteAllText(l_strDir & "xrtsolutionmodel.sql", "CREATE TABLE ZT_UNI_LINK (LINK_ID INT, LINK_NAME VARCHAR(64))")
        File.WriteAllText(l_strDir & "xrtsolutiondata[ZTMSKIP].sql", "UPDATE UP_TCO_NAT SET MIGRSYSTOUNI = 1, MIGRSYSTOUNIORDER = IDNAT WHERE IDNAT IN (9411, 9412)")
        File.WriteAllText(l_strDir & "insteadofmap[ZTMSKIP].xml", "<lsttrt/>")
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTMSKIP")

        l_oRun.RunMigrData("ZTMSKIP", "fcs.dbo", "fcs", "fcs.dbo", "fcs", l_strDir)

        Assert.Equal("UP_ZTTOP_MIGR", TestEnv.Scalar("SELECT GROUP_CONCAT(ROUTINE_NAME ORDER BY ROUTINE_NAME) FROM information_schema.ROUTINES WHERE ROUTINE_NAME IN ('UP_ZTSUB_MIGR', 'UP_ZTTOP_MIGR')"))
    End Sub

    <Fact>
    Public Sub RunCleanMigr_DropsTheMigrationProceduresOfTheProductInTheSqlServerAndOracleBranches()
        m_Product("ZTCMIGR", 9901, "ROOM", "DESK", "DOOR")
        Dim l_strProcedures As String = "SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_NAME IN ('UP_ZTROOM_MIGR', 'UP_ZTDESK_MIGR', 'UP_ZTDOOR_MIGR')"
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTCMIGR")

        For Each l_iType As Short In New Short() {2, 1}
            For Each l_strAlias As String In New String() {"ZTROOM", "ZTDESK", "ZTDOOR"}
                TestEnv.Sql("CREATE PROCEDURE UP_" & l_strAlias & "_MIGR AS BEGIN NULL; END;")
            Next
            l_oRun.DsnFiType = l_iType
            l_oRun.RunCleanMigr("ZTCMIGR", "fcs.dbo", "fcs.dbo")
            Assert.Equal(0L, CLng(TestEnv.Scalar(l_strProcedures)))
        Next
    End Sub

    <Fact>
    Public Sub RunCleanUpgrade_DropsTheUpgradeProceduresOfTheProductInTheSqlServerAndOracleBranches()
        m_Product("ZTCUPG", 9951, "LAKE", "POND", "WELL")
        Dim l_strProcedures As String = "SELECT COUNT(*) FROM information_schema.ROUTINES WHERE ROUTINE_NAME IN ('UP_ZTLAKE_UPGRADE', 'UP_ZTPOND_UPGRADE', 'UP_ZTWELL_UPGRADE')"
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTCUPG")

        For Each l_iType As Short In New Short() {2, 1}
            For Each l_strAlias As String In New String() {"ZTLAKE", "ZTPOND", "ZTWELL"}
                TestEnv.Sql("CREATE PROCEDURE UP_" & l_strAlias & "_UPGRADE AS BEGIN NULL; END;")
            Next
            l_oRun.DsnFiType = l_iType
            l_oRun.RunCleanUpgrade("ZTCUPG", "fcs.dbo", "fcs.dbo")
            Assert.Equal(0L, CLng(TestEnv.Scalar(l_strProcedures)))
        Next
    End Sub

    <Fact>
    Public Sub RunCleanSyncMigrUpgrade_CloseTheirConnectionOnceDone()
        Dim l_strConnections As String = "SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'fcs'"
        Dim l_oRun As Object = Facades.Facade("ZALDALIN.APRUN", "ZTCCONN")
        Dim l_lngBefore As Long = CLng(TestEnv.Scalar(l_strConnections))

        l_oRun.RunCleanSync("ZTCCONN", "fcs.dbo", "fcs.dbo")
        l_oRun.RunCleanMigr("ZTCCONN", "fcs.dbo", "fcs.dbo")
        l_oRun.RunCleanUpgrade("ZTCCONN", "fcs.dbo", "fcs.dbo")

        Assert.InRange(CLng(TestEnv.Scalar(l_strConnections)), 0L, l_lngBefore)
    End Sub

    ''' <summary>
    ''' The catalogue rows of the product p_strProduct (ids from p_iId): its system tables ZT_SYS_&lt;name&gt; of p_arrSys
    ''' (made here, alias ZT&lt;name&gt;, columns &lt;name&gt;_ID and &lt;name&gt;_NAME) mapped to the columns &lt;p_strUni&gt;_ID
    ''' (key) and &lt;p_strUni&gt;_NAME of its unified table ZT_UNI_&lt;p_strUni&gt; (alias ZT&lt;p_strUni&gt;).
    ''' </summary>
    Private Sub m_Product(ByVal p_strProduct As String, ByVal p_iId As Integer, ByVal p_strUni As String, ParamArray p_arrSys As String())
        TestEnv.Sql("INSERT INTO UP_TCO_PARAM (IDPARAM, NAME) VALUES (?, ?)", p_iId, p_strProduct)
        TestEnv.Sql("INSERT INTO UP_TCO_NAT (IDNAT, IDPARAM) VALUES (?, ?)", p_iId + 10, p_iId)
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_TAB (IDUTAB, NAME, IDNAT, ALIAS) VALUES (?, ?, ?, ?)", p_iId + 40, "ZT_UNI_" & p_strUni, p_iId + 10, "ZT" & p_strUni)
        TestEnv.Sql("INSERT INTO UP_TCO_UNI_ELM (IDUELM, IDUTAB, NAME, USETOPK, CANINSERT) VALUES (?, ?, ?, 1, 1), (?, ?, ?, 0, 1)", p_iId + 50, p_iId + 40, p_strUni & "_ID", p_iId + 51, p_iId + 40, p_strUni & "_NAME")
        For l_iTab As Integer = 0 To p_arrSys.Length - 1
            Dim l_strSys As String = p_arrSys(l_iTab)
            TestEnv.Sql("CREATE TABLE ZT_SYS_" & l_strSys & " (" & l_strSys & "_ID INT NOT NULL PRIMARY KEY, " & l_strSys & "_NAME VARCHAR(64))")
            TestEnv.Sql("INSERT INTO UP_TCO_SYS_TAB (IDSTAB, NAME, IDNAT, ALIAS) VALUES (?, ?, ?, ?)", p_iId + 20 + l_iTab, "ZT_SYS_" & l_strSys, p_iId + 10, "ZT" & l_strSys)
            TestEnv.Sql("INSERT INTO UP_TCO_SYS_ELM (IDSELM, IDSTAB, NAME) VALUES (?, ?, ?), (?, ?, ?)", p_iId + 30 + 2 * l_iTab, p_iId + 20 + l_iTab, l_strSys & "_ID", p_iId + 31 + 2 * l_iTab, p_iId + 20 + l_iTab, l_strSys & "_NAME")
            TestEnv.Sql("INSERT INTO UP_TCO_MAP (IDSELM, IDUELM) VALUES (?, ?), (?, ?)", p_iId + 30 + 2 * l_iTab, p_iId + 50, p_iId + 31 + 2 * l_iTab, p_iId + 51)
        Next
    End Sub

End Class

using System;
using System.Collections.Generic;
using System.IO;
using DALLEMEX;
using Xunit;

/// <summary>BKINTRADAY, BKOPERATION and BKSTATUS jobs (TorsaTo BKSTMT.cs, BKSTMT.OperationDetailsStatus.cs) on imported files.</summary>
public class IntradayOperationStatusTests : StmtTestBase
{
    [Fact]
    public void IntradayBalancesTransactionsAndDetailsAreListed()
    {
        Import("statement.json", 1, "JSON");
        Import("intraday.json", 2, "JSON");
        INTRASTMT l_oIntraday = new INTRASTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = User().ActiveConnection };
        int l_iCount = 0;
        var l_oBalances = l_oIntraday.IntradayBalancesList(User(), new INTRASTMT.sqlparamsbal { sortedColumn = "ACCOUNT", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = new INTRASTMT.sqlfilterbal() }, ref l_iCount);
        Assert.Single(l_oBalances);

        l_iCount = 0;
        var l_oTransactions = l_oIntraday.IntradayTransactionList(User(), new INTRASTMT.sqlparamstrn { sortedColumn = "ACCOUNT", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new INTRASTMT.sqlfiltertrn { searchdebname = "JANE" } }, ref l_iCount);
        Assert.Equal(1, l_iCount);
        Assert.Equal("E2E-INTRA-1", l_oTransactions[0].reference);
        Assert.Equal("Order 7", l_oTransactions[0].otherinfos.reminfo);

        l_iCount = 0;
        var l_oDetails = l_oIntraday.IntradayDetailList(User(), new INTRASTMT.sqlparamsdet { sortedColumn = "", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new INTRASTMT.sqlfilterdet { identry = l_oTransactions[0].identry.ToString() } }, ref l_iCount);
        Assert.Equal("JANE ROE", l_oDetails[0].otherinfos.debname);
    }

    [Fact]
    public void IntradayReportsGiveTheRunningBalanceFromTheStatementClosingBalance()
    {
        Import("statement.json", 1, "JSON");
        Import("intraday.json", 2, "JSON");
        // the report gives no account currency (taken as EUR), and an earlier one of the day has no entries yet
        TestEnv.Sql("UPDATE DTSACCTRPT_REPORT SET ACCOUNTCURRENCY = NULL");
        TestEnv.Sql("INSERT INTO DTSACCTRPT_REPORT (CREATIONDATETIME, IBANACCOUNTID, ACCOUNTCURRENCY, VPNAME, LOCALACCOUNTID) VALUES ('2024-03-06 09:00:00', 'FR7630001007941234567890185', 'EUR', '" + _ORIGIN_ + "', '" + _ACCOUNT_ + "')");
        int l_iCount = 0;
        var l_oReports = new INTRASTMT(Widgets(), "SELFWORKING", "", User()).IntradayReportList(User(), new INTRASTMT.sqlparamsrpt { pageSize = 10, currentPage = 1,
            filter = new INTRASTMT.sqlfilterrpt { idstmt = TestEnv.Scalar("SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT").ToString() } }, ref l_iCount);
        Assert.Equal(new List<string> { "1,187.50", "1,137.50" }, l_oReports.ConvertAll(r => r.totamount));
    }

    [Fact]
    public void NotificationsAreListedWithTransactionsAndDetails()
    {
        Import("notification.xml", 3, "CAMT054");
        OPESTMT l_oOperation = new OPESTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = User().ActiveConnection };
        int l_iCount = 0;
        var l_oTransactions = l_oOperation.OperationTransactionList(User(), new OPESTMT.sqlparamstrn { sortedColumn = "ACCOUNT", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = new OPESTMT.sqlfiltertrn() }, ref l_iCount);
        Assert.Equal("MDT-9", l_oTransactions[0].otherinfos.mdtid);

        l_iCount = 0;
        var l_oDetails = l_oOperation.OperationDetailList(User(), new OPESTMT.sqlparamsdet { sortedColumn = "", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new OPESTMT.sqlfilterdet { identry = l_oTransactions[0].identry.ToString() } }, ref l_iCount);
        Assert.Equal("ENERGY CO", l_oDetails[0].otherinfos.credname);

        l_iCount = 0;
        Assert.Single(l_oOperation.OperationNotificationsList(User(), Notifications("ACCOUNT", new OPESTMT.sqlfilternotif()), ref l_iCount));
        l_iCount = 0;
        Assert.Equal(1, l_oOperation.OperationConsolidatedNotificationsList(User(), Notifications("GROUP", new OPESTMT.sqlfilternotif()), ref l_iCount)[0].nbtype);
        l_iCount = 0;
        var l_oBank = l_oOperation.OperationBankNotificationsList(User(), Notifications("BANK", new OPESTMT.sqlfilternotif()), ref l_iCount)[0];
        Assert.Equal(1, l_oBank.nbtype);

        var l_oHisto = new OPESTMT.sqlfilternotif { origin = _ORIGIN_, group = "GRP-MAIN", bank = l_oBank.bank, account = _ACCOUNT_, accountcurr = "EUR" };
        l_iCount = 0;
        Assert.Equal(1, l_oOperation.OperationNotificationsHisto(User(), Notifications("", l_oHisto), ref l_iCount)[0].nbtype);
        l_iCount = 0;
        Assert.NotEmpty(l_oOperation.OperationBankNotificationsHisto(User(), Notifications("", l_oHisto), ref l_iCount));
        l_iCount = 0;
        Assert.Equal(1, l_oOperation.OperationConsolidatedNotificationsHisto(User(), Notifications("", l_oHisto), ref l_iCount)[0].nbtype);
    }

    [Fact]
    public void NotificationTypesListANotificationWhoseEntriesAreAllHidden()
    {
        Import("notification.xml", 3, "CAMT054");
        TestEnv.Sql("UPDATE DTSACCTNTF_ENTRY SET STATUS = 'PDNG';");
        int l_iCount = 0;
        var l_oTypes = new OPESTMT(Widgets(), "SELFWORKING", "", User()).OperationNotificationsTypes(User(), Notifications("",
            new OPESTMT.sqlfilternotif { origin = _ORIGIN_, account = _ACCOUNT_, accountcurr = "EUR", searchdatefrom = "2024-03-07", withpendingstatus = "0" }), ref l_iCount);
        Assert.Equal(0, l_oTypes[0].nbope);
    }

    private static OPESTMT.sqlparamsnotif Notifications(string p_strSortedColumn, OPESTMT.sqlfilternotif p_oFilter)
    {
        return new OPESTMT.sqlparamsnotif { sortedColumn = p_strSortedColumn, sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = p_oFilter };
    }

    [Fact]
    public void DirectDebitDataIsWrittenForControl()
    {
        Import("notification.xml", 3, "CAMT054");
        string l_strFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_prelev.json");
        new OPESTMT(Widgets(), "SELFWORKING", "", User()).OperationGetDataToCtrl(User(), l_strFile, "2000-01-01 00:00:00", "PRELEV");
        Assert.StartsWith("{\"datalist\":", File.ReadAllText(l_strFile));
    }

    [Fact]
    public void StatusFilesRemittancesAndTransactionsAreListed()
    {
        Import("status.xml", 5, "PAIN002");
        STATUSSTMT l_oStatus = new STATUSSTMT(Widgets(), "SELFWORKING", "", User());
        int l_iCount = 0;
        var l_oFiles = l_oStatus.StatusFilesList(User(), new STATUSSTMT.sqlparamsfile { sortedColumn = "BANK", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = new STATUSSTMT.sqlfilterfile() }, ref l_iCount);
        Assert.Equal("PART", l_oFiles[0].status);
        Assert.Equal(2, l_oFiles[0].nbtrn);

        l_iCount = 0;
        var l_oRemittances = l_oStatus.StatusRemittancesList(User(), new STATUSSTMT.sqlparamsremittance { sortedColumn = "BANK", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new STATUSSTMT.sqlfilterremittance { remid = "REM-001", amount1type = ">=", amount1 = "299.99" } }, ref l_iCount);
        Assert.Equal(1, l_iCount);
        Assert.Equal(2, l_oRemittances[0].idstatus.Count);

        l_iCount = 0;
        var l_oTransactions = l_oStatus.StatusTransactionsList(User(), new STATUSSTMT.sqlparamstransaction { sortedColumn = "TRNID", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new STATUSSTMT.sqlfiltertransaction { status = "RJCT" } }, ref l_iCount);
        Assert.Equal("AC04", l_oTransactions[0].statusreasoncode);
        Assert.Equal("SUPPLIER B", l_oTransactions[0].otherinfos.credname);
    }

    [Fact]
    public void OptionsOfIntradayOperationAndStatusAreSaved()
    {
        new INTRASTMT(Widgets(), "SELFWORKING", "", User()).IntradayOptionsSave(User(), new List<INTRASTMT.IntradayOption> { new INTRASTMT.IntradayOption { name = "cols", value = "a,b" } });
        var l_oIntra = new List<INTRASTMT.IntradayOption>();
        new INTRASTMT(Widgets(), "SELFWORKING", "", User()).IntradayOptionsGet(User(), ref l_oIntra);
        Assert.Equal("a,b", l_oIntra[0].value);

        new OPESTMT(Widgets(), "SELFWORKING", "", User()).OperationOptionsSave(User(), new List<OPESTMT.OperationOption> { new OPESTMT.OperationOption { name = "cols", value = "c" } });
        var l_oOpe = new List<OPESTMT.OperationOption>();
        new OPESTMT(Widgets(), "SELFWORKING", "", User()).OperationOptionsGet(User(), ref l_oOpe);
        Assert.Equal("c", l_oOpe[0].value);

        new STATUSSTMT(Widgets(), "SELFWORKING", "", User()).StatusOptionsSave(User(), new List<STATUSSTMT.StatusOption> { new STATUSSTMT.StatusOption { name = "cols", value = "d" } });
        var l_oSts = new List<STATUSSTMT.StatusOption>();
        new STATUSSTMT(Widgets(), "SELFWORKING", "", User()).StatusOptionsGet(User(), ref l_oSts);
        Assert.Equal("d", l_oSts[0].value);
    }

    [Fact]
    public void StatementsMovementsAndOperationsArePrintedToPdf()
    {
        Import("statement.json", 1, "JSON");
        Import("intraday.json", 2, "JSON");
        Import("notification.xml", 3, "CAMT054");
        string l_strDsn = User().ActiveConnection;
        string l_strStmt = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_publishing.pdf");
        new ACCTSTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = l_strDsn }.PublishingPdf("STMTACCOUNT", new[] { TestEnv.Scalar("SELECT IDSTMT FROM DTSACCTSTMT_STATEMENT").ToString() }, l_strStmt);
        Assert.StartsWith("%PDF", File.ReadAllText(l_strStmt));
        string l_strIntra = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_publishing.pdf");
        new INTRASTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = l_strDsn }.PublishingPdf("TRNINTRADAY", new[] { TestEnv.Scalar("SELECT MIN(IDENTRY) FROM DTSACCTRPT_ENTRY").ToString() }, l_strIntra);
        Assert.StartsWith("%PDF", File.ReadAllText(l_strIntra));
        string l_strOpe = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + "_publishing.pdf");
        new OPESTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = l_strDsn }.PublishingPdf("TRNOPE", new[] { TestEnv.Scalar("SELECT MIN(IDENTRY) FROM DTSACCTNTF_ENTRY").ToString() }, l_strOpe);
        Assert.StartsWith("%PDF", File.ReadAllText(l_strOpe));
    }
}

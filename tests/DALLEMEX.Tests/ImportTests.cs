using System;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ImportTests : StmtTestBase
{
    [Fact]
    public void StatementJsonIsImported()
    {
        string l_strReport = Import("statement.json", 1, "JSON");
        Assert.Contains("\"status\":\"created\"", l_strReport.Replace(" ", ""));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_STATEMENT WHERE LOCALACCOUNTID = '30001007941234567890185'")));
        Assert.Equal(2L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_ENTRY")));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_ENTRYDETAILS WHERE DEBTORNAME = 'JOHN DOE'")));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_E_CHRGS WHERE TYPE = 'COMM'")));
    }

    [Fact]
    public void IntradayReportIsImported()
    {
        string l_strReport = Import("intraday.json", 2, "JSON");
        Assert.Contains("\"status\":\"created\"", l_strReport.Replace(" ", ""));
        Assert.Equal(2L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTRPT_ENTRY")));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTRPT_ENTRYDETAILS WHERE DEBTORNAME = 'JANE ROE'")));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTRPT_BALANCE")));
    }

    [Fact]
    public void NotificationIsImported()
    {
        string l_strReport = Import("notification.xml", 3, "CAMT054");
        Assert.Contains("\"status\":\"created\"", l_strReport.Replace(" ", ""));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTNTF_ENTRY")));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTNTF_ENTRYDETAILS WHERE CREDITORNAME = 'ENERGY CO'")));
    }

    [Fact]
    public void StatusFileIsImported()
    {
        string l_strReport = Import("status.xml", 5, "PAIN002");
        Assert.Contains("\"status\":\"created\"", l_strReport.Replace(" ", ""));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTATUS_REMITTANCE")));
        Assert.Equal(2L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTATUS_TRANSACTIONS")));
        Assert.Equal(2L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTATUS_REM_NBSTATUS")));
    }

    [Fact]
    public void StatementsAfterARejectedOneAreImportedWithoutItsCharges()
    {
        string l_strReport = Import("statements-rejected.json", 1, "JSON");
        Assert.Contains("\"nbrstmtcreated\":\"1\",\"nbrstmtrejected\":\"1\"", l_strReport.Replace(" ", ""));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_STATEMENT WHERE STATEMENTID = 2002")));
        Assert.Equal(0L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_E_CHRGS")));
    }

    [Fact]
    public void StatusMessagesAfterARejectedOneAreImported()
    {
        string l_strReport = Import("status-rejected.json", 5, "JSON");
        Assert.Contains("\"nbrmessagecreated\":\"1\",\"nbrmessagerejected\":\"1\"", l_strReport.Replace(" ", ""));
        Assert.Equal(1L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTATUS_REMITTANCE WHERE ORIGINALPAYMENTINFORMATIONIDEN = 'REM-003'")));
    }
}

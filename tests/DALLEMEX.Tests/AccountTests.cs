using System;
using System.Collections.Generic;
using System.IO;
using DALLEMEX;
using Xunit;

/// <summary>BKACCOUNT jobs (TorsaTo BKSTMT.svc.cs, BKSTMT.Accounts.svc.cs, BKSTMT.RightsDeleteActivation.cs) on an imported statement.</summary>
public class AccountTests : StmtTestBase
{
    public AccountTests()
    {
        Import("statement.xml", 1, "CAMT053");
    }

    private static ACCTSTMT Account()
    {
        return new ACCTSTMT(Widgets(), "SELFWORKING", "", User()) { DsnFi = User().ActiveConnection };
    }

    private static ACCTSTMT.sqlparamsbal Balances(string p_strSortedColumn)
    {
        return new ACCTSTMT.sqlparamsbal { sortedColumn = p_strSortedColumn, sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = new ACCTSTMT.sqlfilterbal { searchdateto = "2024-03-06" } };
    }

    private static ACCTSTMT.sqlparamstrn Transactions()
    {
        return new ACCTSTMT.sqlparamstrn { sortedColumn = "ACCOUNT", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true, filter = new ACCTSTMT.sqlfiltertrn() };
    }

    [Fact]
    public void BalancesAreListedByGroupBankAndAccountWithHistories()
    {
        // by value date, then by operation date
        foreach (bool l_bOpeDate in new[] { false, true })
        {
            int l_iCount = 0;
            var l_oBalances = Account().AccountBalancesList(User(), Balances("ACCOUNT"), ref l_iCount, l_bOpeDate, false);
            Assert.Equal(1, l_iCount);
            Assert.Equal(_ACCOUNT_, l_oBalances[0].account);
            Assert.Equal("1,137.50", l_oBalances[0].calcclosingamount);

            l_iCount = 0;
            Assert.Single(Account().AccountBankBalancesList(User(), Balances("BANK"), ref l_iCount, l_bOpeDate, false));
            l_iCount = 0;
            Assert.NotEmpty(Account().AccountConsolidatedBalancesList(User(), Balances("GROUP"), ref l_iCount, l_bOpeDate, false));
            var l_oParams = Balances("EVTDATE");
            l_oParams.filter.origin = _ORIGIN_;
            l_oParams.filter.account = _ACCOUNT_;
            l_oParams.filter.accountcurr = "EUR";
            l_iCount = 0;
            Assert.NotEmpty(Account().AccountBalancesHisto(User(), l_oParams, ref l_iCount, l_bOpeDate, false));
        }
    }

    [Fact]
    public void BalanceIsCorrected()
    {
        Account().AccountBalancesCorrect(User(), true, _ORIGIN_, _ACCOUNT_, "EUR", "2024-03-05", 10.25m, "manual fix");
        Assert.Equal(1137.50m + 10.25m, Convert.ToDecimal(TestEnv.Scalar("SELECT CLOSINGBALANCEAMOUNT FROM DTSACCTSTMT_STATEMENT")));
        Assert.Equal(3L, Convert.ToInt64(TestEnv.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_ENTRY")));
    }

    [Fact]
    public void TransactionsAndDetailsAreListedWithFilters()
    {
        int l_iCount = 0;
        var l_oParams = Transactions();
        var l_oList = Account().AccountTransactionList(User(), l_oParams, ref l_iCount, false);
        Assert.Equal(2, l_iCount);
        var l_oFees = l_oList.Find(t => t.reference == "REF-002");
        Assert.Equal("COMM", l_oFees.otherinfos.charges[0].chgtype);

        l_oParams.filter.searchamount1type = "<=";
        l_oParams.filter.searchamount1 = "-12.50";
        l_oParams.filter.searchamount2type = ">";
        l_oParams.filter.searchamount2 = "-12.51";
        l_iCount = 0;
        Assert.Single(Account().AccountTransactionList(User(), l_oParams, ref l_iCount, false).FindAll(t => t.reference == "REF-002"));

        var l_oPayment = l_oList.Find(t => t.reference == "E2E-001");
        l_iCount = 0;
        var l_oDetails = Account().AccountDetailList(User(), new ACCTSTMT.sqlparamsdet { sortedColumn = "", sortOrder = "ASC", pageSize = 10, currentPage = 1, bGetCount = true,
            filter = new ACCTSTMT.sqlfilterdet { intra = "0", identry = l_oPayment.identry.ToString(), searchinstramount1type = "=", searchinstramount1 = "150.00" } }, ref l_iCount);
        Assert.Single(l_oDetails);
        Assert.Equal("JOHN DOE", l_oDetails[0].otherinfos.debname);
    }

    [Fact]
    public void FilterListsAreBuilt()
    {
        Assert.Contains("BNPAFRPPXXX", Account().AdditionalList(User(), 1));
        Assert.Contains("ACME", Account().AdditionalList(User(), 2));
        Assert.Contains(_ORIGIN_, Account().AdditionalList(User(), 1000));
    }

    [Fact]
    public void OptionsAreSavedAndRead()
    {
        Account().AccountOptionsSave(User(), new List<ACCTSTMT.AccountOption> { new ACCTSTMT.AccountOption { name = "pagesize", value = "50" } });
        var l_oOptions = new List<ACCTSTMT.AccountOption>();
        Account().AccountOptionsGet(User(), ref l_oOptions);
        Assert.Equal("50", l_oOptions.Find(o => o.name == "pagesize").value);
    }
}

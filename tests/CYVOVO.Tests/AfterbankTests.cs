using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using CYVOVO;
using Newtonsoft.Json.Linq;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class AfterbankTests
{
    private static readonly string s_strBaseUrl = TestEnv.StartServers(Path.Combine(TestEnv.Root, "tests/CYVOVO.Tests/data"));

    private readonly AFTERBANK m_oAB = new AFTERBANK { DsnFi = TestEnv.Odbc, DsnFiType = 2, Product = "ORIG1" };

    public AfterbankTests()
    {
        TestEnv.Sql("DELETE FROM CYVOVOCONFIGELMNT;\nDELETE FROM CYVOVOCONFIG;");
    }

    private void Configure(string p_strKey = "SK-TEST")
    {
        m_oAB.SetConfig(s_strBaseUrl, p_strKey, new List<AFTERBANK.AfterBankId>
        {
            new AFTERBANK.AfterBankId { srvc = "bbva", usr = "acme", pwd = Convert.ToBase64String(Encoding.UTF8.GetBytes("s3c+r&t=1")) }
        }, "ORIG1");
    }

    private void Subscribe(string p_strSrvc, params string[] p_arrProducts)
    {
        m_oAB.ManageSrvcInfo(new AFTERBANK.AFTERBANKSPRODUCTSLIST { productslist = p_arrProducts.Select(p => new AFTERBANK.AFTERBANKSPRODUCTS { product = p, iban = "ES00" + p }).ToList() }, p_strSrvc);
    }

    [Fact]
    public void SettingsAreSavedAndReadBack()
    {
        Configure();
        Configure();
        var (l_strUrl, l_strKey, l_oIds, l_strOrigin) = m_oAB.GetConfig();
        Assert.Equal(s_strBaseUrl, l_strUrl);
        Assert.Equal("SK-TEST", l_strKey);
        Assert.Equal("acme", Assert.Single(l_oIds).usr);
        Assert.Equal("ORIG1", l_strOrigin);
        Assert.Equal(new[] { "bbva" }, m_oAB.ConfiguretedBanks());
    }

    [Fact]
    public void SubscriptionsAreListedByPageUpdatedAndDeleted()
    {
        Subscribe("caixa", "C1");
        Subscribe("bbva", "P1", "P2");
        Subscribe("sabadell", "S1");
        Subscribe("bbva", "P2");

        int l_iTotal = 0;
        var l_oPage = m_oAB.SrvcList(new AFTERBANK.SrvcParams { sortedColumn = "SRVCNAME", sortOrder = "DESC", pageSize = 2, currentPage = 1 }, ref l_iTotal);
        Assert.Equal(3, l_iTotal);
        Assert.Equal(new[] { "sabadell", "caixa" }, l_oPage.srvcs.Select(s => s.srvcname));
        l_oPage = m_oAB.SrvcList(new AFTERBANK.SrvcParams { sortOrder = "ASC", pageSize = 2, currentPage = 1 }, ref l_iTotal);
        Assert.Equal(new[] { "P2" }, l_oPage.srvcs.Single(s => s.srvcname == "bbva").products);

        m_oAB.SrvcDelete(new[] { "caixa", "sabadell" });
        l_oPage = m_oAB.SrvcList(new AFTERBANK.SrvcParams { pageSize = 10, currentPage = 1 }, ref l_iTotal);
        Assert.Equal(1, l_iTotal);
    }

    /// <summary>
    /// The position-2 data rows of another provider in the same tables, one under the name of an Afterbanks
    /// subscription, are neither listed nor pulled as subscriptions of Afterbanks.
    /// </summary>
    [Fact]
    public void SubscriptionsOfAnotherProviderAreNeitherListedNorPulled()
    {
        Configure();
        TestEnv.Sql("INSERT INTO CYVOVOCONFIGELMNT (PROVIDER, ELTPOS) VALUES ('OTHER', 2);\n" +
                    "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID, CONFIGDATANAME, TVARCHAR) SELECT CONFIGELMNTID, 'bbva', 'X1' FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'OTHER';\n" +
                    "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID, CONFIGDATANAME, TVARCHAR) SELECT CONFIGELMNTID, 'other', 'X2' FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'OTHER';");
        Subscribe("bbva", "P1");

        int l_iTotal = 0;
        var l_oPage = m_oAB.SrvcList(new AFTERBANK.SrvcParams { pageSize = 10, currentPage = 1 }, ref l_iTotal);
        Assert.Equal(1, l_iTotal);
        Assert.Equal(new[] { "P1" }, l_oPage.srvcs.Single(s => s.srvcname == "bbva").products);

        var l_oFile = Assert.Single(m_oAB.GetFileToIntrdayImp("01-12-2026"));
        JObject l_oJson = JObject.Parse(File.ReadAllText(l_oFile.Item1));
        File.Delete(l_oFile.Item1);
        Assert.Equal("P1", (string)l_oJson["Report"].Single()["AccountId"]);
    }

    [Fact]
    public void SupportedBanksAreAskedWithTheServiceKey()
    {
        Configure();
        Assert.Equal(new[] { "bbva", "santander" }, m_oAB.SupportedBanks());

        Configure("WRONG");
        Assert.Contains("403", Assert.Throws<Exception>(() => m_oAB.SupportedBanks()).Message);
    }

    [Fact]
    public void ProductsOfASubscriptionComeWithTheirIban()
    {
        Configure();
        var l_oProducts = m_oAB.ProductsList("bbva").productslist;
        Assert.Equal(new[] { "P1", "P2" }, l_oProducts.Select(p => p.product));
        Assert.Equal("ES9121000418450200051332", l_oProducts[0].iban);
        Assert.Equal("Afterbanks settings incomplete. Please check your configuration.", Assert.Throws<Exception>(() => m_oAB.ProductsList("santander")).Message);
    }

    /// <summary>A subscription saved without products is pulled as a file without reports.</summary>
    [Fact]
    public void IntradayPullOfASubscriptionWithoutProductsWritesAFileWithoutReports()
    {
        Configure();
        Subscribe("bbva");
        var l_oFile = Assert.Single(m_oAB.GetFileToIntrdayImp("01-12-2026"));
        JObject l_oJson = JObject.Parse(File.ReadAllText(l_oFile.Item1));
        File.Delete(l_oFile.Item1);
        Assert.Equal(0, (int)l_oJson["NbofReports"]);
    }

    [Fact]
    public void IntradayPullWritesTheFileOfTheStoredProductsSinceTheStartDate()
    {
        Configure();
        m_oAB.ManageSrvcInfo(new AFTERBANK.AFTERBANKSPRODUCTSLIST { productslist = new List<AFTERBANK.AFTERBANKSPRODUCTS>
        {
            new AFTERBANK.AFTERBANKSPRODUCTS { product = "P1", iban = "ES9121000418450200051332" },
            new AFTERBANK.AFTERBANKSPRODUCTS { product = "PX", iban = "ES1000000000000000000000" }
        } }, "bbva");

        Tuple<string, string>[] l_arrFiles = m_oAB.GetFileToIntrdayImp("01-12-2026");
        var l_oFile = Assert.Single(l_arrFiles);
        Assert.Equal("ORIG1", l_oFile.Item2);
        Assert.EndsWith("[bbva]_intrdayfile.json", l_oFile.Item1);

        JObject l_oJson = JObject.Parse(File.ReadAllText(l_oFile.Item1));
        File.Delete(l_oFile.Item1);
        Assert.Equal(1, (int)l_oJson["NbofReports"]);
        Assert.Equal(2, (int)l_oJson["NbofEntries"]);
        JToken l_oReport = l_oJson["Report"][0];
        Assert.Equal("P1", (string)l_oReport["AccountId"]);
        Assert.Equal("21000418450200051332", (string)l_oReport["ReportLocalAccountId"]);
        JToken l_oEntry = l_oReport["Entry"][0];
        Assert.Equal(12.50m, (decimal)l_oEntry["Amount"]);
        Assert.False((bool)l_oEntry["CreditIndicator"]);
        Assert.Equal("2026-12-01 00:00:00", (string)l_oEntry["BookingDateTime"]);
        Assert.Equal("1 - Combustible", (string)l_oEntry["AdditionnalEntryInformation"]);
        Assert.Null((string)l_oReport["Entry"][1]["AdditionnalEntryInformation"]);
    }
}

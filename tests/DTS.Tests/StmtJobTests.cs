using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Script.Serialization;
using UMAPILib;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts with statement workers that wake every 2 seconds (stmtasyncfrequency) and
    /// the given settings; its database gets the referential of the DALLEMEX tests; XRT is signed in. Stopped on
    /// Dispose.
    /// </summary>
    public class StmtHost : IDisposable
    {
        public readonly string Run;
        public readonly int Port;
        public readonly int DbPort;
        public readonly string Url;
        public string[] Session;
        private readonly string[] m_aSettings;

        public StmtHost() : this(new string[0])
        {
        }

        protected StmtHost(params string[] p_aSettings)
        {
            Run = Path.Combine(Path.GetTempPath(), "dts-stmt-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Port = TestEnv.FreePort();
            DbPort = TestEnv.FreePort();
            Url = "http://127.0.0.1:" + Port;
            m_aSettings = new[] { "start", Run, Port.ToString(), "stmtasyncfrequency=2" }.Concat(p_aSettings).ToArray();
            try
            {
                DtsHost.Script(DbPort, m_aSettings);
                Sql(File.ReadAllText(DataFile("referential.sql")));
                Session = Login("XRT", "xrt-pwd");
            }
            catch (Exception)
            {
                DtsHost.Script(DbPort, "stop", Run);
                throw;
            }
        }

        public void Dispose()
        {
            DtsHost.Script(DbPort, "stop", Run);
            Directory.Delete(Run, true);
        }

        /// <summary>Stops the server and starts it again on the same run folder and database.</summary>
        public void Restart()
        {
            DtsHost.Script(DbPort, "stop", Run);
            DtsHost.Script(DbPort, m_aSettings);
        }

        /// <summary>Signs a user of WG1 in (web session of UMAPILib); the session headers.</summary>
        public string[] Login(string p_strUser, string p_strPassword)
        {
            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(Run, "datalinks.xml"));
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.Workgroup = "WG1";
            l_oUser.LoginWeb(p_strUser, p_strPassword, true, "CS", "FCS Web");
            return new[] { "SageUser", p_strUser, "SageWkGrp", "WG1", "SageAuth", l_oUser.m_WebSession };
        }

        /// <summary>A seed file of the DALLEMEX tests (tests/DALLEMEX.Tests/Data).</summary>
        public static string DataFile(string p_strName)
        {
            return Path.Combine(TestEnv.Root, "tests", "DALLEMEX.Tests", "Data", p_strName);
        }

        private OdbcConnection m_Open()
        {
            OdbcConnection l_oConn = new OdbcConnection(DtsHost.Odbc(DbPort));
            l_oConn.Open();
            return l_oConn;
        }

        /// <summary>Runs the statements of a script (separated by lines ending with ';') on the server's database.</summary>
        public void Sql(string p_strScript)
        {
            using (OdbcConnection l_oConn = m_Open())
            {
                foreach (string l_strStmt in Regex.Split(p_strScript, @";\s*(\r?\n|$)"))
                {
                    if (l_strStmt.Trim().Length == 0) continue;
                    using (OdbcCommand l_oCmd = new OdbcCommand(l_strStmt, l_oConn)) l_oCmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>First column of the first row of a query on the server's database.</summary>
        public object Scalar(string p_strSql, params object[] p_aValues)
        {
            return DtsHost.Scalar(DbPort, p_strSql, p_aValues);
        }

        /// <summary>Polls a query until it gives p_strExpected (or 30 seconds passed); its last value.</summary>
        public string WaitFor(string p_strExpected, string p_strSql, params object[] p_aValues)
        {
            return DtsHost.WaitFor(DbPort, p_strExpected, p_strSql, p_aValues);
        }

        /// <summary>POST of a JSON body to a BKSTMT operation as XRT; the JSON reply, its error number checked.</summary>
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody)
        {
            TestHttp.Reply l_oReply = TestHttp.Send("POST", Url + "/" + p_strOperation, new JavaScriptSerializer().Serialize(p_oBody), "application/json", Session);
            Assert.True(l_oReply.Status == 200, p_strOperation + ": HTTP " + l_oReply.Status + " " + l_oReply.Body);
            Dictionary<string, object> l_dicReply = l_oReply.Json;
            Assert.True(TestHttp.Error(l_dicReply) == 0, p_strOperation + ": " + l_oReply.Body);
            return l_dicReply;
        }

        /// <summary>
        /// Posts a seed file for import (BsPostImport, zipped and base64 encoded as the widget sends it) and waits until
        /// the statement task I imported it (status 2); the job id.
        /// </summary>
        public string Import(string p_strFile, string p_strType, string p_strFormat, string p_strOrigin = "ORIG1")
        {
            byte[] l_arrFile;
            using (MemoryStream l_oOut = new MemoryStream())
            {
                using (GZipStream l_oZip = new GZipStream(l_oOut, CompressionMode.Compress))
                {
                    byte[] l_arrBytes = File.ReadAllBytes(DataFile(p_strFile));
                    l_oZip.Write(l_arrBytes, 0, l_arrBytes.Length);
                }
                l_arrFile = l_oOut.ToArray();
            }
            string l_strJob = (string)Post("DTSBKSTMT/bspostimport", new { file = Convert.ToBase64String(l_arrFile), origin = p_strOrigin, mode = "0", format = p_strFormat, type = p_strType, ctrlconti = "0", ctrlinte = "0" })["idjob"];
            Assert.Equal("2", WaitFor("2", "SELECT JOBSTATUS FROM DTSSTMTJOB WHERE IDJOB = ?", l_strJob));
            return l_strJob;
        }

        public static IEnumerable<Dictionary<string, object>> List(Dictionary<string, object> p_dicReply, string p_strName)
        {
            return DtsHost.List(p_dicReply, p_strName);
        }

        /// <summary>Paging and sort of a list request.</summary>
        public static Dictionary<string, object> Page(string p_strSortedColumn, object p_oFilter)
        {
            return new Dictionary<string, object> { { "filter", p_oFilter }, { "sortedColumn", p_strSortedColumn }, { "sortOrder", "ASC" }, { "pageSize", 100 }, { "currentPage", 1 }, { "bGetCount", true } };
        }
    }

    /// <summary>The statement server with the purge of intraday reports older than 1 day, run every 2 seconds.</summary>
    public class StmtPurgeHost : StmtHost
    {
        public StmtPurgeHost() : base("rptdeletedays=1", "stmtdeletefrequency=2")
        {
        }
    }

    /// <summary>
    /// The bank statement jobs of the DTS server (BKSTMT service and StmtTasks workers) against one started server:
    /// imports queued by BsPostImport and run by the tasks I and IV, the lists, the report / export definitions run by
    /// the tasks III and II, groups and PDF publishing.
    /// </summary>
    public class StmtJobTests : IClassFixture<StmtHost>
    {
        private const string _ACCOUNT_ = "30001007941234567890185";
        private readonly StmtHost m_oHost;

        public StmtJobTests(StmtHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        [Fact]
        public void BsPostImport_IsImportedByTaskIAndItsReportLoadedByTaskIVThenFollowed()
        {
            string l_strJob = m_oHost.Import("statement.json", "1", "JSON");
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT STATUS FROM DTSSTMTIMPRPT WHERE IDJOB = ? AND IBANACCOUNTID = 'FR7630001007941234567890185'", l_strJob));

            Dictionary<string, object> l_dicRep = m_oHost.Post("DTSBKSTMT/bsfollowimport", new { idjob = l_strJob, origin = "ORIG1" });
            using (GZipStream l_oZip = new GZipStream(new MemoryStream(Convert.FromBase64String((string)l_dicRep["file"])), CompressionMode.Decompress))
            using (StreamReader l_oReader = new StreamReader(l_oZip))
            {
                Assert.Contains("\"nbrstmtcreated\": \"1\"", l_oReader.ReadToEnd());
            }
        }

        [Fact]
        public void AccountLists_GiveTheImportedStatement()
        {
            m_oHost.Import("statement.json", "1", "JSON");

            Dictionary<string, object> l_dicBalance = StmtHost.List(m_oHost.Post("DTSBKSTMT/accountbalanceslist", StmtHost.Page("ACCOUNT", new { })), "accountbalancelist").Single(b => (string)b["account"] == _ACCOUNT_);
            Assert.Equal("ACME", l_dicBalance["entity"]);
            Assert.Equal(DateTime.Today.AddDays(-1).ToString("M/d/yyyy", CultureInfo.InvariantCulture), l_dicBalance["closingdate"]);
            Dictionary<string, object> l_dicGroup = StmtHost.List(m_oHost.Post("DTSBKSTMT/accountconsolidatedbalanceslist", StmtHost.Page("GROUP", new { balancetype = "0", searchdateto = DateTime.Today.ToString("yyyy-MM-dd") })), "accountbalancelist").Single();
            Assert.Equal("GRP-MAIN", l_dicGroup["group"]);
            Dictionary<string, object> l_dicEntry = StmtHost.List(m_oHost.Post("DTSBKSTMT/accounttransactionslist", StmtHost.Page("ACCOUNT", new { })), "accounttransactionlist").Single(t => (string)t["description"] == "Customer payment");
            Dictionary<string, object> l_dicDetail = StmtHost.List(m_oHost.Post("DTSBKSTMT/accountdetailslist", StmtHost.Page("REFERENCE", new { intra = "0", identry = Convert.ToString(l_dicEntry["identry"]) })), "accountdetaillist").Single();
            Assert.Equal("Invoice 42", l_dicDetail["description"]);
            m_oHost.Post("DTSBKSTMT/accountoptionssave", new { options = new[] { new { name = "USEINTRADAY", value = "1" } } });
            Dictionary<string, object> l_dicOptions = m_oHost.Post("DTSBKSTMT/accountoptionsget", new { });
            Assert.Equal("1", StmtHost.List(l_dicOptions, "options").Single(o => (string)o["name"] == "USEINTRADAY")["value"]);
            Assert.Contains("ORIG1", ((ArrayList)l_dicOptions["originlist"]).Cast<string>());
        }

        [Fact]
        public void IntradayLists_GiveTheImportedReport()
        {
            m_oHost.Import("intraday.json", "2", "JSON");

            Dictionary<string, object> l_dicBalance = StmtHost.List(m_oHost.Post("DTSBKSTMT/intradaybalanceslist", StmtHost.Page("ACCOUNT", new { })), "accountbalancelist").Single(b => (string)b["account"] == _ACCOUNT_);
            Assert.Equal(1, l_dicBalance["nbcredit"]);
            Assert.Equal(1, l_dicBalance["nbdebit"]);
            Dictionary<string, object> l_dicEntry = StmtHost.List(m_oHost.Post("DTSBKSTMT/intradaytransactionslist", StmtHost.Page("ACCOUNT", new { })), "accounttransactionlist").Single(t => (string)t["description"] == "Incoming transfer");
            Assert.Equal("Order 7", StmtHost.List(m_oHost.Post("DTSBKSTMT/intradaydetailslist", StmtHost.Page("REFERENCE", new { identry = Convert.ToString(l_dicEntry["identry"]) })), "accountdetaillist").Single()["description"]);
            m_oHost.Post("DTSBKSTMT/intradayoptionssave", new { options = new[] { new { name = "DIRECTACCOUNT", value = "1" } } });
            Assert.Equal("1", StmtHost.List(m_oHost.Post("DTSBKSTMT/intradayoptionsget", new { }), "options").Single(o => (string)o["name"] == "DIRECTACCOUNT")["value"]);
        }

        [Fact]
        public void IntradayConsolidatedBalancesList_ByPartOfAnAccount_GivesTheGroupOfTheMatchingAccounts()
        {
            m_oHost.Import("statement.json", "1", "JSON");
            m_oHost.Import("intraday.json", "2", "JSON");

            Dictionary<string, object> l_dicGroup = StmtHost.List(m_oHost.Post("DTSBKSTMT/intradayconsolidatedbalanceslist", StmtHost.Page("GROUP", new { account = "0079412" })), "accountbalancelist").Single(g => (string)g["group"] == "GRP-MAIN");
            Assert.Equal("1|1,137.50|1,187.50|50.00", l_dicGroup["nbaccounts"] + "|" + l_dicGroup["closingamount"] + "|" + l_dicGroup["nextclosingamount"] + "|" + l_dicGroup["nextvariation"]);
            Assert.Empty(StmtHost.List(m_oHost.Post("DTSBKSTMT/intradayconsolidatedbalanceslist", StmtHost.Page("GROUP", new { account = "99999" })), "accountbalancelist"));
        }

        /// <summary>A transaction list filtered by an account matches it exactly unless bMatchExactAccount is false.</summary>
        [Fact]
        public void AccountTransactionsList_ByAnAccount_MatchesItExactlyByDefault()
        {
            m_oHost.Import("statement.json", "1", "JSON");

            Assert.Empty(StmtHost.List(m_oHost.Post("DTSBKSTMT/accounttransactionslist", StmtHost.Page("ACCOUNT", new { account = "0079412" })), "accounttransactionlist"));
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/accounttransactionslist", StmtHost.Page("ACCOUNT", new { account = _ACCOUNT_ })), "accounttransactionlist"), t => (string)t["description"] == "Customer payment");
        }

        /// <summary>The bank's description is its correspondence in the transcoding table BIC_DESC.</summary>
        [Fact]
        public void IntradayConsolidatedBalancesList_ByPartOfABankDescription_GivesTheGroupOfTheBanksAccounts()
        {
            m_oHost.Sql("INSERT INTO XC_TABLES (NOM, DESCRIPTION) VALUES ('BIC_DESC', 'Bank descriptions');\n" +
                        "INSERT INTO XC_TRANSCO (ID_TABLE, INPUT, OUTPUT) SELECT ID_TABLE, 'BNPAFRPP', 'BNP Paribas Paris' FROM XC_TABLES WHERE NOM = 'BIC_DESC';");
            m_oHost.Import("statement.json", "1", "JSON");
            m_oHost.Import("intraday.json", "2", "JSON");

            Dictionary<string, object> l_dicGroup = StmtHost.List(m_oHost.Post("DTSBKSTMT/intradayconsolidatedbalanceslist", StmtHost.Page("GROUP", new { libbank = "Paribas" })), "accountbalancelist").Single(g => (string)g["group"] == "GRP-MAIN");
            Assert.Equal("1|1,137.50|1,187.50|50.00", l_dicGroup["nbaccounts"] + "|" + l_dicGroup["closingamount"] + "|" + l_dicGroup["nextclosingamount"] + "|" + l_dicGroup["nextvariation"]);
        }

        [Fact]
        public void OperationLists_GiveTheImportedNotification()
        {
            m_oHost.Import("notification.xml", "3", "CAMT054");

            Dictionary<string, object> l_dicNotification = StmtHost.List(m_oHost.Post("DTSBKSTMT/operationnotificationslist", StmtHost.Page("ACCOUNT", new { })), "operationnotificationlist").Single(n => (string)n["account"] == _ACCOUNT_);
            Assert.Equal(1, l_dicNotification["nbope"]);
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/operationtransactionslist", StmtHost.Page("ACCOUNT", new { })), "accounttransactionlist"), t => (string)t["description"] == "Direct debit");
            Dictionary<string, object> l_dicTypes = m_oHost.Post("DTSBKSTMT/operationnotificationstypes", new
            {
                filter = new { origin = "ORIG1", account = _ACCOUNT_, accountcurr = "EUR", creationdate = "2024-03-07" }, pageSize = 100, currentPage = 1, bGetCount = true
            });
            Assert.Equal(1, StmtHost.List(l_dicTypes, "operationnotificationlist").Single(t => (string)t["type"] == "PMNTIDDTESDD")["nbope"]);
        }

        [Fact]
        public void OperationGetDataToCtrl_GivesTheCreditsOfTheStatements()
        {
            m_oHost.Import("statement.json", "1", "JSON");

            Dictionary<string, object> l_dicRep = m_oHost.Post("DTSBKSTMT/operationgetdatatoctrl", new { lastrun = "2000-01-01 00:00:00", type = "CREDIT" });
            using (GZipStream l_oZip = new GZipStream(new MemoryStream(Convert.FromBase64String((string)l_dicRep["file"])), CompressionMode.Decompress))
            using (StreamReader l_oReader = new StreamReader(l_oZip))
            {
                Assert.Contains("\"debtorname\":\"JOHN DOE\"", l_oReader.ReadToEnd());
            }
        }

        [Fact]
        public void StatusLists_GiveTheImportedStatusFile()
        {
            m_oHost.Import("status.xml", "5", "PAIN002");

            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/statusfileslist", StmtHost.Page("BANK", new { })), "statusfilelist"), f => (string)f["msgid"] == "STS-001" && (string)f["status"] == "PART");
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/statusremittanceslist", StmtHost.Page("BANK", new { })), "statusremittancelist"), r => (string)r["remid"] == "REM-001");
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/statustransactionslist", StmtHost.Page("BANK", new { })), "statustransactionlist"), t => (string)t["idendid"] == "E2E-PAY-1");
        }

        /// <summary>
        /// A daily report definition is due (DTSCANRUNRPT): task III queues its job, task II generates it; the
        /// generated report is listed and its file given; it is not due again the same day.
        /// </summary>
        [Fact]
        public void ReportDefinition_IsQueuedByTaskIIIAndGeneratedByTaskII()
        {
            m_oHost.Import("statement.json", "1", "JSON");
            Dictionary<string, object> l_dicCreate = m_oHost.Post("DTSBKSTMT/reportingreportcreate", new
            {
                origin = "ORIG1", foruser = "XRT", language = "1033", type = "1", subtype = "5", name = "DAILY", title = "Daily balances", format = "1",
                imppertyp = "0", curimpperval = "1", allaccounts = "1", group = "0", sort1 = "0",
                execdatefrom = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd"), execdateto = "0", periodtype = "1", periodday = "1"
            });
            int l_iRptId = (int)l_dicCreate["elmntid"];

            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(JOBSTATUS) FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
            string l_strJob = Convert.ToString(m_oHost.Scalar("SELECT IDJOB FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
            Assert.Equal(0, Convert.ToInt32(m_oHost.Scalar("SELECT DTSCANRUNRPT(?) FROM DUAL", l_iRptId)));

            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/rptgenlist", StmtHost.Page("RPTLABEL", new { })), "rptgenlist"), r => (string)r["rptidjob"] == l_strJob && (string)r["rptstatus"] == "2");
            Assert.NotEmpty((string)m_oHost.Post("DTSBKSTMT/rptgengetfile", new { rptjob = l_strJob })["rptfile"]);
            m_oHost.Post("DTSBKSTMT/rptgendelete", new { listrptjob = new[] { l_strJob } });
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSSTMTRPTJOB WHERE IDJOB = ?", l_strJob)));
        }

        /// <summary>The setups of reports, exports and purges: updated, read, listed (also for a user) and deleted.</summary>
        [Fact]
        public void Setups_AreUpdatedReadListedAndDeleted()
        {
            string l_strFrom = DateTime.Today.AddDays(7).ToString("yyyy-MM-dd");
            var l_oReport = new Dictionary<string, object>
            {
                { "origin", "ORIG1" }, { "foruser", "XRT" }, { "language", "1033" }, { "type", "1" }, { "subtype", "5" }, { "name", "SETUP" }, { "title", "Report" }, { "format", "1" },
                { "imppertyp", "0" }, { "curimpperval", "1" }, { "allaccounts", "1" }, { "group", "0" }, { "sort1", "0" }, { "execdatefrom", l_strFrom }, { "execdateto", "0" }, { "periodtype", "1" }, { "periodday", "1" }
            };
            var l_oExport = new Dictionary<string, object>
            {
                { "origin", "ORIG1" }, { "foruser", "XRT" }, { "language", "1033" }, { "type", "101" }, { "subtype", "1" }, { "name", "SETUP" }, { "title", "Export" }, { "format", "21" },
                { "imppertyp", "0" }, { "curimpperval", "1" }, { "allaccounts", "1" }, { "allbanks", "1" }, { "onlynotexported", "0" }, { "fields", new[] { "STMT.IBANACCOUNTID" } },
                { "execdatefrom", l_strFrom }, { "execdateto", "0" }, { "exectime", "00:00:00" }, { "periodtype", "1" }, { "periodday", "1" }
            };
            var l_oDelete = new Dictionary<string, object>
            {
                { "origin", "ORIG1" }, { "foruser", "XRT" }, { "type", "204" }, { "name", "SETUP" }, { "title", "Purge" }, { "imppertyp", "0" }, { "curimpperval", "7" }, { "allaccounts", "1" },
                { "execdatefrom", l_strFrom }, { "execdateto", "0" }, { "periodtype", "1" }, { "periodday", "1" }
            };
            foreach (var l_oSetup in new[] { new { Item = "report", Op = "reportingreport", Data = "reportingreportdata", List = "reports", Ids = "reportslist", Body = l_oReport },
                                              new { Item = "export", Op = "exportingexport", Data = "exportingexportdata", List = "exports", Ids = "exportslist", Body = l_oExport },
                                              new { Item = "delete", Op = "delete", Data = "deletedata", List = "deletes", Ids = "deleteslist", Body = l_oDelete } })
            {
                int l_iId = (int)m_oHost.Post("DTSBKSTMT/" + l_oSetup.Op + "create", l_oSetup.Body)["elmntid"];
                l_oSetup.Body["elmntid"] = l_iId;
                l_oSetup.Body["title"] = "Updated " + l_oSetup.Item;
                m_oHost.Post("DTSBKSTMT/" + l_oSetup.Op + "update", l_oSetup.Body);
                Assert.Equal("1", ((Dictionary<string, object>)m_oHost.Post("DTSBKSTMT/" + l_oSetup.Data, new { elmntid = l_iId })["data"])["allaccounts"]);
                Assert.Equal("Updated " + l_oSetup.Item, StmtHost.List(m_oHost.Post("DTSBKSTMT/" + l_oSetup.Op + "list", new { }), l_oSetup.List).Single(r => (int)r["elmntid"] == l_iId)["title"]);
                Assert.Contains("ORIG1", ((ArrayList)m_oHost.Post("DTSBKSTMT/" + l_oSetup.Op + "foruserlist", new { foruser = "XRT" })["originlist"]).Cast<string>());
                m_oHost.Post("DTSBKSTMT/" + (l_oSetup.Item == "delete" ? "deletedel" : l_oSetup.Op + "delete"), new Dictionary<string, object> { { l_oSetup.Ids, new[] { l_iId.ToString() } } });
                Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSREPORT WHERE RPTID = ?", l_iId)));
            }
        }

        /// <summary>
        /// ALICE with the report setups' update right only: the purge setups' for-user lists are refused her (they need
        /// the purge setups' create or update right), and the data of a purge, export or report setup are refused her
        /// without the origin, account and bank lists.
        /// </summary>
        [Fact]
        public void SetupLists_WithoutTheirRights_AreRefusedWithoutTheLists()
        {
            string l_strId = Convert.ToString(m_oHost.Post("DTSBKSTMT/deletecreate", new
            {
                origin = "ORIG1", foruser = "XRT", type = "204", name = "NORIGHTS", title = "Purge", imppertyp = "0", curimpperval = "7", allaccounts = "1",
                execdatefrom = DateTime.Today.AddDays(7).ToString("yyyy-MM-dd"), execdateto = "0", periodtype = "1", periodday = "1"
            })["elmntid"]);
            m_oHost.Sql("INSERT INTO UM_PROFILES_FUNCTIONS (PROFILE_CODE, FUNCTION_ID) VALUES ('USERS', 6485);");
            try
            {
                string[] l_aAlice = m_oHost.Login("ALICE", "alice-pwd");
                Assert.Equal(6533, TestHttp.Error(TestHttp.Post(m_oHost.Url + "/DTSBKSTMT/deleteforuserlist", new { foruser = "ALICE" }, l_aAlice)));
                foreach (var l_oData in new[] { new { Op = "deletedata", Right = 6532 }, new { Op = "exportingexportdata", Right = 6474 }, new { Op = "reportingreportdata", Right = 6484 } })
                {
                    Dictionary<string, object> l_dicRep = TestHttp.Post(m_oHost.Url + "/DTSBKSTMT/" + l_oData.Op, new { elmntid = l_strId }, l_aAlice);
                    Assert.Equal(l_oData.Right, TestHttp.Error(l_dicRep));
                    foreach (string l_strList in new[] { "originlist", "accountlist", "banklist" })
                    {
                        Assert.True(!l_dicRep.ContainsKey(l_strList) || l_dicRep[l_strList] == null, l_oData.Op + ": " + l_strList);
                    }
                }
            }
            finally
            {
                m_oHost.Sql("DELETE FROM UM_PROFILES_FUNCTIONS WHERE PROFILE_CODE = 'USERS' AND FUNCTION_ID = 6485;");
                m_oHost.Post("DTSBKSTMT/deletedel", new { deleteslist = new[] { l_strId } });
            }
        }

        /// <summary>
        /// An MT940 export definition, queued by task III and generated by task II, of the imported statement whose
        /// balance was corrected on a booking date (AccountBalancesCorrect): every :61: line carries a value date.
        /// </summary>
        [Fact]
        public void ExportDefinition_IsQueuedByTaskIIIAndGeneratedByTaskII()
        {
            m_oHost.Import("statement.json", "1", "JSON");
            m_oHost.Post("DTSBKSTMT/accountbalancescorrect", new { balancetype = "0", origin = "ORIG1", account = _ACCOUNT_, accountcurr = "EUR", trndate = "2024-03-05", trnamount = 10.5, description = "Balance correction" });
            Dictionary<string, object> l_dicCreate = m_oHost.Post("DTSBKSTMT/exportingexportcreate", new
            {
                origin = "ORIG1", foruser = "XRT", language = "1033", type = "101", subtype = "1", name = "EXP", title = "Export", format = "21",
                imppertyp = "1", fiximpdatefrom = "2024-03-01", fiximpdateto = "2024-03-31", allaccounts = "1", allbanks = "1", onlynotexported = "0", fields = new string[0],
                execdatefrom = DateTime.Today.AddDays(-1).ToString("yyyy-MM-dd"), execdateto = "0", exectime = "00:00:00", periodtype = "1", periodday = "1"
            });
            int l_iRptId = (int)l_dicCreate["elmntid"];

            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(JOBSTATUS) FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
            string l_strJob = Convert.ToString(m_oHost.Scalar("SELECT IDJOB FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/expgenlist", StmtHost.Page("EXPLABEL", new { })), "expgenlist"), e => (string)e["expidjob"] == l_strJob);
            using (GZipStream l_oZip = new GZipStream(new MemoryStream(Convert.FromBase64String((string)m_oHost.Post("DTSBKSTMT/expgengetfile", new { expjob = l_strJob })["expfile"])), CompressionMode.Decompress))
            using (StreamReader l_oReader = new StreamReader(l_oZip))
            {
                string l_strMt940 = l_oReader.ReadToEnd();
                Assert.Contains(":25:FR7630001007941234567890185\r\n", l_strMt940);
                Assert.Contains(":61:2403050305C150,00NTRFREF-001\r\n:86:Customer payment\r\n", l_strMt940);
                Assert.Contains(":61:2403050305C10,50NTRFNONREF\r\n:86:Balance correction\r\n", l_strMt940);
                Assert.DoesNotMatch(@"(?m)^:61:(?!\d{6})", l_strMt940);
            }
            m_oHost.Post("DTSBKSTMT/expgendelete", new { listexpjob = new[] { l_strJob } });
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSSTMTRPTJOB WHERE IDJOB = ?", l_strJob)));
            // the closing balance back as imported, which the statement imports of the other tests replace
            m_oHost.Post("DTSBKSTMT/accountbalancescorrect", new { balancetype = "0", origin = "ORIG1", account = _ACCOUNT_, accountcurr = "EUR", trndate = "2024-03-05", trnamount = -10.5, description = "Balance correction" });
        }

        /// <summary>A balance correction dated in another form than yyyy-MM-dd is refused in the reply and audited.</summary>
        [Fact]
        public void AccountBalancesCorrect_RefusesADateInAnotherForm()
        {
            TestHttp.Reply l_oReply = TestHttp.Send("POST", m_oHost.Url + "/DTSBKSTMT/accountbalancescorrect", new JavaScriptSerializer().Serialize(new { balancetype = "0", origin = "ORIG1", account = _ACCOUNT_, accountcurr = "EUR", trndate = "05/03/2024", trnamount = 10.5, description = "Balance correction" }), "application/json", m_oHost.Session);
            Assert.Equal(200, l_oReply.Status);
            Assert.NotEqual(0, TestHttp.Error(l_oReply.Json));
            Assert.Equal("1", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM UM_AUDIT WHERE CATEGORY = 'STMTACC' AND SEVERITY = 'ERROR' AND MESSAGE = ?", ((Dictionary<string, object>)l_oReply.Json["error"])["description"])));
        }

        [Fact]
        public void Groups_AreCreatedUpdatedReadListedImportedAndDeleted()
        {
            object[] l_aData = { new { typedata = "VARCHAR", valdata = _ACCOUNT_ } };
            m_oHost.Post("DTSBKSTMT/groupcreate", new { grpname = "GRP-1", grptype = "0", grpsubtype = "2", grpdesc = "Accounts", grppublic = "1", listgroupdata = l_aData });
            m_oHost.Post("DTSBKSTMT/groupupdate", new { grpname = "GRP-1", grptype = "0", grpsubtype = "2", grpdesc = "Main accounts", grppublic = "1", listgroupdata = l_aData });
            Dictionary<string, object> l_dicGroup = m_oHost.Post("DTSBKSTMT/groupgetdata", new { grpname = "GRP-1" });
            Assert.Equal("Main accounts", l_dicGroup["grpdesc"]);
            Assert.Equal(_ACCOUNT_, StmtHost.List(l_dicGroup, "listgroupdata").Single()["cpte_key"]);
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/grouplist", new { sortedColumn = "GRPNAME", sortOrder = "ASC", pageSize = 100, currentPage = 1 }), "grouplist"), g => (string)g["grpname"] == "GRP-1");

            byte[] l_arrFile;
            using (MemoryStream l_oOut = new MemoryStream())
            {
                using (GZipStream l_oZip = new GZipStream(l_oOut, CompressionMode.Compress))
                {
                    byte[] l_arrBytes = File.ReadAllBytes(StmtHost.DataFile("groups.json"));
                    l_oZip.Write(l_arrBytes, 0, l_arrBytes.Length);
                }
                l_arrFile = l_oOut.ToArray();
            }
            m_oHost.Post("DTSBKSTMT/groupimportbatch", new { file = Convert.ToBase64String(l_arrFile) });
            Assert.Equal("1", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSGROUP WHERE GRPNAME = 'GRP-ACCOUNTS'")));

            m_oHost.Post("DTSBKSTMT/groupdelete", new { listgrpname = new[] { "GRP-1" } });
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSGROUP WHERE GRPNAME = 'GRP-1'")));
        }

        /// <summary>A group made again under the name of a deleted one holds its own items only.</summary>
        [Fact]
        public void GroupDelete_TakesTheItemsOfTheGroup()
        {
            m_oHost.Post("DTSBKSTMT/groupcreate", new { grpname = "GRP-BANKS", grptype = "0", grpsubtype = "1", grpdesc = "Banks", grppublic = "1", listgroupdata = new[] { new { typedata = "VARCHAR", valdata = "CEPAFRPPXXX" }, new { typedata = "VARCHAR", valdata = "CMCIFRPPXXX" } } });
            m_oHost.Post("DTSBKSTMT/groupdelete", new { listgrpname = new[] { "GRP-BANKS" } });
            m_oHost.Post("DTSBKSTMT/groupcreate", new { grpname = "GRP-BANKS", grptype = "0", grpsubtype = "1", grpdesc = "Banks", grppublic = "1", listgroupdata = new[] { new { typedata = "VARCHAR", valdata = "AGRIFRPPXXX" } } });

            Assert.Equal("AGRIFRPPXXX", StmtHost.List(m_oHost.Post("DTSBKSTMT/groupgetdata", new { grpname = "GRP-BANKS" }), "listgroupdata").Single()["bank_key"]);
        }

        /// <summary>The data of the BKGROUP model by type: companies, banks, and the accounts not yet in a group.</summary>
        [Fact]
        public void GroupDataList_GivesTheCompaniesBanksAndAccountsLeftOutOfTheGroup()
        {
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/groupdatalist", new { grptype = "0" }), "grplisttypedata"), d => (string)d["company_key"] == "ACME");
            Assert.Contains(StmtHost.List(m_oHost.Post("DTSBKSTMT/groupdatalist", new { grptype = "1" }), "grplisttypedata"), d => (string)d["bank_key"] == "BNPAFRPPXXX");
            Dictionary<string, object> l_dicAccount = StmtHost.List(m_oHost.Post("DTSBKSTMT/groupdatalist", new { grptype = "2" }), "grplisttypedata").Single(d => (string)d["cpte_key"] == _ACCOUNT_);
            Assert.Equal("BNPAFRPPXXX|ACME|EUR", l_dicAccount["cpte_bic"] + "|" + l_dicAccount["cpte_company"] + "|" + l_dicAccount["cpte_currency"]);
            Assert.DoesNotContain(StmtHost.List(m_oHost.Post("DTSBKSTMT/groupdatalist", new { grpname = "GRP-MAIN", grptype = "2" }), "grplisttypedata"), d => (string)d["cpte_key"] == _ACCOUNT_);
        }

        [Fact]
        public void PublishingPdf_OfAStatementGivesAZippedPdf()
        {
            m_oHost.Import("statement.json", "1", "JSON");
            string l_strStmt = Convert.ToString(m_oHost.Scalar("SELECT MAX(IDSTMT) FROM DTSACCTSTMT_STATEMENT"));

            Dictionary<string, object> l_dicRep = m_oHost.Post("DTSBKSTMT/publishingpdf", new { type = "STMTACCOUNT", listelement = new[] { l_strStmt } });
            string l_strZip = Encoding.ASCII.GetString(Convert.FromBase64String((string)l_dicRep["pdffile"]));
            Assert.StartsWith("PK", l_strZip);
            Assert.Contains(l_dicRep["pdfref"] + "_publishing.pdf", l_strZip);
        }
    }

    /// <summary>
    /// The scheduling of the definitions under the activation policy, the purge definitions run by task II and the
    /// periodic purge of task V.
    /// </summary>
    public class StmtScheduleTests : IClassFixture<StmtPurgeHost>
    {
        private readonly StmtPurgeHost m_oHost;

        public StmtScheduleTests(StmtPurgeHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        /// <summary>
        /// With the activation of bank reports in the password policy, a new report definition is inactive and task III
        /// leaves it; once activated it is queued and generated.
        /// </summary>
        [Fact]
        public void ReportActivate_WithTheActivationPolicy_LetsTaskIIIQueueTheReport()
        {
            m_oHost.Sql("UPDATE UM_PASSWORD_POLICY SET ACTIVATE_BANKREPORT = 1, FOUREYES_BANKREPORT = 0;");
            int l_iRptId = (int)m_oHost.Post("DTSBKSTMT/reportingreportcreate", new
            {
                origin = "ORIG1", foruser = "XRT", language = "1033", type = "1", subtype = "5", name = "ACTIVE", title = "To activate", format = "1",
                imppertyp = "0", curimpperval = "1", allaccounts = "1", group = "0", sort1 = "0",
                execdatefrom = DateTime.Today.ToString("yyyy-MM-dd"), execdateto = "0", periodtype = "1", periodday = "1"
            })["elmntid"];
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT RPTSTATUS FROM DTSREPORT WHERE RPTID = ?", l_iRptId)));
            Thread.Sleep(4000);
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId)));

            Assert.Equal(new object[] { l_iRptId.ToString() }, ((ArrayList)m_oHost.Post("DTSBKSTMT/reportingreportactivate", new { reportslist = new[] { l_iRptId.ToString() } })["successlist"]).ToArray());
            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(JOBSTATUS) FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
        }

        /// <summary>
        /// With four-eyes on bank reports, the user who last changed a definition can neither activate nor deactivate it;
        /// a second user (ALICE, given the rights) can.
        /// </summary>
        [Fact]
        public void ReportActivateAndDeactivate_WithFourEyes_NeedASecondUser()
        {
            m_oHost.Sql("UPDATE UM_PASSWORD_POLICY SET ACTIVATE_BANKREPORT = 1, FOUREYES_BANKREPORT = 1;\nINSERT INTO UM_PROFILES_FUNCTIONS (PROFILE_CODE, FUNCTION_ID) SELECT 'USERS', seq FROM seq_6400_to_6560;");
            string l_strRptId = Convert.ToString(m_oHost.Post("DTSBKSTMT/reportingreportcreate", new
            {
                origin = "ORIG1", foruser = "XRT", language = "1033", type = "1", subtype = "5", name = "FOUREYES", title = "Four eyes", format = "1",
                imppertyp = "0", curimpperval = "1", allaccounts = "1", group = "0", sort1 = "0",
                execdatefrom = DateTime.Today.AddDays(7).ToString("yyyy-MM-dd"), execdateto = "0", periodtype = "1", periodday = "1"
            })["elmntid"]);
            string[] l_aAlice = m_oHost.Login("ALICE", "alice-pwd");
            var l_oList = new { reportslist = new[] { l_strRptId } };

            Assert.Equal(100, TestHttp.Error(TestHttp.Post(m_oHost.Url + "/DTSBKSTMT/reportingreportactivate", l_oList, m_oHost.Session)));
            Assert.Equal(0, TestHttp.Error(TestHttp.Post(m_oHost.Url + "/DTSBKSTMT/reportingreportactivate", l_oList, l_aAlice)));
            Assert.Equal("1", Convert.ToString(m_oHost.Scalar("SELECT RPTSTATUS FROM DTSREPORT WHERE RPTID = ?", l_strRptId)));
            Assert.Equal(100, TestHttp.Error(TestHttp.Post(m_oHost.Url + "/DTSBKSTMT/reportingreportdeactivate", l_oList, l_aAlice)));
            m_oHost.Post("DTSBKSTMT/reportingreportdeactivate", l_oList);
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT RPTSTATUS FROM DTSREPORT WHERE RPTID = ?", l_strRptId)));
        }

        [Fact]
        public void DeleteDefinition_PurgesTheStatementsWhenRunByTaskII()
        {
            m_oHost.Import("statement.json", "1", "JSON");
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSACCTSTMT_STATEMENT"));

            int l_iRptId = (int)m_oHost.Post("DTSBKSTMT/deletecreate", new
            {
                origin = "ORIG1", foruser = "XRT", type = "201", name = "PURGE", title = "Purge", imppertyp = "0", curimpperval = "1", allaccounts = "1",
                execdatefrom = DateTime.Today.ToString("yyyy-MM-dd"), execdateto = "0", periodtype = "1", periodday = "1"
            })["elmntid"];

            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(JOBSTATUS) FROM DTSSTMTRPTJOB WHERE RPTID = ?", l_iRptId));
            Assert.Equal("0", m_oHost.WaitFor("0", "SELECT COUNT(*) FROM DTSACCTSTMT_STATEMENT"));
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSACCTSTMT_ENTRY")));
        }

        [Fact]
        public void DeleteStmtAndRpt_PurgesTheIntradayReportsOlderThanTheDays()
        {
            string l_strJob = m_oHost.Import("intraday.json", "2", "JSON");
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT STATUS FROM DTSSTMTIMPRPT WHERE IDJOB = ?", l_strJob));

            Assert.Equal("0", m_oHost.WaitFor("0", "SELECT COUNT(*) FROM DTSACCTRPT_REPORT"));
            Assert.Equal("0", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSACCTRPT_ENTRY")));
        }
    }

    /// <summary>
    /// The intraday worker: at the start of the server it pulls, for the tenants of &lt;CommonAppData&gt;\XRT\xrtintraday.xml,
    /// the transactions of the subscribed Afterbanks products (a stand-in with the CYVOVO tests' data, set up through the
    /// CYVOVO service) and queues them for import.
    /// </summary>
    public class StmtIntradayTests : IClassFixture<StmtHost>
    {
        private readonly StmtHost m_oHost;

        public StmtIntradayTests(StmtHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        [Fact]
        public void ImpIntradayStmt_QueuesTheAfterbanksTransactionsForImport()
        {
            string l_strData = Path.Combine(m_oHost.Run, "afterbanks-intraday");
            Directory.CreateDirectory(l_strData);
            File.WriteAllText(Path.Combine(l_strData, "afterbanks.json"),
                              File.ReadAllText(Path.Combine(TestEnv.Root, "tests", "CYVOVO.Tests", "data", "afterbanks.json")).Replace("SK-TEST", "SKTEST1"));
            m_oHost.Post("CYVOVO/afterbanksetconfig", new { servicekey = "SKTEST1", baseurl = TestEnv.StartServers(l_strData), origin = "ORIG1",
                                                            listid = new[] { new { srvc = "bbva", usr = "acme", pwd = Convert.ToBase64String(Encoding.UTF8.GetBytes("s3c+r&t=1")) } } });
            m_oHost.Post("CYVOVO/afterbankmanagesrvcinfo", new { srvcname = "bbva", productslist = new[] { new { product = "P1", iban = "ES9121000418450200051332" } } });
            m_oHost.Sql("INSERT INTO XC_TRANSCO (ID_TABLE, INPUT, OUTPUT) SELECT ID_TABLE, '21000418450200051332|EUR', 'BBVAESMMXXX|ACME' FROM XC_TABLES WHERE NOM = 'RIB_BIC_OWNER_AVBAL';");

            string l_strFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "XRT", "xrtintraday.xml");
            string l_strOld = File.Exists(l_strFile) ? File.ReadAllText(l_strFile) : null;
            try
            {
                File.WriteAllText(l_strFile, "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n<xrtintraday>\r\n\t<intraday tenant=\"WG1\">\r\n" +
                                             "\t\t<startdate>01-12-2026</startdate>\r\n\t\t<starthour>00h00</starthour>\r\n\t\t<endhour>23h59</endhour>\r\n\t</intraday>\r\n</xrtintraday>\r\n");
                m_oHost.Restart();

                Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(JOBSTATUS) FROM DTSSTMTJOB WHERE STMTTYPE = 2 AND VPNAME = 'ORIG1' AND JOBCREATOR = 'XRT'"));
                Assert.Equal("2", m_oHost.WaitFor("2", "SELECT MAX(NBRENTRY) FROM DTSSTMTIMPRPT WHERE IBANACCOUNTID = 'ES9121000418450200051332' AND STATUS = 1"));
                Assert.Equal("2", Convert.ToString(m_oHost.Scalar("SELECT COUNT(*) FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R WHERE E.IDRPT = R.IDRPT AND R.IBANACCOUNTID = 'ES9121000418450200051332'")));
            }
            finally
            {
                if (l_strOld == null) File.Delete(l_strFile);
                else File.WriteAllText(l_strFile, l_strOld);
            }
        }
    }
}

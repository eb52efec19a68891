using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts (DtsHost) with XRT (all the rights of the format catalogue and of
    /// Afterbanks) and ALICE (none of them) signed in.
    /// </summary>
    public class ApifmtJobHost : DtsHost
    {
        public readonly string[] Xrt;
        public readonly string[] Alice;

        public ApifmtJobHost()
        {
            try
            {
                Xrt = Login("XRT", "xrt-pwd");
                Alice = Login("ALICE", "alice-pwd");

                // Afterbanks as the outside-API stand-in (port + 1, started in the background by scripts/dts) answers it
                string l_strLog = "";
                for (int i = 0; i < 40 && !l_strLog.Contains("servers listening"); i++)
                {
                    System.Threading.Thread.Sleep(250);
                    l_strLog = File.Exists(Path.Combine(Run, "servers.log")) ? File.ReadAllText(Path.Combine(Run, "servers.log")) : "";
                }
                if (!l_strLog.Contains("servers listening"))
                {
                    throw new Exception("outside-API stand-in: " + l_strLog);
                }
            }
            catch (Exception)
            {
                Dispose();
                throw;
            }
        }

        /// <summary>First column of the first row of a query on the server's database.</summary>
        public object Scalar(string p_strSql, params object[] p_aValues)
        {
            return DtsHost.Scalar(DbPort, p_strSql, p_aValues);
        }

        /// <summary>Number of system audit lines of the user with the given severity and text.</summary>
        public int Audits(string p_strUser, string p_strSeverity, string p_strMessage)
        {
            return Convert.ToInt32(Scalar("SELECT COUNT(*) FROM UM_AUDIT WHERE USER_CODE = ? AND CATEGORY = 'SYSTEM' AND SEVERITY = ? AND MESSAGE = ?", p_strUser, p_strSeverity, p_strMessage));
        }

        /// <summary>Entries of a base64 zip archive: name without the request id, text.</summary>
        public static Dictionary<string, string> Unzip(string p_strBase64)
        {
            Dictionary<string, string> l_dicEntries = new Dictionary<string, string>();
            using (ZipArchive l_oZip = new ZipArchive(new MemoryStream(Convert.FromBase64String(p_strBase64))))
            {
                foreach (ZipArchiveEntry l_oEntry in l_oZip.Entries)
                {
                    using (StreamReader l_oReader = new StreamReader(l_oEntry.Open()))
                    {
                        l_dicEntries[l_oEntry.Name.Substring(36)] = l_oReader.ReadToEnd();
                    }
                }
            }
            return l_dicEntries;
        }
    }

    /// <summary>
    /// The format catalogue jobs of the DTS service (families, formats, projects and works of the format engine,
    /// with their audit lines), the run of a work (ApifmtPostWorkSync), their rights and their 4xx replies.
    /// </summary>
    public class ApifmtJobTests : IClassFixture<ApifmtJobHost>
    {
        private readonly ApifmtJobHost m_oHost;

        public ApifmtJobTests(ApifmtJobHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        private Dictionary<string, object> m_Post(string p_strOperation, object p_oBody)
        {
            return m_oHost.Post("DTS/" + p_strOperation, p_oBody, m_oHost.Xrt);
        }

        private Dictionary<string, object> m_Project(string p_strCode)
        {
            return DtsHost.List(m_Post("apifmtprojectlist", new { product = "BCP" }), "projects").SingleOrDefault(p => (string)p["code"] == p_strCode);
        }

        private void m_AddProject(string p_strCode)
        {
            Assert.Equal(0, TestHttp.Error(m_Post("apifmtprojectadd", new { product = "BCP", project = new { code = p_strCode, name = p_strCode + " project", type = 5, familyid = 3, formatid = 6 } })));
        }

        private void m_AddWork(string p_strProject, string p_strWork, params string[] p_aParams)
        {
            Assert.Equal(0, TestHttp.Error(m_Post("apifmtworkadd", new { product = "BCP", project = p_strProject, work = new { code = p_strWork, name = p_strWork + " work", version = "2", worktype = 3, tasks = p_aParams.Select(p => new { param = p }) } })));
        }

        [Fact]
        public void FamilyAndFormatList_GiveTheCatalogueTables()
        {
            Assert.Equal(new[] { "2 STMT Bank statements and reports", "3 VIR Transfers" },
                         DtsHost.List(m_Post("apifmtfamilylist", new { }), "families").Select(f => f["id"] + " " + f["code"] + " " + f["name"]));
            Assert.Equal(new[] { "2 CAMT053", "3 CAMT054", "4 PAIN002", "5 MT940", "6 VIR_160" },
                         DtsHost.List(m_Post("apifmtformatlist", new { }), "formats").Select(f => f["id"] + " " + f["code"]));
        }

        [Fact]
        public void ProjectAdd_IsListedWithItsFamilyFormatAndTypes_AndAudited()
        {
            m_AddProject("PADD");

            Dictionary<string, object> l_dicProject = m_Project("PADD");
            Assert.Equal("PADD project", l_dicProject["name"]);
            Assert.Equal("VIR", ((Dictionary<string, object>)l_dicProject["family"])["code"]);
            Assert.Equal("VIR_160", ((Dictionary<string, object>)l_dicProject["format"])["code"]);
            Assert.Equal(new[] { 1, 4 }, DtsHost.List(l_dicProject, "types").Select(t => (int)t["id"]));
            Assert.Equal(0, l_dicProject["nbrwork"]);
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Project PADD added to product BCP"));

            Assert.NotEqual(0, TestHttp.Error(m_Post("apifmtprojectadd", new { product = "BCP", project = new { code = "PADD" } })));
            Assert.Equal(1, m_oHost.Audits("XRT", "ERROR", "Project PADD added to product BCP : Project [PADD] already exists in product [BCP]."));
        }

        [Fact]
        public void ProjectUpdate_ChangesTheGivenFieldsOnly()
        {
            m_AddProject("PUPD");

            Assert.Equal(0, TestHttp.Error(m_Post("apifmtprojectupdate", new { product = "BCP", project = new { code = "PUPD", name = "Renamed", type = 2 } })));

            Dictionary<string, object> l_dicProject = m_Project("PUPD");
            Assert.Equal("Renamed", l_dicProject["name"]);
            Assert.Equal(new[] { 2 }, DtsHost.List(l_dicProject, "types").Select(t => (int)t["id"]));
            Assert.Equal("VIR", ((Dictionary<string, object>)l_dicProject["family"])["code"]);
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Project PUPD of product BCP updated"));
        }

        [Fact]
        public void ProjectDel_DeletesTheProjectsUpToTheFirstMissingOne()
        {
            m_AddProject("PDEL1");
            m_AddProject("PDEL2");
            m_AddWork("PDEL1", "W1", "-a");

            Dictionary<string, object> l_dicRep = m_Post("apifmtprojectdel", new { product = "BCP", projectlist = new[] { "PDEL1", "NOPROJECT", "PDEL2" } });
            Assert.Equal("Project [NOPROJECT] not found in product [BCP].", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
            Assert.Equal(new object[] { "PDEL1" }, ((ArrayList)l_dicRep["projectdeletedlist"]).ToArray());
            Assert.Equal(new object[] { "NOPROJECT", "PDEL2" }, ((ArrayList)l_dicRep["projectnotdeletedlist"]).ToArray());
            Assert.Equal("NOPROJECT", l_dicRep["projectinerror"]);
            Assert.Null(m_Project("PDEL1"));
            Assert.NotNull(m_Project("PDEL2"));
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Project PDEL1 of product BCP deleted"));
        }

        [Fact]
        public void WorkAdd_IsListedWithItsTasks_AndASecondAddIsRefused()
        {
            m_AddProject("WADD");
            m_AddWork("WADD", "WADD_VISU", "-view", "-print");

            Dictionary<string, object> l_dicWork = DtsHost.List(m_Post("apifmtworklist", new { product = "BCP", project = "WADD" }), "works").Single();
            Assert.Equal(new object[] { "WADD_VISU", "WADD_VISU work", "2", 3 }, new[] { l_dicWork["code"], l_dicWork["name"], l_dicWork["version"], l_dicWork["worktype"] });
            Assert.Equal(new[] { "-view", "-print" }, DtsHost.List(l_dicWork, "tasks").Select(t => (string)t["param"]));
            Assert.Equal(1, m_Project("WADD")["nbrwork"]);
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Work WADD_VISU added to project WADD of product BCP"));

            Dictionary<string, object> l_dicRep = m_Post("apifmtworkadd", new { product = "BCP", project = "WADD", work = new { code = "WADD_VISU", tasks = new object[0] } });
            Assert.Equal("Work Already Exists", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
        }

        [Fact]
        public void WorkUpdate_ReplacesTheTasks_AsWorkDataGivesThem()
        {
            m_AddProject("WUPD");
            m_AddWork("WUPD", "WUPD_CONV", "-a", "-b");

            Assert.Equal(0, TestHttp.Error(m_Post("apifmtworkupdate", new { product = "BCP", project = "WUPD", work = new { code = "WUPD_CONV", name = "Renamed", tasks = new[] { new { param = "-c" } } } })));

            Dictionary<string, object> l_dicWork = (Dictionary<string, object>)m_Post("apifmtworkdata", new { product = "BCP", project = "WUPD", work = "WUPD_CONV" })["work"];
            Assert.Equal(new object[] { "Renamed", "2", 3 }, new[] { l_dicWork["name"], l_dicWork["version"], l_dicWork["worktype"] });
            Assert.Equal(new[] { "-c" }, DtsHost.List(l_dicWork, "tasks").Select(t => (string)t["param"]));
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Work WUPD_CONV of project WUPD of product BCP updated"));
        }

        [Fact]
        public void WorkDel_DeletesTheWorksUpToTheFirstMissingOne()
        {
            m_AddProject("WDEL");
            m_AddWork("WDEL", "W1");
            m_AddWork("WDEL", "W2");

            Dictionary<string, object> l_dicRep = m_Post("apifmtworkdel", new { product = "BCP", project = "WDEL", worklist = new[] { "W1", "NOWORK", "W2" } });
            Assert.Equal(new object[] { "W1" }, ((ArrayList)l_dicRep["workdeletedlist"]).ToArray());
            Assert.Equal("NOWORK", l_dicRep["workinerror"]);
            Assert.Equal(new[] { "W2" }, DtsHost.List(m_Post("apifmtworklist", new { product = "BCP", project = "WDEL" }), "works").Select(w => (string)w["code"]));
            Assert.Equal(1, m_oHost.Audits("XRT", "INFO", "Work W1 of project WDEL of product BCP deleted"));
            Assert.Equal(1, m_oHost.Audits("XRT", "ERROR", "Work NOWORK of project WDEL of product BCP deleted : Work [NOWORK] not found in project [WDEL]."));
        }

        [Fact]
        public void PostWorkSync_Conversion_AnswersTheZippedOutputsAndTheTrace()
        {
            m_AddProject("RUN");
            m_AddWork("RUN", "XML_TO_SCT");

            Dictionary<string, object> l_dicRep = m_Post("apifmtpostworksync", new { product = "BCP", project = "RUN", work = "XML_TO_SCT", file = PayJobHost.GZipBase64("<Document>payment</Document>\r\n") });

            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Contains("Work [BCP/RUN/XML_TO_SCT] ended.", (string)l_dicRep["trace"]);
            Dictionary<string, string> l_dicFiles = ApifmtJobHost.Unzip((string)l_dicRep["file"]);
            Assert.Equal("<Document>payment</Document>\r\n", l_dicFiles["_file.in.out"]);
            Assert.Equal("", l_dicFiles["_file.in.ERR"]);
        }

        [Fact]
        public void PostWorkSync_PrepaAnswersItsParts_AndAMissingWorkItsError()
        {
            m_AddProject("PREPA");
            m_AddWork("PREPA", "Prepa");

            Dictionary<string, object> l_dicRep = m_Post("apifmtpostworksync", new { product = "BCP", project = "PREPA", work = "Prepa", file = PayJobHost.GZipBase64("0302 remittance\r\n") });
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal(new[] { "", ".BP", ".CP", ".ERR" }, ApifmtJobHost.Unzip((string)l_dicRep["file"]).Keys.OrderBy(k => k));

            l_dicRep = m_Post("apifmtpostworksync", new { product = "BCP", project = "PREPA", work = "NOWORK", file = PayJobHost.GZipBase64("x") });
            Assert.Equal("Work [NOWORK] not found in project [PREPA].", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
            Assert.Contains("ended in error", (string)l_dicRep["trace"]);
        }

        [Fact]
        public void WithoutTheRights_EachOperationAnswersItsRight()
        {
            object l_oWork = new { product = "BCP", project = "XML", work = "XML_TO_SCT" };
            foreach (Tuple<string, object, int> l_oCase in new[]
            {
                Tuple.Create("apifmtproductlist", (object)new { }, 6601),
                Tuple.Create("apifmtfamilylist", (object)new { }, 6601),
                Tuple.Create("apifmtformatlist", (object)new { }, 6601),
                Tuple.Create("apifmtprojectlist", (object)new { product = "BCP" }, 6602),
                Tuple.Create("apifmtprojectadd", (object)new { product = "BCP", project = new { code = "DENIED" } }, 6603),
                Tuple.Create("apifmtprojectdel", (object)new { product = "BCP", projectlist = new[] { "XML" } }, 6604),
                Tuple.Create("apifmtprojectupdate", (object)new { product = "BCP", project = new { code = "XML" } }, 6605),
                Tuple.Create("apifmtworklist", (object)new { product = "BCP", project = "XML" }, 6606),
                Tuple.Create("apifmtworkadd", (object)new { product = "BCP", project = "XML", work = new { code = "DENIED" } }, 6607),
                Tuple.Create("apifmtworkdel", (object)new { product = "BCP", project = "XML", worklist = new[] { "XML_TO_SCT" } }, 6608),
                Tuple.Create("apifmtworkupdate", (object)new { product = "BCP", project = "XML", work = new { code = "XML_TO_SCT" } }, 6609),
                Tuple.Create("apifmtworkdata", l_oWork, 6610),
                Tuple.Create("apifmtpostworksync", l_oWork, 6611),
                Tuple.Create("apifmtpostwork", l_oWork, 6612)
            })
            {
                Dictionary<string, object> l_dicRep = m_oHost.Post("DTS/" + l_oCase.Item1, l_oCase.Item2, m_oHost.Alice);
                Assert.Equal(l_oCase.Item3, TestHttp.Error(l_dicRep));
                Assert.Equal("Permission error", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
            }
            Assert.Equal(0, Convert.ToInt32(m_oHost.Scalar("SELECT COUNT(*) FROM DTS_JOB")));
            Assert.Equal(1, m_oHost.Audits("ALICE", "ERROR", "Project DENIED added to product BCP : Permission error"));
        }

        [Fact]
        public void MissingOrTooLongFields_Answer400WithTheMessage()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("POST", m_oHost.Url + "/DTS/apifmtprojectlist", "{}", "application/json", m_oHost.Xrt);
            Assert.Equal(400, l_oRep.Status);
            Assert.Equal("\"The product field is required.\"", l_oRep.Body);

            l_oRep = TestHttp.Send("POST", m_oHost.Url + "/DTS/apifmtworklist", "{\"product\":\"BCP\",\"project\":\"" + new string('X', 65) + "\"}", "application/json", m_oHost.Xrt);
            Assert.Equal(400, l_oRep.Status);
            Assert.Equal("\"The attribute 'project' must be at max 64 characters long.\"", l_oRep.Body);
        }
    }

    /// <summary>
    /// The Afterbanks jobs of the APIBANK service (/CYVOVO) against the outside-API stand-in that scripts/dts starts
    /// on the server's port + 1 (with stubs/servers/data/afterbanks.json).
    /// </summary>
    public class ApibankJobTests : IClassFixture<ApifmtJobHost>
    {
        private readonly ApifmtJobHost m_oHost;

        public ApibankJobTests(ApifmtJobHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        private Dictionary<string, object> m_Post(string p_strOperation, object p_oBody)
        {
            return m_oHost.Post("CYVOVO/" + p_strOperation, p_oBody, m_oHost.Xrt);
        }

        private string m_BaseUrl
        {
            get { return "http://127.0.0.1:" + (m_oHost.Port + 1); }
        }

        private void m_SetConfig()
        {
            Assert.Equal(0, TestHttp.Error(m_Post("afterbanksetconfig", new { servicekey = "SKDTS12345", baseurl = m_BaseUrl, origin = "ORIGIN1", listid = new[] { new { srvc = "bbva_emp", usr = "acme", pwd = Convert.ToBase64String(Encoding.UTF8.GetBytes("s3cret")) } } })));
        }

        [Fact]
        public void SetConfig_IsGivenBackByGetConfigAndConfiguretedBanks()
        {
            m_SetConfig();

            Dictionary<string, object> l_dicRep = m_Post("afterbankgetconfig", new { });
            Assert.Equal(new object[] { m_BaseUrl, "SKDTS12345", "ORIGIN1" }, new[] { l_dicRep["baseurl"], l_dicRep["servicekey"], l_dicRep["origin"] });
            Assert.Equal("acme", DtsHost.List(l_dicRep, "listid").Single()["usr"]);
            Assert.Equal(new object[] { "bbva_emp" }, ((ArrayList)m_Post("afterbankconfiguretedbanks", new { })["configuretedbanks"]).ToArray());

            l_dicRep = m_Post("afterbanksetconfig", new { servicekey = "SKDTS12345", baseurl = "no url", origin = "ORIGIN1" });
            Assert.Equal("Invalid url.", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
        }

        [Fact]
        public void SupportedBanks_AreTheServicesOfAfterbanks()
        {
            m_SetConfig();

            Dictionary<string, object> l_dicRep = m_Post("afterbanksupportedbanks", new { });
            Assert.Equal("", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
            Assert.Equal(new object[] { "bbva_emp", "sabadell" }, ((ArrayList)l_dicRep["supportedbanks"]).ToArray());
        }

        [Fact]
        public void Products_AreTheBankAccountsOfTheSubscription()
        {
            m_SetConfig();

            Dictionary<string, object> l_dicRep = m_Post("afterbankproducts", new { srvcname = "bbva_emp" });
            Assert.Equal(new[] { "ES9121000418450200051332:ES9121000418450200051332", "A5885V:ES7921000813610123456789" },
                         DtsHost.List(l_dicRep, "products").Select(p => p["product"] + ":" + p["iban"]));

            l_dicRep = m_Post("afterbankproducts", new { srvcname = "sabadell" });
            Assert.Equal("Afterbanks settings incomplete. Please check your configuration.", ((Dictionary<string, object>)l_dicRep["error"])["description"]);
        }

        [Fact]
        public void ManageSrvcInfo_IsListedByPage_ThenDeleted()
        {
            Assert.Equal(0, TestHttp.Error(m_Post("afterbankmanagesrvcinfo", new { srvcname = "caixa", productslist = new[] { new { product = "C1", iban = "ES00C1" } } })));
            Assert.Equal(0, TestHttp.Error(m_Post("afterbankmanagesrvcinfo", new { srvcname = "deutsche", productslist = new[] { new { product = "D1", iban = "ES00D1" }, new { product = "D2", iban = "ES00D2" } } })));

            Dictionary<string, object> l_dicRep = m_Post("afterbanksrvclist", new { sortOrder = "asc", pageSize = 1, currentPage = 2 });
            Assert.Equal(2, l_dicRep["totalRecords"]);
            Dictionary<string, object> l_dicSrvc = DtsHost.List(l_dicRep, "srvclist").Single();
            Assert.Equal("deutsche", l_dicSrvc["srvcname"]);
            Assert.Equal(new object[] { "D1", "D2" }, ((ArrayList)l_dicSrvc["products"]).ToArray());

            Assert.Equal(0, TestHttp.Error(m_Post("afterbanksrvcdelete", new { srvclist = new[] { "caixa", "deutsche" } })));
            Assert.Equal(0, m_Post("afterbanksrvclist", new { })["totalRecords"]);
        }

        [Fact]
        public void WithoutTheRight_EachOperationAnswers6701()
        {
            foreach (Tuple<string, object> l_oCase in new[]
            {
                Tuple.Create("afterbanksrvclist", (object)new { }),
                Tuple.Create("afterbanksrvcdelete", (object)new { srvclist = new[] { "bbva_emp" } }),
                Tuple.Create("afterbankmanagesrvcinfo", (object)new { srvcname = "bbva_emp", productslist = new object[0] }),
                Tuple.Create("afterbankproducts", (object)new { srvcname = "bbva_emp" }),
                Tuple.Create("afterbanksupportedbanks", (object)new { }),
                Tuple.Create("afterbankconfiguretedbanks", (object)new { }),
                Tuple.Create("afterbankgetconfig", (object)new { }),
                Tuple.Create("afterbanksetconfig", (object)new { servicekey = "SKDTS12345", baseurl = m_BaseUrl, origin = "ORIGIN1" })
            })
            {
                Assert.Equal(6701, TestHttp.Error(m_oHost.Post("CYVOVO/" + l_oCase.Item1, l_oCase.Item2, m_oHost.Alice)));
            }
        }

        [Fact]
        public void WrongValues_Answer400WithTheMessage()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("POST", m_oHost.Url + "/CYVOVO/afterbanksrvcdelete", "{\"srvclist\":[\"BAD NAME\"]}", "application/json", m_oHost.Xrt);
            Assert.Equal(400, l_oRep.Status);
            Assert.Equal("\"Value is not allowed or number of items greater than the maximum size for attribute 'srvclist'.\"", l_oRep.Body);

            l_oRep = TestHttp.Send("POST", m_oHost.Url + "/CYVOVO/afterbanksrvclist", "{\"sortOrder\":\"up\"}", "application/json", m_oHost.Xrt);
            Assert.Equal(400, l_oRep.Status);
            Assert.Equal("\"Value for sortOrder is incorrect.\"", l_oRep.Body);
        }
    }
}

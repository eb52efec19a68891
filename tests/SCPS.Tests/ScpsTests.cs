using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Xunit;

namespace SCPS.Tests
{
    /// <summary>
    /// The jobs of the SCPS server against one started server, signed in as XRT (administrator) or ALICE
    /// (the second pair of eyes) of workgroup WG1.
    /// </summary>
    public class ScpsTests : IClassFixture<ScpsHost>
    {
        private readonly ScpsHost m_oHost;
        private readonly string[] m_aXrt;

        public ScpsTests(ScpsHost p_oHost)
        {
            m_oHost = p_oHost;
            m_aXrt = m_oHost.Login("XRT", "xrt-pwd");
        }

        [Fact]
        public void Areyouready_AnswersOk()
        {
            foreach (string l_strService in new[] { "SCPSHome", "Traces", "XDLO" })
            {
                Assert.Equal("Ok", TestHttp.Send("POST", m_oHost.ScpsUrl + "/" + l_strService + "/areyouready", "{}", "application/json").Body);
            }
        }

        [Fact]
        public void HomePage_RedirectsWithTheSageHeaders()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("POST", m_oHost.ScpsUrl + "/SCPSHome/homepage", "redirectusr=XRT&redirectwkgrp=WG1&redirectauth=" + m_aXrt[5], "application/x-www-form-urlencoded");
            Assert.Equal(302, l_oRep.Status);
            Assert.Equal("XRT", l_oRep.Headers["SageUser"]);
            Assert.Equal("WG1", l_oRep.Headers["SageWkGrp"]);
            Assert.Equal(m_aXrt[5], l_oRep.Headers["SageAuth"]);
            Assert.EndsWith("/SCPS/index.html", l_oRep.Headers["Location"]);
        }

        [Fact]
        public void ProductVersions_GivesTheServicesVersion()
        {
            Dictionary<string, object> l_dicRep = TestHttp.Send("POST", m_oHost.ScpsUrl + "/SCPSHome/productversions", "{}", "application/json").Json;
            Assert.False(string.IsNullOrEmpty((string)l_dicRep["xcs"]));
        }

        [Fact]
        public void GetConnectionString_EachOwnerType_DecryptsWithTheCallersKey()
        {
            using (RSACryptoServiceProvider l_oKey = new RSACryptoServiceProvider(4096))
            {
                foreach (string l_strType in new[] { "DBA", "DBO", "USR" })
                {
                    Dictionary<string, object> l_dicRep = m_oHost.Post("Security/getconnectionstring", new { product = "CS", type = l_strType, pubkey = l_oKey.ToXmlString(false) }, m_aXrt);
                    Assert.Equal(0, TestHttp.Error(l_dicRep));
                    string l_strConn = Encoding.UTF8.GetString(l_oKey.Decrypt(Convert.FromBase64String((string)l_dicRep["sConnectionString"]), false));
                    Assert.Contains("Database=fcs", l_strConn);
                }
            }
        }

        [Fact]
        public void TranscoTables_CreateUpdateColumnsListDelete_WithFourEyes()
        {
            string[] l_aAlice = m_oHost.Login("ALICE", "alice-pwd");
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/tablecreate", new { name = "T1", description = "Table 1", columnstoadd = new[] { new { name = "IN1", inout = 1 }, new { name = "OUT1", inout = 0 } } }, m_aXrt)));
            object l_oUpdate = new { previousname = "T1", name = "T1B", description = "Table 1b", columnstoadd = new object[0], columnstoupd = new object[0], columnstodel = new object[0] };
            Assert.Equal(100, TestHttp.Error(m_oHost.Post("Transco/tableupdate", l_oUpdate, m_aXrt)));
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/tableupdate", l_oUpdate, l_aAlice)));
            Assert.Contains("OUT1", (string)m_oHost.Post("Transco/tablecolumns", new { tablename = "T1B" }, m_aXrt)["columns"]);
            Assert.Contains("T1B", ScpsHost.List(m_oHost.Post("Transco/tablelist", new { }, m_aXrt), "tables").Select(t => (string)t["name"]));
            Assert.Equal(100, TestHttp.Error(m_oHost.Post("Transco/tabledelete", new { tableslist = new[] { "T1B" } }, l_aAlice)));
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/tabledelete", new { tableslist = new[] { "T1B" } }, m_aXrt)));
            Assert.DoesNotContain("T1B", ScpsHost.List(m_oHost.Post("Transco/tablelist", new { }, m_aXrt), "tables").Select(t => (string)t["name"]));
        }

        [Fact]
        public void TranscoCorrespondences_CreateUpdateDuplicateListTranslateDelete_WithFourEyes()
        {
            string[] l_aAlice = m_oHost.Login("ALICE", "alice-pwd");
            m_oHost.Post("Transco/tablecreate", new { name = "T2", description = "Table 2", columnstoadd = new[] { new { name = "BANK", inout = 1 }, new { name = "BRANCH", inout = 1 }, new { name = "BIC", inout = 0 } } }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/correspondancecreate", new { tablename = "T2", input = "BK1|AG1", output = "BICA" }, m_aXrt)));
            object l_oUpdate = new { tablename = "T2", oldinput = "BK1|AG1", input = "BK1|AG2", output = "BICB" };
            Assert.Equal(100, TestHttp.Error(m_oHost.Post("Transco/correspondanceupdate", l_oUpdate, m_aXrt)));
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/correspondanceupdate", l_oUpdate, l_aAlice)));
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/correspondanceduplicate", new { tablename = "T2", selectedinput = new[] { "BK1|AG2" }, output = "BICC" }, m_aXrt)));
            Assert.Contains("BK1|AG2", (string)m_oHost.Post("Transco/correspondancelist", new { tablename = "T2" }, m_aXrt)["correspondances"]);
            Assert.Equal("BICC", m_oHost.Post("Transco/correspondancetranslate", new { tablename = "T2", invalue = "BK1|AG2" }, m_aXrt)["outvalue"]);
            Assert.Equal(100, TestHttp.Error(m_oHost.Post("Transco/correspondancedelete", new { tablename = "T2", correspondanceslist = new[] { "BK1|AG2" } }, m_aXrt)));
            Assert.Equal(0, TestHttp.Error(m_oHost.Post("Transco/correspondancedelete", new { tablename = "T2", correspondanceslist = new[] { "BK1|AG2" } }, l_aAlice)));
            Assert.DoesNotContain("BK1|AG2", (string)m_oHost.Post("Transco/correspondancelist", new { tablename = "T2" }, m_aXrt)["correspondances"]);
        }

        [Fact]
        public void TranscoFiles_ImportThenExport()
        {
            string l_strXml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><tables><table name=\"T3\" description=\"Imported\"><columns>"
                + "<column number=\"1\" name=\"CODE\" INOUT=\"1\" /><column number=\"2\" name=\"LABEL\" INOUT=\"0\" /></columns>"
                + "<values><value in=\"A\" out=\"Alpha\" /><value in=\"B\" out=\"Beta\" /></values></table></tables>";
            Dictionary<string, object> l_dicRep = m_oHost.Post("Transco/fileimport", new { sFileContent = Convert.ToBase64String(Encoding.UTF8.GetBytes(l_strXml)) }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal(1, l_dicRep["iNewTables"]);
            Assert.Equal(2, l_dicRep["iNewCorrespondances"]);
            string l_strExport = TestHttp.Send("POST", m_oHost.ScpsUrl + "/Transco/fileexport", "{\"tableslist\":[\"T3\"]}", "application/json", m_aXrt).Body;
            Assert.Contains("name=\"T3\"", l_strExport);
            Assert.Contains("out=\"Beta\"", l_strExport);
        }

        [Fact]
        public void CheckObjectsLDAP_AgainstTheDirectory_CountsUsersAndGroups()
        {
            object l_oReq = new { sLDAPServerHost = "127.0.0.1", iLDAPServerPort = ScpsHost.LdapPort, iLDAPServerCredentialsType = 3, sLDAPServerBaseDN = "dc=fcs,dc=test", sLDAPServerUser = "cn=admin,dc=fcs,dc=test", sLDAPServerPassword = "secret" };
            Dictionary<string, object> l_dicRep = m_oHost.Post("Rights/checkobjectsldap", l_oReq, m_aXrt);
            // Mono's LDAP library can throw a NullReferenceException from its connection's shutdown when the directory
            // closes first (a race inside Mono, about one run in fifty): the check is then asked once more
            if (TestHttp.Error(l_dicRep) == -2147467261) l_dicRep = m_oHost.Post("Rights/checkobjectsldap", l_oReq, m_aXrt);
            Assert.True(TestHttp.Error(l_dicRep) == 0, m_oHost.Log("CheckObjectsLDAP error"));
            Assert.Equal(3, l_dicRep["iNbUsers"]);
            Assert.Equal(1, l_dicRep["iNbGroups"]);
            Assert.Equal(true, l_dicRep["bGroupMemberOk"]);
        }

        [Fact]
        public void UserAndProfileLists_GiveTheWorkgroupsUsersWithProfilesAndSites()
        {
            Dictionary<string, object> l_dicAlice = ScpsHost.List(m_oHost.Post("Rights/userlist", new { bGetProfileList = true, bGetSiteList = true }, m_aXrt), "users").Single(u => (string)u["code"] == "ALICE");
            Assert.Contains("USERS", ((System.Collections.ArrayList)l_dicAlice["profiles"]).Cast<string>());
            Assert.Contains("PARIS", ((System.Collections.ArrayList)l_dicAlice["sites"]).Cast<string>());
            Assert.Contains("ADMIN", ScpsHost.List(m_oHost.Post("Rights/profilelist", new { }, m_aXrt), "profiles").Select(p => (string)p["code"]));
        }

        [Fact]
        public void WorkgroupList_GivesTheDataLinkWorkgroups()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("Environment/workgrouplist", new { }, m_aXrt);
            Assert.Equal(new[] { "WG1", "WG2" }, ((System.Collections.ArrayList)l_dicRep["workgroups"]).Cast<string>());
        }

        [Fact]
        public void FunctionRights_TellWhatTheUserMayUse()
        {
            Dictionary<string, bool> l_dicRights = ScpsHost.List(m_oHost.Post("Rights/functionrights", new { functions = new[] { "601", "999" } }, m_aXrt), "functions").ToDictionary(f => f["function"].ToString(), f => (bool)f["allowed"]);
            Assert.True(l_dicRights["601"]);
            Assert.False(l_dicRights["999"]);
        }

        [Fact]
        public void PwdInfos_GiveThePolicy()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("Rights/pwdinfos", new { }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal(true, l_dicRep["foureyesconception"]);
        }

        [Fact]
        public void Licenses_CreateListDetails_AsGiven()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("Environment/licensecreate", new { product = "FORMATS", client = "ACME", licence = "FMT-1234" }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Contains("SXSS", ScpsHost.List(m_oHost.Post("Environment/licenselist", new { }, m_aXrt), "licenses").Select(l => (string)l["product"]));
            Dictionary<string, object> l_dicLicense = (Dictionary<string, object>)m_oHost.Post("Environment/licensedetails", new { product = "FORMATS" }, m_aXrt)["license"];
            Assert.Equal("ACME", l_dicLicense["client"]);
            Assert.Equal("FMT-1234", l_dicLicense["licence"]);
        }

        [Fact]
        public void SyncWorker_FillsGenericAndFederatedProfiles()
        {
            Dictionary<string, List<string>> l_dicProfiles = null;
            for (int i = 0; i < 40; i++)
            {
                l_dicProfiles = ScpsHost.List(m_oHost.Post("Rights/userlist", new { bGetProfileList = true }, m_aXrt), "users")
                    .ToDictionary(u => (string)u["code"], u => ((System.Collections.ArrayList)u["profiles"]).Cast<string>().ToList());
                if (l_dicProfiles.ContainsKey("WG2_CAROL") && l_dicProfiles.ContainsKey("ERIN") && !l_dicProfiles.ContainsKey("GONE"))
                {
                    break;
                }
                Thread.Sleep(500);
            }
            Assert.Contains("GENERIC1", l_dicProfiles["DAVE"]);
            Assert.Contains("GENERIC1", l_dicProfiles["ERIN"]);
            Assert.False(l_dicProfiles.ContainsKey("GONE"));
            Assert.Contains("GENERIC2", l_dicProfiles["FRANK"]);
            Assert.Contains("FEDER1", l_dicProfiles["WG2_BOB"]);
            Assert.Contains("FEDER1", l_dicProfiles["WG2_CAROL"]);
        }

        [Fact]
        public void XdloWorker_ClosesUnusedClientSessions()
        {
            Assert.Equal("Ok", TestHttp.Send("POST", m_oHost.ScpsUrl + "/XDLO/areyouready", "{}", "application/json").Body);
            string l_strLog = "";
            for (int i = 0; i < 40 && !l_strLog.Contains("XDLO client session expired"); i++)
            {
                Thread.Sleep(500);
                using (FileStream l_oFile = new FileStream(Path.Combine(m_oHost.Run, "scps.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                using (StreamReader l_oReader = new StreamReader(l_oFile))
                {
                    l_strLog = l_oReader.ReadToEnd();
                }
            }
            Assert.Contains("XDLO client session expired", l_strLog);
        }
    }
}

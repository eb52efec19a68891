using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The jobs of the DTS server against one started server, signed in as XRT (administrator of WG1).
    /// </summary>
    public class DtsTests : IClassFixture<DtsHost>
    {
        private readonly DtsHost m_oHost;
        private readonly string[] m_aXrt;

        public DtsTests(DtsHost p_oHost)
        {
            m_oHost = p_oHost;
            m_aXrt = m_oHost.Login("XRT", "xrt-pwd");
        }

        [Fact]
        public void Start_OpensTheServicesAndStartsTheWorkersOfWG1()
        {
            string l_strLog = File.ReadAllText(Path.Combine(m_oHost.Run, "dts.log"));
            foreach (string l_strService in new[] { "/DTS", "/DTSPAY", "/DTSAF", "/DTSBKSTMT", "/DTSTRANSPORT", "/CYVOVO", "/DTSHome" })
            {
                Assert.Contains("SCDTS End Point :" + m_oHost.Url + l_strService + Environment.NewLine, l_strLog);
            }
            Assert.DoesNotContain("OnStart error", l_strLog);
        }

        [Fact]
        public void HomeAreyouready_AnswersOk()
        {
            Assert.Equal("Ok", TestHttp.Send("POST", m_oHost.Url + "/DTSHome/areyouready", "{}", "application/json").Body);
        }

        [Fact]
        public void AfThdpartTransportAreyouready_AnswerOk()
        {
            foreach (string l_strService in new[] { "DTSAF", "DTSTHDPART", "DTSTRANSPORT" })
            {
                Assert.Equal("Ok", TestHttp.Send("POST", m_oHost.Url + "/" + l_strService + "/areyouready", "{}", "application/json").Body);
            }
        }

        [Fact]
        public void HomePage_RedirectsToTheWidgetWithTheSageHeaders()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("POST", m_oHost.Url + "/DTSHome/homepage/payment", "redirectusr=XRT&redirectwkgrp=WG1&redirectauth=" + m_aXrt[5], "application/x-www-form-urlencoded");
            Assert.Equal(302, l_oRep.Status);
            Assert.Equal("XRT", l_oRep.Headers["SageUser"]);
            Assert.Equal("WG1", l_oRep.Headers["SageWkGrp"]);
            Assert.Equal(m_aXrt[5], l_oRep.Headers["SageAuth"]);
            Assert.Equal(m_oHost.Url + "/SCDTS/index.html#payment", l_oRep.Headers["Location"]);
        }

        [Fact]
        public void DtsApifmtProductList_SignedIn_ListsTheProductsButTheAdminOne()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("DTS/apifmtproductlist", new { }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            List<Dictionary<string, object>> l_lstProducts = DtsHost.List(l_dicRep, "products").ToList();
            Assert.DoesNotContain(l_lstProducts, p => (string)p["code"] == "ADMIN");
            Assert.Equal(1, l_lstProducts.Single(p => (string)p["code"] == "BCP")["nbrproject"]);
        }

        /// <summary>A request that fails in the service (a value it cannot read) answers an error status.</summary>
        [Fact]
        public void UnreadableRequest_AnswersAnErrorStatus()
        {
            Assert.Equal(500, TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/payjoblist", "{\"pageSize\":\"x\"}", "application/json", m_aXrt).Status);
        }

        [Fact]
        public void PayCopyrightsGet_SignedIn_GivesTheOriginsOfTheSelfWorkingModel()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("DTSPAY/paycopyrightsget", new { widget = "PAYBULK" }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal("SELFWORKING", l_dicRep["widgetprofile"]);
            Assert.Equal(new object[] { "ORIGIN1" }, ((ArrayList)l_dicRep["products"]).ToArray());
        }

        [Fact]
        public void BkstmtWidgetImportParam_SignedIn_GivesTheWidgetProfile()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("DTSBKSTMT/widgetimportparam", new { }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal("SELFWORKING", l_dicRep["widgetprofile"]);
        }

        [Fact]
        public void ApibankCopyrightsGet_SignedIn_AnswersWithoutError()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("CYVOVO/apibkcopyrightsget", new { widget = "APIBKAFTERBANK" }, m_aXrt);
            Assert.Equal(0, TestHttp.Error(l_dicRep));
            Assert.Equal(true, l_dicRep["copyrights"]);
        }

        [Fact]
        public void WithoutOrWithAWrongSession_Answers403()
        {
            foreach (string l_strOperation in new[] { "DTS/apifmtproductlist", "DTSPAY/paycopyrightsget", "DTSBKSTMT/widgetimportparam", "CYVOVO/apibkcopyrightsget" })
            {
                Assert.Equal(403, TestHttp.Send("POST", m_oHost.Url + "/" + l_strOperation, "{}", "application/json").Status);
                TestHttp.Reply l_oWrong = TestHttp.Send("POST", m_oHost.Url + "/" + l_strOperation, "{}", "application/json", "SageUser", "XRT", "SageWkGrp", "WG1", "SageAuth", "0000");
                Assert.Equal(403, l_oWrong.Status);
                Assert.NotNull(l_oWrong.Headers["HResult"]);
            }
        }

        [Fact]
        public void ApiDocs_ListsTheHostedOperations()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("GET", m_oHost.Url + "/api-docs", null, null);
            Assert.Equal(200, l_oRep.Status);
            Assert.Contains("/DTS/apifmtproductlist", l_oRep.Body);
            Assert.Contains("/DTSPAY/paycopyrightsget", l_oRep.Body);
        }
    }

    /// <summary>
    /// A server of its own, stopped by the test.
    /// </summary>
    public class DtsStopTests
    {
        [Fact]
        public void Stop_SigTerm_EndsTheServerCleanly()
        {
            DtsHost l_oHost = new DtsHost();
            try
            {
                int l_iPid = l_oHost.Pid;
                DtsHost.Script(l_oHost.DbPort, "stop", l_oHost.Run);
                Assert.Throws<ArgumentException>(() => Process.GetProcessById(l_iPid));
                Assert.DoesNotContain("Unhandled Exception", File.ReadAllText(Path.Combine(l_oHost.Run, "dts.log")));
            }
            finally
            {
                l_oHost.Dispose();
            }
        }

        /// <summary>A start whose Swagger address is taken fails: the server ends instead of running on.</summary>
        [Fact]
        public void Start_AHostThatCannotOpen_EndsTheServer()
        {
            string l_strRun = Path.Combine(Path.GetTempPath(), "dts-tests-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            int l_iDbPort = TestEnv.FreePort();
            TcpListener l_oTaken = new TcpListener(IPAddress.Loopback, TestEnv.FreePort());
            l_oTaken.Start();
            try
            {
                try
                {
                    DtsHost.Script(l_iDbPort, "start", l_strRun, TestEnv.FreePort().ToString(), "swaggerhost=http://127.0.0.1:" + ((IPEndPoint)l_oTaken.LocalEndpoint).Port);
                }
                catch (Exception)
                {
                    // the start fails, unless the services answered before the server ended
                }
                int l_iPid = int.Parse(File.ReadAllText(Path.Combine(l_strRun, "dts.pid")).Trim());
                Assert.True(SpinWait.SpinUntil(() => !Process.GetProcesses().Any(p => p.Id == l_iPid), 20000));
            }
            finally
            {
                l_oTaken.Stop();
                DtsHost.Script(l_iDbPort, "stop", l_strRun);
                Directory.Delete(l_strRun, true);
            }
        }
    }
}

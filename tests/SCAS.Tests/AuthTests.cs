using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using Xunit;

namespace SCAS.Tests
{
    public class AuthFixture : ScasHost
    {
        public AuthFixture() : base(28190, 28327) { }
    }

    /// <summary>
    /// The jobs of the SCAS server against one started server and its test data
    /// (scripts/data/scas: WG1 users XRT, ALICE, EXPIRED; WG2 user BOB; federation WG1 -> WG2).
    /// </summary>
    public class AuthTests : IClassFixture<AuthFixture>
    {
        private const string _SRVC_SERIAL_ = "01100000";
        private readonly AuthFixture m_oHost;

        public AuthTests(AuthFixture p_oHost)
        {
            m_oHost = p_oHost;
        }

        [Fact]
        public void Login_OpensASessionForTheUser()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("login", new { workgroup = "WG1", user = "xrt", password = ScasHost.B64("xrt-pwd"), pwdcryptype = "B64" });
            ScasHost.Ok(l_dicRep);
            Assert.Equal("XRT", l_dicRep["username"]);
            Assert.Equal(64, ((string)l_dicRep["authorization"]).Length);
        }

        /// <summary>
        /// A POST without body is answered as one of an empty object; the server goes on.
        /// </summary>
        [Fact]
        public void EmptyPost_IsAnsweredAsAnEmptyObject_AndTheServerGoesOn()
        {
            Assert.Equal(TestHttp.Send("POST", m_oHost.BaseUrl + "/refreshtokenweb", "{}", "application/json").Status,
                         TestHttp.Send("POST", m_oHost.BaseUrl + "/refreshtokenweb", "", "application/json").Status);
            ScasHost.Ok(m_oHost.Post("login", new { workgroup = "WG1", user = "XRT", password = ScasHost.B64("xrt-pwd"), pwdcryptype = "B64" }));
        }

        [Fact]
        public void CheckUser_Base64Password_GoodAndWrong()
        {
            string[] l_aXrt = m_oHost.Login("WG1", "XRT", "xrt-pwd");
            ScasHost.Ok(m_oHost.Post("checkuser", new { user = "alice", ctrlpwd = true, password = ScasHost.B64("alice-pwd"), pwdcryptype = "B64" }, l_aXrt));
            Assert.NotEqual(0, TestHttp.Error(m_oHost.Post("checkuser", new { user = "alice", ctrlpwd = true, password = ScasHost.B64("wrong"), pwdcryptype = "B64" }, l_aXrt)));
        }

        [Fact]
        public void CheckUser_RsaPassword_GoodAndWrong()
        {
            string[] l_aXrt = m_oHost.Login("WG1", "XRT", "xrt-pwd");
            RSACryptoServiceProvider l_oKey = (RSACryptoServiceProvider)m_oHost.Certificate("pwd").PublicKey.Key;
            Func<string, string> l_oCrypt = p_strPwd => ScasHost.B64(string.Concat(l_oKey.Encrypt(Encoding.UTF8.GetBytes(p_strPwd), false).Select(b => b.ToString("x2"))));
            ScasHost.Ok(m_oHost.Post("checkuser", new { user = "alice", ctrlpwd = true, password = l_oCrypt("alice-pwd"), pwdcryptype = "RSA" }, l_aXrt));
            Assert.NotEqual(0, TestHttp.Error(m_oHost.Post("checkuser", new { user = "alice", ctrlpwd = true, password = l_oCrypt("wrong"), pwdcryptype = "RSA" }, l_aXrt)));
        }

        [Fact]
        public void ChgPwdExpOrByRule_ExpiredPassword_IsChangedAndSignsIn()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("chgpwdexporbyrule", new { user = "expired", workgroup = "WG1", old_password = ScasHost.B64("old-pwd"), new_password = ScasHost.B64("new-pwd") });
            ScasHost.Ok(l_dicRep);
            Assert.False(string.IsNullOrEmpty((string)l_dicRep["authorization"]));
            ScasHost.Ok(m_oHost.Post("login", new { workgroup = "WG1", user = "expired", password = ScasHost.B64("new-pwd"), pwdcryptype = "B64" }));
        }

        [Fact]
        public void ChgPwdExpOrByRule_ThroughFederation_ChangesTheTenantPassword()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Post("chgpwdexporbyrule", new { user = "bob", workgroup = "WG1", old_password = ScasHost.B64("bob-old"), new_password = ScasHost.B64("bob-new"), usexrtfederation = "http://127.0.0.1/app" });
            ScasHost.Ok(l_dicRep);
            Assert.Equal("WG2_BOB", l_dicRep["username"]);
            ScasHost.Ok(m_oHost.Post("login", new { workgroup = "WG2", user = "bob", password = ScasHost.B64("bob-new"), pwdcryptype = "B64" }));
        }

        [Fact]
        public void LoginSrvc_ThenGenerateToken_ForAUser()
        {
            Dictionary<string, object> l_dicSrvc = m_oHost.Post("loginsrvc", new { workgroup = "WG1", serialnumber = _SRVC_SERIAL_, hashalgo = "SHA256", servicename = "SXA", signedservicename = m_oHost.Sign("SXA") });
            ScasHost.Ok(l_dicSrvc);
            string l_strSession = m_oHost.Decrypt((string)l_dicSrvc["cryptednewtoken"]);

            Dictionary<string, object> l_dicRep = m_oHost.Post("generatetoken", new { serialnumber = _SRVC_SERIAL_, hashalgo = "SHA256", username = "ALICE", signedusername = m_oHost.Sign("ALICE") },
                "SageUser", "SRVC_SXA", "SageWkGrp", "WG1", "SageAuth", l_strSession);
            ScasHost.Ok(l_dicRep);
            string l_strToken = m_oHost.Decrypt((string)l_dicRep["cryptednewtoken"]);
            // the token is a session of ALICE: her password change is refused on the old password only
            Assert.Equal(1, TestHttp.Error(m_oHost.Post("chgpwdbyaction", new { old_password = ScasHost.B64("x"), new_password = ScasHost.B64("y") }, "SageUser", "ALICE", "SageWkGrp", "WG1", "SageAuth", l_strToken)));
        }

        [Fact]
        public void RefreshToken_SignedSession_GivesANewToken()
        {
            Dictionary<string, object> l_dicSrvc = m_oHost.Post("loginsrvc", new { workgroup = "WG1", serialnumber = _SRVC_SERIAL_, hashalgo = "SHA256", servicename = "XRTSIGN", signedservicename = m_oHost.Sign("XRTSIGN") });
            string l_strSession = m_oHost.Decrypt((string)l_dicSrvc["cryptednewtoken"]);

            Dictionary<string, object> l_dicRep = m_oHost.Post("refreshtoken", new { serialnumber = _SRVC_SERIAL_, hashalgo = "SHA256", signedtoken = m_oHost.Sign(l_strSession) },
                "SageUser", "SRVC_XRTSIGN", "SageWkGrp", "WG1", "SageAuth", l_strSession);
            ScasHost.Ok(l_dicRep);
            Assert.NotEqual(l_strSession, m_oHost.Decrypt((string)l_dicRep["cryptednewtoken"]));
        }

        [Fact]
        public void RefreshTokenWeb_SignedInUser_GivesANewToken()
        {
            string[] l_aXrt = m_oHost.Login("WG1", "XRT", "xrt-pwd");
            Dictionary<string, object> l_dicRep = m_oHost.Post("refreshtokenweb", new { }, l_aXrt);
            ScasHost.Ok(l_dicRep);
            Assert.NotEqual(l_aXrt[5], l_dicRep["newtoken"]);
        }

        [Fact]
        public void ChgPwdByAction_SignedInUser_ChangesHisPassword()
        {
            string[] l_aAlice = m_oHost.Login("WG1", "ALICE", "alice-pwd");
            ScasHost.Ok(m_oHost.Post("chgpwdbyaction", new { old_password = ScasHost.B64("alice-pwd"), new_password = ScasHost.B64("alice-2") }, l_aAlice));
            m_oHost.Login("WG1", "ALICE", "alice-2");
            ScasHost.Ok(m_oHost.Post("chgpwdbyaction", new { old_password = ScasHost.B64("alice-2"), new_password = ScasHost.B64("alice-pwd") }, m_oHost.Login("WG1", "ALICE", "alice-2")));
        }

        [Fact]
        public void WithoutOrWithAWrongSession_Answers403WithHResult()
        {
            TestHttp.Reply l_oNone = TestHttp.Send("POST", m_oHost.BaseUrl + "/refreshtokenweb", "{}", "application/json");
            TestHttp.Reply l_oWrong = TestHttp.Send("POST", m_oHost.BaseUrl + "/checkuser", "{\"user\":\"alice\"}", "application/json", "SageUser", "XRT", "SageWkGrp", "WG1", "SageAuth", "0000");
            Assert.Equal(403, l_oNone.Status);
            Assert.NotNull(l_oNone.Headers["HResult"]);
            Assert.Equal(403, l_oWrong.Status);
            Assert.NotNull(l_oWrong.Headers["HResult"]);
        }

        [Fact]
        public void Options_Preflight_AnswersWithCorsHeaders()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("OPTIONS", m_oHost.BaseUrl + "/login", null, null, "Origin", "http://127.0.0.1:9999", "Access-Control-Request-Method", "POST");
            Assert.Equal(200, l_oRep.Status);
            Assert.NotNull(l_oRep.Headers["Access-Control-Allow-Origin"]);
            Assert.Contains("POST", l_oRep.Headers["Access-Control-Allow-Methods"]);
        }

        [Fact]
        public void ApiDocs_ListsAuthOperations()
        {
            TestHttp.Reply l_oRep = TestHttp.Send("GET", m_oHost.SwaggerUrl + "/api-docs", null, null);
            Assert.Equal(200, l_oRep.Status);
            foreach (string l_strOp in new[] { "login", "checkuser", "chgpwdexporbyrule", "loginsrvc", "generatetoken", "refreshtoken", "refreshtokenweb" })
            {
                Assert.Contains("/SCAS/Auth/" + l_strOp + "\"", l_oRep.Body);
            }
        }
    }

    /// <summary>
    /// A server whose sessions may not be refreshed after 0 hours, then stopped with SIGTERM.
    /// </summary>
    public class AuthHostTests
    {
        [Fact]
        public void RefreshTokenWeb_SessionTooOld_AsksToReconnect_AndTheHostStopsOnSigterm()
        {
            ScasHost l_oHost = new ScasHost(28192, 28328, "sessionduration=0");
            try
            {
                Dictionary<string, object> l_dicRep = l_oHost.Post("refreshtokenweb", new { }, l_oHost.Login("WG1", "XRT", "xrt-pwd"));
                Assert.Equal(11, TestHttp.Error(l_dicRep));
            }
            finally
            {
                l_oHost.Dispose();
            }
            Assert.Throws<System.Net.WebException>(() => TestHttp.Send("POST", l_oHost.BaseUrl + "/login", "{}", "application/json"));
        }
    }
}

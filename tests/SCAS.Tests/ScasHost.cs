using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace SCAS.Tests
{
    /// <summary>
    /// A SCAS server started by scripts/scas-server in a run folder of its own (own database port and HTTP port),
    /// stopped on Dispose; and the HTTP calls the tests make to it.
    /// </summary>
    public class ScasHost : IDisposable
    {
        public readonly string Run;
        public readonly string BaseUrl;
        public readonly string SwaggerUrl;

        public ScasHost(int p_iHttpPort, int p_iDbPort, params string[] p_aSettings)
        {
            Run = Path.Combine(Path.GetTempPath(), "scas-tests-" + p_iHttpPort + "-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            BaseUrl = "http://127.0.0.1:" + p_iHttpPort + "/SCAS/Auth";
            SwaggerUrl = "http://127.0.0.1:" + p_iHttpPort + "/SCAS";
            List<string> l_lstArgs = new List<string> { "start", Run, "httpsservicehost=" + BaseUrl, "swaggerhost=" + SwaggerUrl };
            l_lstArgs.AddRange(p_aSettings);
            try
            {
                Script("scas-server", p_iDbPort, l_lstArgs.ToArray());
            }
            catch (Exception)
            {
                Script("scas-server", 0, "stop", Run);
                throw;
            }
        }

        public void Dispose()
        {
            Script("scas-server", 0, "stop", Run);
            Directory.Delete(Run, true);
        }

        private static void Script(string p_strScript, int p_iDbPort, params string[] p_aArgs)
        {
            TestEnv.Script(p_strScript, p_iDbPort == 0 ? new string[0] : new[] { "FCS_DB_PORT", p_iDbPort.ToString() }, p_aArgs);
        }

        #region HTTP
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, params string[] p_aHeaders)
        {
            return TestHttp.Post(BaseUrl + "/" + p_strOperation, p_oBody, p_aHeaders);
        }

        /// <summary>
        /// Fails the test with the reply's error when its number is not 0.
        /// </summary>
        public static void Ok(Dictionary<string, object> p_dicReply)
        {
            Xunit.Assert.True(TestHttp.Error(p_dicReply) == 0, "error " + TestHttp.Error(p_dicReply) + ": " + ((Dictionary<string, object>)p_dicReply["error"])["description"]);
        }

        public static string B64(string p_strText)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strText));
        }

        /// <summary>
        /// Signs in with a password; returns the session headers (SageUser, SageWkGrp, SageAuth).
        /// </summary>
        public string[] Login(string p_strWorkgroup, string p_strUser, string p_strPassword)
        {
            return TestHttp.Login(BaseUrl, p_strWorkgroup, p_strUser, p_strPassword);
        }
        #endregion

        #region Certificates (made by the start script)
        public X509Certificate2 Certificate(string p_strName)
        {
            return new X509Certificate2(Path.Combine(Run, "certs", p_strName + ".p12"), "fcs", X509KeyStorageFlags.Exportable);
        }

        public string Sign(string p_strText)
        {
            RSACryptoServiceProvider l_oKey = (RSACryptoServiceProvider)Certificate("srvc").PrivateKey;
            return Convert.ToBase64String(l_oKey.SignData(Encoding.ASCII.GetBytes(p_strText), CryptoConfig.MapNameToOID("SHA256")));
        }

        public string Decrypt(string p_strB64)
        {
            RSACryptoServiceProvider l_oKey = (RSACryptoServiceProvider)Certificate("srvc").PrivateKey;
            return Encoding.UTF8.GetString(l_oKey.Decrypt(Convert.FromBase64String(p_strB64), false));
        }
        #endregion
    }
}

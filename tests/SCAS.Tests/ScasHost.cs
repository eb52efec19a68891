using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Script.Serialization;

namespace SCAS.Tests
{
    /// <summary>
    /// A SCAS server started by scripts/scas-server in a run folder of its own (own database port and HTTP port),
    /// stopped on Dispose; and the HTTP calls the tests make to it.
    /// </summary>
    public class ScasHost : IDisposable
    {
        public static readonly string Root = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(ScasHost).Assembly.Location), "../../../.."));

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

        public static string Script(string p_strScript, int p_iDbPort, params string[] p_aArgs)
        {
            ProcessStartInfo l_oInfo = new ProcessStartInfo("bash");
            l_oInfo.Arguments = "\"" + Path.Combine(Root, "scripts", p_strScript) + "\" \"" + string.Join("\" \"", p_aArgs) + "\"";
            l_oInfo.UseShellExecute = false;
            l_oInfo.RedirectStandardOutput = true;
            l_oInfo.RedirectStandardError = true;
            if (p_iDbPort != 0)
            {
                l_oInfo.EnvironmentVariables["FCS_DB_PORT"] = p_iDbPort.ToString();
            }
            using (Process l_oProcess = Process.Start(l_oInfo))
            {
                string l_strErr = l_oProcess.StandardError.ReadToEndAsync().Result;
                string l_strOut = l_oProcess.StandardOutput.ReadToEnd();
                l_oProcess.WaitForExit();
                if (l_oProcess.ExitCode != 0)
                {
                    throw new Exception(p_strScript + " " + p_aArgs[0] + " failed: " + l_strOut + l_strErr);
                }
                return l_strOut;
            }
        }

        #region HTTP
        public class Reply
        {
            public int Status;
            public WebHeaderCollection Headers;
            public string Body;
            public Dictionary<string, object> Json { get { return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(Body); } }
        }

        public static Reply Send(string p_strMethod, string p_strUrl, string p_strBody, string p_strContentType = "application/json", params string[] p_aHeaders)
        {
            HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(p_strUrl);
            l_oRequest.Method = p_strMethod;
            for (int i = 0; i + 1 < p_aHeaders.Length; i += 2)
            {
                l_oRequest.Headers.Add(p_aHeaders[i], p_aHeaders[i + 1]);
            }
            if (p_strBody != null)
            {
                byte[] l_aBody = Encoding.UTF8.GetBytes(p_strBody);
                l_oRequest.ContentType = p_strContentType;
                l_oRequest.ContentLength = l_aBody.Length;
                using (Stream l_oStream = l_oRequest.GetRequestStream())
                {
                    l_oStream.Write(l_aBody, 0, l_aBody.Length);
                }
            }
            HttpWebResponse l_oResponse;
            try
            {
                l_oResponse = (HttpWebResponse)l_oRequest.GetResponse();
            }
            catch (WebException l_oEx) when (l_oEx.Response != null)
            {
                l_oResponse = (HttpWebResponse)l_oEx.Response;
            }
            using (l_oResponse)
            using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream()))
            {
                return new Reply { Status = (int)l_oResponse.StatusCode, Headers = l_oResponse.Headers, Body = l_oReader.ReadToEnd() };
            }
        }

        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, params string[] p_aHeaders)
        {
            Reply l_oReply = Send("POST", BaseUrl + "/" + p_strOperation, new JavaScriptSerializer().Serialize(p_oBody), "application/json", p_aHeaders);
            if (l_oReply.Status != 200)
            {
                throw new Exception(p_strOperation + ": HTTP " + l_oReply.Status + " " + l_oReply.Body);
            }
            return l_oReply.Json;
        }

        public static int Error(Dictionary<string, object> p_dicReply)
        {
            return (int)((Dictionary<string, object>)p_dicReply["error"])["number"];
        }

        /// <summary>
        /// Fails the test with the reply's error when its number is not 0.
        /// </summary>
        public static void Ok(Dictionary<string, object> p_dicReply)
        {
            Xunit.Assert.True(Error(p_dicReply) == 0, "error " + Error(p_dicReply) + ": " + ((Dictionary<string, object>)p_dicReply["error"])["description"]);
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
            Dictionary<string, object> l_dicReply = Post("login", new { workgroup = p_strWorkgroup, user = p_strUser, password = B64(p_strPassword), pwdcryptype = "B64" });
            if (Error(l_dicReply) != 0)
            {
                throw new Exception("login " + p_strUser + ": " + ((Dictionary<string, object>)l_dicReply["error"])["description"]);
            }
            return new[] { "SageUser", Uri.EscapeDataString((string)l_dicReply["username"]), "SageWkGrp", p_strWorkgroup, "SageAuth", (string)l_dicReply["authorization"] };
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

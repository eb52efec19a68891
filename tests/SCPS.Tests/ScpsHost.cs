using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;

namespace SCPS.Tests
{
    /// <summary>
    /// The SCAS and SCPS servers started by scripts/scas-server and scripts/scps-server in one run folder (own
    /// database and HTTP ports, test data of tests/SCAS.Tests/data and tests/SCPS.Tests/data/sync.sql, profile sync
    /// every 3 s, XDLO sessions kept 2 s, /verbose), with a directory from scripts/scps-ldap; all stopped on Dispose.
    /// </summary>
    public class ScpsHost : IDisposable
    {
        public static readonly string Root = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(typeof(ScpsHost).Assembly.Location), "../../../.."));
        public const int LdapPort = 28399;
        private const int _DB_PORT_ = 28337;

        public readonly string Run;
        public readonly string ScasUrl = "http://127.0.0.1:28290/SCAS/Auth";
        public readonly string ScpsUrl = "http://127.0.0.1:28291/SCPS";

        public ScpsHost()
        {
            Run = Path.Combine(Path.GetTempPath(), "scps-tests-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            try
            {
                Script("scps-ldap", null, "start", Path.Combine(Run, "ldap"), LdapPort.ToString());
                Script("scas-server", null, "start", Run, "httpsservicehost=" + ScasUrl, "swaggerhost=");
                Script("scps-server", "/verbose", "start", Run, "httpsservicehost=" + ScpsUrl, "swaggerhost=", "syncprofilesitefrequency=3", "xdloclientsessiontimeout=2");
            }
            catch (Exception)
            {
                m_Stop();
                throw;
            }
        }

        public void Dispose()
        {
            m_Stop();
            Directory.Delete(Run, true);
        }

        private void m_Stop()
        {
            Script("scps-server", null, "stop", Run);
            Script("scas-server", null, "stop", Run);
            Script("scps-ldap", null, "stop", Path.Combine(Run, "ldap"));
        }

        private static void Script(string p_strScript, string p_strScpsArgs, params string[] p_aArgs)
        {
            ProcessStartInfo l_oInfo = new ProcessStartInfo("bash");
            l_oInfo.Arguments = "\"" + Path.Combine(Root, "scripts", p_strScript) + "\" \"" + string.Join("\" \"", p_aArgs) + "\"";
            l_oInfo.UseShellExecute = false;
            l_oInfo.RedirectStandardOutput = true;
            l_oInfo.RedirectStandardError = true;
            l_oInfo.EnvironmentVariables["FCS_DB_PORT"] = _DB_PORT_.ToString();
            l_oInfo.EnvironmentVariables["SCAS_EXTRA_DATA"] = Path.Combine(Root, "tests", "SCPS.Tests", "data", "sync.sql");
            l_oInfo.EnvironmentVariables["SCPS_ARGS"] = p_strScpsArgs ?? "";
            using (Process l_oProcess = Process.Start(l_oInfo))
            {
                string l_strErr = l_oProcess.StandardError.ReadToEndAsync().Result;
                string l_strOut = l_oProcess.StandardOutput.ReadToEnd();
                l_oProcess.WaitForExit();
                if (l_oProcess.ExitCode != 0)
                {
                    throw new Exception(p_strScript + " " + p_aArgs[0] + " failed: " + l_strOut + l_strErr);
                }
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

        public static Reply Send(string p_strUrl, string p_strBody, string p_strContentType, params string[] p_aHeaders)
        {
            HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(p_strUrl);
            l_oRequest.Method = "POST";
            l_oRequest.AllowAutoRedirect = false;
            for (int i = 0; i + 1 < p_aHeaders.Length; i += 2)
            {
                l_oRequest.Headers.Add(p_aHeaders[i], p_aHeaders[i + 1]);
            }
            byte[] l_aBody = Encoding.UTF8.GetBytes(p_strBody);
            l_oRequest.ContentType = p_strContentType;
            l_oRequest.ContentLength = l_aBody.Length;
            using (Stream l_oStream = l_oRequest.GetRequestStream())
            {
                l_oStream.Write(l_aBody, 0, l_aBody.Length);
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

        /// <summary>
        /// POST of a JSON body to an SCPS operation ("Transco/tablelist") with the session headers; the JSON reply.
        /// </summary>
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, string[] p_aSession)
        {
            Reply l_oReply = Send(ScpsUrl + "/" + p_strOperation, new JavaScriptSerializer().Serialize(p_oBody), "application/json", p_aSession);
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

        public static IEnumerable<Dictionary<string, object>> List(Dictionary<string, object> p_dicReply, string p_strName)
        {
            foreach (object l_oItem in (ArrayList)p_dicReply[p_strName])
            {
                yield return (Dictionary<string, object>)l_oItem;
            }
        }

        /// <summary>
        /// Signs in on the SCAS server; returns the session headers (SageUser, SageWkGrp, SageAuth).
        /// </summary>
        public string[] Login(string p_strUser, string p_strPassword)
        {
            string l_strBody = new JavaScriptSerializer().Serialize(new { workgroup = "WG1", user = p_strUser, password = Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strPassword)), pwdcryptype = "B64" });
            Dictionary<string, object> l_dicReply = Send(ScasUrl + "/login", l_strBody, "application/json").Json;
            if (Error(l_dicReply) != 0)
            {
                throw new Exception("login " + p_strUser + ": " + ((Dictionary<string, object>)l_dicReply["error"])["description"]);
            }
            return new[] { "SageUser", Uri.EscapeDataString((string)l_dicReply["username"]), "SageWkGrp", "WG1", "SageAuth", (string)l_dicReply["authorization"] };
        }
        #endregion
    }
}

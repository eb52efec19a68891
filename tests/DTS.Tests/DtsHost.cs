using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using UMAPILib;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts in its own run folder (own database and HTTP port, test data of
    /// data/wg1.sql, workgroup WG1); stopped on Dispose.
    /// </summary>
    public class DtsHost : IDisposable
    {
        public readonly string Run;
        public readonly int Port;
        public readonly int DbPort;
        public readonly string Url;

        public DtsHost()
        {
            Run = Path.Combine(Path.GetTempPath(), "dts-tests-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Port = TestEnv.FreePort();
            DbPort = TestEnv.FreePort();
            Url = "http://127.0.0.1:" + Port;
            try
            {
                Script(DbPort, "start", Run, Port.ToString());
            }
            catch (Exception)
            {
                Script(DbPort, "stop", Run);
                throw;
            }
        }

        public void Dispose()
        {
            Script(DbPort, "stop", Run);
            Directory.Delete(Run, true);
        }

        /// <summary>Process id of the running server (RUN/dts.pid).</summary>
        public int Pid
        {
            get { return int.Parse(File.ReadAllText(Path.Combine(Run, "dts.pid")).Trim()); }
        }

        public static void Script(int p_iDbPort, params string[] p_aArgs)
        {
            ProcessStartInfo l_oInfo = new ProcessStartInfo("bash");
            l_oInfo.Arguments = "\"" + Path.Combine(TestEnv.Root, "scripts", "dts") + "\" \"" + string.Join("\" \"", p_aArgs) + "\"";
            l_oInfo.UseShellExecute = false;
            l_oInfo.RedirectStandardOutput = true;
            l_oInfo.RedirectStandardError = true;
            l_oInfo.EnvironmentVariables["FCS_DB_PORT"] = p_iDbPort.ToString();
            using (Process l_oProcess = Process.Start(l_oInfo))
            {
                string l_strErr = l_oProcess.StandardError.ReadToEndAsync().Result;
                string l_strOut = l_oProcess.StandardOutput.ReadToEnd();
                l_oProcess.WaitForExit();
                if (l_oProcess.ExitCode != 0)
                {
                    throw new Exception("dts " + p_aArgs[0] + " failed: " + l_strOut + l_strErr);
                }
            }
        }

        /// <summary>
        /// Signs the user of WG1 in through UMAPILib (web session of "CS" / "FCS Web", as the FCS login makes it);
        /// returns the session headers (SageUser, SageWkGrp, SageAuth).
        /// </summary>
        public string[] Login(string p_strUser, string p_strPassword)
        {
            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(Run, "datalinks.xml"));
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.Workgroup = "WG1";
            l_oUser.LoginWeb(p_strUser, p_strPassword, true, "CS", "FCS Web");
            return new[] { "SageUser", Uri.EscapeDataString(p_strUser), "SageWkGrp", "WG1", "SageAuth", l_oUser.m_WebSession };
        }

        #region HTTP
        public class Reply
        {
            public int Status;
            public WebHeaderCollection Headers;
            public string Body;
            public Dictionary<string, object> Json { get { return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(Body); } }
        }

        public static Reply Send(string p_strMethod, string p_strUrl, string p_strBody, string p_strContentType, params string[] p_aHeaders)
        {
            HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(p_strUrl);
            l_oRequest.Method = p_strMethod;
            l_oRequest.AllowAutoRedirect = false;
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

        /// <summary>
        /// POST of a JSON body to an operation ("DTS/apifmtproductlist") with the session headers; the JSON reply.
        /// </summary>
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, string[] p_aSession)
        {
            Reply l_oReply = Send("POST", Url + "/" + p_strOperation, new JavaScriptSerializer().Serialize(p_oBody), "application/json", p_aSession);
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
        #endregion
    }
}

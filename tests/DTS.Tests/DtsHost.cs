using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using UMAPILib;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts in its own run folder (own database and HTTP port, start data of
    /// scripts/data/dts-wg1.sql, workgroup WG1); stopped on Dispose.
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

        /// <summary>The ODBC string of the database of a run (port p_iDbPort).</summary>
        public static string Odbc(int p_iDbPort)
        {
            return "Driver={MariaDB Unicode};Server=127.0.0.1;Port=" + p_iDbPort + ";Database=fcs;Uid=fcs;Pwd=fcs;InitStmt=SET sql_mode=ORACLE";
        }

        /// <summary>Runs a statement on the database of a run; the first column of its first row.</summary>
        public static object Scalar(int p_iDbPort, string p_strSql, params object[] p_aValues)
        {
            using (OdbcConnection l_oConn = new OdbcConnection(Odbc(p_iDbPort)))
            {
                l_oConn.Open();
                using (OdbcCommand l_oCmd = new OdbcCommand(p_strSql, l_oConn))
                {
                    foreach (object l_oValue in p_aValues)
                    {
                        l_oCmd.Parameters.AddWithValue("?", l_oValue);
                    }
                    return l_oCmd.ExecuteScalar();
                }
            }
        }

        /// <summary>Polls a query on the database of a run until it gives p_strExpected (or 30 seconds passed); its last value.</summary>
        public static string WaitFor(int p_iDbPort, string p_strExpected, string p_strSql, params object[] p_aValues)
        {
            string l_strValue = "";
            for (int i = 0; i < 60; i++)
            {
                l_strValue = Convert.ToString(Scalar(p_iDbPort, p_strSql, p_aValues)).Trim();
                if (l_strValue == p_strExpected)
                {
                    break;
                }
                Thread.Sleep(500);
            }
            return l_strValue;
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
        /// <summary>
        /// POST of a JSON body to an operation ("DTS/apifmtproductlist") with the session headers; the JSON reply.
        /// </summary>
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, string[] p_aSession)
        {
            return TestHttp.Post(Url + "/" + p_strOperation, p_oBody, p_aSession);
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

using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace SCPS.Tests
{
    /// <summary>
    /// The SCAS and SCPS servers started by scripts/scas-server and scripts/scps-server in one run folder (own
    /// database and HTTP ports, start data of scripts/data/scas and tests/SCPS.Tests/data/sync.sql, profile sync
    /// every 3 s, XDLO sessions kept 2 s, /debug /verbose: errors with their stack in RUN/scps.log), with a directory
    /// from scripts/scps-ldap; all stopped on Dispose.
    /// </summary>
    public class ScpsHost : IDisposable
    {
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
                Script("scps-server", "/debug /verbose", "start", Run, "httpsservicehost=" + ScpsUrl, "swaggerhost=", "syncprofilesitefrequency=3", "xdloclientsessiontimeout=2");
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
            TestEnv.Script(p_strScript, new[] { "FCS_DB_PORT", _DB_PORT_.ToString(), "SCAS_EXTRA_DATA", Path.Combine(TestEnv.Root, "tests", "SCPS.Tests", "data", "sync.sql"), "SCPS_ARGS", p_strScpsArgs ?? "" }, p_aArgs);
        }

        /// <summary>The lines of the server's log (RUN/scps.log) that start with p_strStart.</summary>
        public string Log(string p_strStart)
        {
            using (StreamReader l_oReader = new StreamReader(new FileStream(Path.Combine(Run, "scps.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                return string.Join("\n", l_oReader.ReadToEnd().Split('\n').Where(l => l.StartsWith(p_strStart)));
            }
        }

        #region HTTP
        /// <summary>
        /// POST of a JSON body to an SCPS operation ("Transco/tablelist") with the session headers; the JSON reply.
        /// </summary>
        public Dictionary<string, object> Post(string p_strOperation, object p_oBody, string[] p_aSession)
        {
            return TestHttp.Post(ScpsUrl + "/" + p_strOperation, p_oBody, p_aSession);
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
            return TestHttp.Login(ScasUrl, "WG1", p_strUser, p_strPassword);
        }
        #endregion
    }
}

using System;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;

namespace Client.Tests
{
    /// <summary>
    /// The servers the client calls, started once for the tests in a run folder of their own (own database port and
    /// HTTP ports): SCAS and SCPS with the start data of scripts/data/scas plus scripts/data/client.sql, DTS when scripts/dts and its build
    /// ($DTS_BIN or TorsaTo.Service's bin/Debug) are there. The
    /// data links get the workgroup UNICODE of the tester (scripts/tester does the same); the client's
    /// Sage.fcs.client.dll.config beside the test assembly is pointed at these servers; an Xvfb display is started
    /// for the dialogs when DISPLAY is not set. Everything is stopped on Dispose.
    /// </summary>
    public class ClientHost : IDisposable
    {
        public readonly string Run;
        public readonly bool HasDts;
        public readonly string ScasUrl, ScpsUrl, DtsUrl;
        private readonly int m_iDbPort;
        private Process m_oXvfb = null;

        public ClientHost()
        {
            m_iDbPort = TestEnv.FreePort();
            int l_iScas = TestEnv.FreePort();
            int l_iScps = TestEnv.FreePort();
            int l_iDts = TestEnv.FreePort();
            Run = Path.Combine(Path.GetTempPath(), "client-tests-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            string l_strDtsBin = Environment.GetEnvironmentVariable("DTS_BIN") ?? Path.Combine(TestEnv.Root, "TorsaTo.Service", "bin", "Debug");
            HasDts = File.Exists(Path.Combine(TestEnv.Root, "scripts", "dts")) && File.Exists(Path.Combine(l_strDtsBin, "Sage.SCDTSServer.Service.exe"));
            ScasUrl = "http://127.0.0.1:" + l_iScas + "/SCAS";
            ScpsUrl = "http://127.0.0.1:" + l_iScps + "/SCPS";
            DtsUrl = "http://127.0.0.1:" + l_iDts;

            try
            {
                Script("scas-server", "start", Run, "httpsservicehost=http://127.0.0.1:" + l_iScas + "/SCAS/Auth", "swaggerhost=http://127.0.0.1:" + l_iScas + "/SCAS");
                Script("scps-server", "start", Run, "httpsservicehost=http://127.0.0.1:" + l_iScps + "/SCPS", "swaggerhost=http://127.0.0.1:" + l_iScps + "/SCPS", "websitehostdefault=http://127.0.0.1:" + l_iScps);
                if (HasDts)
                {
                    Script("dts", "start", Run, l_iDts.ToString());
                }
            }
            catch (Exception)
            {
                Dispose();
                throw;
            }

            m_AddUnicodeWorkgroup(Path.Combine(Run, "datalinks.xml"));

            // the client reads its servers from the config beside its assembly, on its first call
            string l_strConfig = typeof(Sage.fcs.client.SageFcsClient).Assembly.Location + ".config";
            string l_strText = File.ReadAllText(l_strConfig);
            l_strText = m_SetKey(l_strText, "http_servicehost_SCASServer", "http://127.0.0.1:" + l_iScas + "/SCAS");
            l_strText = m_SetKey(l_strText, "http_servicehost_SCPSServer", "http://127.0.0.1:" + l_iScps + "/SCPS");
            l_strText = m_SetKey(l_strText, "http_servicehost_DTSServer", "http://127.0.0.1:" + l_iDts);
            File.WriteAllText(l_strConfig, l_strText);

            // the certificate store (service sign-in) and the data links of the servers
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Run, "config"));
            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(Run, "datalinks.xml"));

            if (String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")))
            {
                m_StartXvfb();
            }
        }

        public void Dispose()
        {
            if (m_oXvfb != null)
            {
                try { m_oXvfb.Kill(); } catch { }
                m_oXvfb = null;
            }
            if (HasDts)
            {
                try { Script("dts", "stop", Run); } catch { }
            }
            try { Script("scps-server", "stop", Run); } catch { }
            try { Script("scas-server", "stop", Run); } catch { }
            try { Directory.Delete(Run, true); } catch { }
        }

        /// <summary>The SQL client on the run's database (root through its socket).</summary>
        public string Sql(string p_strSql)
        {
            return TestEnv.Exec("mariadb", "--no-defaults --socket=\"" + Path.Combine(Run, "db", "mysqld.sock") + "\" -uroot -N -B fcs -e \"" + p_strSql.Replace("\"", "\\\"") + "\"");
        }

        #region UI
        /// <summary>
        /// Runs p_oAction on a thread of its own (STA, as the tester's), so that its dialogs have a message loop.
        /// </summary>
        public static void Ui(Action p_oAction)
        {
            Exception l_oError = null;
            Thread l_oThread = new Thread(() =>
            {
                try { p_oAction(); }
                catch (Exception l_oEx) { l_oError = l_oEx; }
            });
            l_oThread.SetApartmentState(ApartmentState.STA);
            l_oThread.Start();
            if (!l_oThread.Join(TimeSpan.FromMinutes(2)))
            {
                throw new TimeoutException("The UI action did not end.");
            }
            if (l_oError != null)
            {
                throw new Exception(l_oError.Message, l_oError);
            }
        }

        /// <summary>
        /// When the dialog p_strForm opens on this thread, fills its text boxes (name, value pairs) and clicks OK, as
        /// a user does.
        /// </summary>
        public static void AnswerDialog(string p_strForm, params string[] p_aFields)
        {
            System.Windows.Forms.Timer l_oTimer = new System.Windows.Forms.Timer();
            l_oTimer.Interval = 200;
            l_oTimer.Tick += (s, e) =>
            {
                foreach (Form l_oForm in Application.OpenForms)
                {
                    if (l_oForm.Name == p_strForm && l_oForm.Visible)
                    {
                        l_oTimer.Stop();
                        for (int i = 0; i + 1 < p_aFields.Length; i += 2)
                        {
                            l_oForm.Controls.Find(p_aFields[i], true)[0].Text = p_aFields[i + 1];
                        }
                        ((Button)l_oForm.Controls.Find("btnOK", true)[0]).PerformClick();
                        return;
                    }
                }
            };
            l_oTimer.Start();
        }
        #endregion

        #region Internals
        private void Script(string p_strScript, params string[] p_aArgs)
        {
            TestEnv.Script(p_strScript, new[] { "FCS_DB_PORT", m_iDbPort.ToString(), "SCAS_EXTRA_DATA", Path.Combine(TestEnv.Root, "scripts", "data", "client.sql") }, p_aArgs);
        }

        private static string m_SetKey(string p_strConfig, string p_strKey, string p_strValue)
        {
            return Regex.Replace(p_strConfig, "(<add key=\"" + Regex.Escape(p_strKey) + "\" value=\")[^\"]*(\")", "${1}" + p_strValue + "${2}");
        }

        /// <summary>
        /// Workgroup UNICODE = the database of WG1; its product U2 has one connection string per owner, told apart
        /// by their user (fcs_dba, fcs_dbo, fcs_usr).
        /// </summary>
        private static void m_AddUnicodeWorkgroup(string p_strFile)
        {
            string l_strText = File.ReadAllText(p_strFile);
            string l_strWkGrp = Regex.Match(l_strText, "[ \\t]*<workgroup name=\"WG1\">.*?</workgroup>\\n", RegexOptions.Singleline).Value.Replace("name=\"WG1\"", "name=\"UNICODE\"");
            l_strWkGrp = Regex.Replace(l_strWkGrp, "<product name=\"U2\"[^>]*/>", l_oMatch =>
            {
                string l_strLine = l_oMatch.Value;
                foreach (string[] l_aOwner in new[] { new[] { "dba", "fcs_dba" }, new[] { "dbo", "fcs_dbo" }, new[] { "users", "fcs_usr" } })
                {
                    l_strLine = Regex.Replace(l_strLine, "( " + l_aOwner[0] + "=\"[^\"]*?Uid=)fcs", "${1}" + l_aOwner[1]);
                }
                return l_strLine;
            });
            File.WriteAllText(p_strFile, l_strText.Replace("</datalinks>", l_strWkGrp + "</datalinks>"));
        }

        private void m_StartXvfb()
        {
            for (int l_iDisplay = 90; l_iDisplay < 140; l_iDisplay++)
            {
                if (File.Exists("/tmp/.X11-unix/X" + l_iDisplay) || File.Exists("/tmp/.X" + l_iDisplay + "-lock"))
                {
                    continue;
                }
                ProcessStartInfo l_oInfo = new ProcessStartInfo("Xvfb", ":" + l_iDisplay + " -screen 0 1024x768x24 -nolisten tcp");
                l_oInfo.UseShellExecute = false;
                l_oInfo.RedirectStandardError = true;
                m_oXvfb = Process.Start(l_oInfo);
                for (int i = 0; i < 50 && !File.Exists("/tmp/.X11-unix/X" + l_iDisplay); i++)
                {
                    Thread.Sleep(100);
                }
                Environment.SetEnvironmentVariable("DISPLAY", ":" + l_iDisplay);
                return;
            }
            throw new InvalidOperationException("No free X display for Xvfb.");
        }
        #endregion
    }
}

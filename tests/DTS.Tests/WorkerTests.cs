using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using UMAPILib;
using Xunit;

// The servers' sign-ins go through the process-wide XDLO_DATALINKS: one test class at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts with workers that wake every 2 seconds (afasyncfrequency,
    /// apifmtasyncfrequency), so that a bank file dropped after the start is seen; stopped on Dispose.
    /// </summary>
    public class WorkerHost : IDisposable
    {
        public readonly string Run;
        public readonly int Port;
        public readonly int DbPort;
        public readonly string Url;

        public WorkerHost()
        {
            Run = Path.Combine(Path.GetTempPath(), "dts-workers-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Port = TestEnv.FreePort();
            DbPort = TestEnv.FreePort();
            Url = "http://127.0.0.1:" + Port;
            try
            {
                DtsHost.Script(DbPort, "start", Run, Port.ToString(), "afasyncfrequency=2", "apifmtasyncfrequency=2");
            }
            catch (Exception)
            {
                DtsHost.Script(DbPort, "stop", Run);
                throw;
            }
        }

        public void Dispose()
        {
            DtsHost.Script(DbPort, "stop", Run);
            Directory.Delete(Run, true);
        }

        /// <summary>First column of the first row of a query on the server's database.</summary>
        public object Scalar(string p_strSql, params object[] p_aValues)
        {
            return DtsHost.Scalar(DbPort, p_strSql, p_aValues);
        }

        /// <summary>Polls a query until it gives p_strExpected (or 30 seconds passed); its last value.</summary>
        public string WaitFor(string p_strExpected, string p_strSql, params object[] p_aValues)
        {
            return DtsHost.WaitFor(DbPort, p_strExpected, p_strSql, p_aValues);
        }
    }

    /// <summary>
    /// The workers the DTS host starts for WG1: the anti-fraud bank-file workers (AfTasks, which queue the controls
    /// the payment task III runs) and the API format workers (ApiFmtTasks).
    /// </summary>
    public class WorkerTests : IClassFixture<WorkerHost>
    {
        private readonly WorkerHost m_oHost;

        public WorkerTests(WorkerHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        /// <summary>
        /// A CFONB 160 bank file dropped in the folder of an active workflow with anti-fraud control is stored (status
        /// 10, the reference of its name kept), its transactions read by the format engine (DTSAFBANKFILECP) and tied
        /// to the workflow's procedure: one TRANSACTION control of the file per task, queued for the payment task III,
        /// the file in control (18) until that task ends it.
        /// </summary>
        [Fact]
        public void DroppedBankFile_IsStoredAndTiedToItsWorkflowProcedure()
        {
            m_oHost.Scalar("INSERT INTO DTSPAYWORKFLOW (STATUS, FMTFAMTYPE, FMTFORMAT, LABEL, VPNAME, WORKGROUP, BASEFOLDER, CTRLAF, CANCELFILEAFTERAF, CLEANFILEAFTERAF, MODDATAFILE, POSTCTRL, DISPOFOLDER) VALUES (1, '0', 'VIR_160', 'AF WORKFLOW', 'ORIGIN1', 'WG1', ?, 1, 0, 0, 1, 2, 'OUT')", @"\AFIN");
            m_oHost.Scalar("INSERT INTO DTSPAYPROC (STATUS, LABEL, VPNAME, CONTINUEAFTERTKERR) VALUES (1, 'BLACK LIST', 'ORIGIN1', 0)");
            m_oHost.Scalar("INSERT INTO DTSPAYWORKFLOWPROC (IDPROC, IDWF) SELECT P.IDPROC, W.IDWF FROM DTSPAYPROC P, DTSPAYWORKFLOW W WHERE P.LABEL = 'BLACK LIST' AND W.LABEL = 'AF WORKFLOW'");
            m_oHost.Scalar("INSERT INTO DTSPAYPROC_TASK (IDPROC, TASKPOS, LABEL, TASKTYPE) SELECT IDPROC, 1, 'LABEL', 2 FROM DTSPAYPROC WHERE LABEL = 'BLACK LIST'");

            string l_strFolder = Path.Combine(m_oHost.Run, "afbkfiles", "WG1", "AFIN", "VIR_160");
            Directory.CreateDirectory(l_strFolder);
            File.WriteAllText(Path.Combine(l_strFolder, "[PAYJOB42]transfers.txt"), PayJobHost.Cfonb160(new[] { "TRF1", "Supplier A", "300060000112345678901", "12550", "" },
                new[] { "TRF2", "Supplier B", "111110000112345678901", "700", "" }));

            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSAFBANKFILE WHERE EXTREFPOST = 'PAYJOB42'"));
            Assert.Empty(Directory.GetFiles(l_strFolder));
            string l_strFileId = Convert.ToString(m_oHost.Scalar("SELECT FILE_ID FROM DTSAFBANKFILE WHERE EXTREFPOST = 'PAYJOB42'")).Trim();
            Assert.Equal("1:1:TRF1:Supplier A:300060000112345678901:125.500000:EUR:" + PayJobHost._ACCOUNT_ + "|1:2:TRF2:Supplier B:111110000112345678901:7.000000:EUR:" + PayJobHost._ACCOUNT_,
                         Convert.ToString(m_oHost.Scalar("SELECT GROUP_CONCAT(CONCAT_WS(':', HPNUM, POSITION, CTL_REF_TRANS, CREDITOR_NAME, CREDITOR_ACCOUNT, CTL_MONTANT, CTL_DEVISE, CTL_CPTDEBIT) ORDER BY POSITION SEPARATOR '|') FROM DTSAFBANKFILECP WHERE FILE_ID = ?", l_strFileId)));

            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSAFPROC_EXEC E, DTSPAYPROC P WHERE E.IDPROC = P.IDPROC AND P.LABEL = 'BLACK LIST' AND E.CTRLAF = 1 AND E.FILE_ID = ?", l_strFileId));
            string l_strRequest = Convert.ToString(m_oHost.Scalar("SELECT J.REQUEST FROM DTSAFJOB J, DTSAFPROC_EXEC_HST H WHERE J.IDJOB = H.IDJOB AND J.CTRLTYPE = 'TRANSACTION' AND J.PROVIDER = 'SAGE' AND H.TASKTYPE = 2 AND H.FILE_ID = ?", l_strFileId));
            DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl l_oCtrl = new JavaScriptSerializer().Deserialize<DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl>(l_strRequest);
            Assert.Equal(l_strFileId, l_oCtrl.fileid);
            Assert.Equal("ORIGIN1", l_oCtrl.origin);
            Assert.Equal("2", l_oCtrl.rule);
            Assert.NotEqual("10", Convert.ToString(m_oHost.Scalar("SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId)));
        }

        /// <summary>
        /// The notification pass of the anti-fraud workers (AfTasks.ExecNotification) notifies a bank file that came to
        /// a status awaiting the users (19, control in error) in the same second as the previous pass, after it.
        /// </summary>
        [Fact]
        public void Notification_TakesAStatusSetInTheSecondOfThePreviousPass()
        {
            string l_strLog = Path.Combine(m_oHost.Run, "eventlog-ntf");
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + l_strLog);
            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(m_oHost.Run, "datalinks.xml"));
            string l_strFileId = Guid.NewGuid().ToString().ToUpperInvariant();
            m_oHost.Scalar("INSERT INTO DTSPAYWORKFLOW (STATUS, FMTFORMAT, LABEL, VPNAME, WORKGROUP, BASEFOLDER, CTRLAF) VALUES (0, 'VIR_160', 'NTF WORKFLOW', 'ORIGIN1', 'WG1', 'NTF', 1)");
            m_oHost.Scalar("INSERT INTO DTSAFBANKFILE (FILE_ID, STATUS, STATUS_DATE, DATECREA, VPNAME, IDWF) SELECT ?, 18, NOW(), NOW(), 'ORIGIN1', IDWF FROM DTSPAYWORKFLOW WHERE LABEL = 'NTF WORKFLOW'", l_strFileId);
            TorsaTo.AfTasks.AfAsyncUser = "XRT";
            List<string> l_lstWorkGroups = new List<string>();
            TorsaTo.AfTasks.GetListOfWorkGroup(ref l_lstWorkGroups, "");
            TorsaTo.AfTasks l_oTasks = new TorsaTo.AfTasks();
            l_oTasks.ExecNotification("WG1");

            // A pass early in a second, the status set in that second, the next pass a second later
            Thread.Sleep(1100 - DateTime.Now.Millisecond);
            l_oTasks.ExecNotification("WG1");
            m_oHost.Scalar("UPDATE DTSAFBANKFILE SET STATUS = 19, STATUS_DATE = NOW() WHERE FILE_ID = ?", l_strFileId);
            Thread.Sleep(1000);
            l_oTasks.ExecNotification("WG1");

            Assert.Contains(Directory.GetFiles(l_strLog, "*.log", SearchOption.AllDirectories), f => File.ReadAllText(f).Contains("bank file [" + l_strFileId + "] status [19]"));
        }

        /// <summary>
        /// A work queued by ApifmtPostWork (DTS_JOB) is filled by worker II and executed by worker I through the
        /// format engine (WKSTATUS 2), its output left under the request id.
        /// </summary>
        [Fact]
        public void ApifmtPostWork_IsExecutedByTheWorkers()
        {
            m_oHost.Scalar("INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) SELECT P.ID, 'XML_TO_SCT', 'XML_TO_SCT' FROM FMTPROJECT P, FMTPRODUCT D WHERE P.PRODUCTID = D.ID AND D.NAME = 'BCP' AND P.NAME = 'XML'");

            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(m_oHost.Run, "datalinks.xml"));
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.Workgroup = "WG1";
            l_oUser.LoginWeb("XRT", "xrt-pwd", true, "CS", "FCS Web");

            byte[] l_arrFile;
            using (MemoryStream l_oOut = new MemoryStream())
            {
                using (GZipStream l_oZip = new GZipStream(l_oOut, CompressionMode.Compress))
                {
                    byte[] l_arrBytes = Encoding.UTF8.GetBytes("<Document>payment</Document>\r\n");
                    l_oZip.Write(l_arrBytes, 0, l_arrBytes.Length);
                }
                l_arrFile = l_oOut.ToArray();
            }
            string l_strBody = new JavaScriptSerializer().Serialize(new { product = "BCP", project = "XML", work = "XML_TO_SCT", file = Convert.ToBase64String(l_arrFile) });
            TestHttp.Reply l_oReply = TestHttp.Send("POST", m_oHost.Url + "/DTS/apifmtpostwork", l_strBody, "application/json",
                                                  "SageUser", "XRT", "SageWkGrp", "WG1", "SageAuth", l_oUser.m_WebSession);
            Assert.Equal(200, l_oReply.Status);
            string l_strIdReq = Convert.ToString(l_oReply.Json["idreq"]);
            Assert.NotEqual("", l_strIdReq);

            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT WKSTATUS FROM DTS_JOB WHERE IDJOB = ?", l_strIdReq));
            string l_strOut = Path.Combine(Path.GetTempPath(), l_strIdReq + "_file.in.out");
            Assert.Equal("<Document>payment</Document>\r\n", File.ReadAllText(l_strOut));
            File.Delete(l_strOut);
        }
    }
}

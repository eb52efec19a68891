using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Web.Script.Serialization;
using TorsaTo;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The workers the DTS host starts per workgroup, run once each as their threads do: the anti-fraud bank-file
    /// workers (AfTasks) and the API format workers
    /// (ApiFmtTasks). Test database of tests/run, workgroup WG1.
    /// </summary>
    public class WorkerTests
    {
        private const string _ORIGIN_ = "SXA";
        private const string _FORMAT_ = "VIR_160";

        public WorkerTests()
        {
            TestEnv.UseDataLinks();
        }

        private static string Gzip64(string p_strText)
        {
            using (MemoryStream l_oOut = new MemoryStream())
            {
                using (GZipStream l_oZip = new GZipStream(l_oOut, CompressionMode.Compress))
                {
                    byte[] l_arrBytes = Encoding.UTF8.GetBytes(p_strText);
                    l_oZip.Write(l_arrBytes, 0, l_arrBytes.Length);
                }
                return Convert.ToBase64String(l_oOut.ToArray());
            }
        }

        /// <summary>
        /// A bank file dropped in the folder of an active workflow with anti-fraud control is stored (LZMA content,
        /// status 10, reference of its name kept), then tied to the workflow's procedure: one TRANSACTION control per
        /// task for the payment task III, file in control (18).
        /// </summary>
        [Fact]
        public void DroppedBankFileIsStoredAndTiedToItsProcedure()
        {
            TestEnv.Sql(@"DELETE FROM DTSAFJOB;
    DELETE FROM DTSAFPROC_EXEC_HST;
    DELETE FROM DTSAFPROC_EXEC;
    DELETE FROM DTSAFBANKFILECP;
    DELETE FROM DTSAFBANKFILE;
    DELETE FROM DTSPAYPROC_TASK;
    DELETE FROM DTSPAYWORKFLOWPROC;
    DELETE FROM DTSPAYPROC;
    DELETE FROM DTSPAYWORKFLOW;
    INSERT INTO DTSPAYWORKFLOW (STATUS, FMTFAMTYPE, FMTFORMAT, LABEL, VPNAME, WORKGROUP, BASEFOLDER, CTRLAF, CANCELFILEAFTERAF, CLEANFILEAFTERAF, MODDATAFILE, POSTCTRL, DISPOFOLDER) VALUES (1, 0, '" + _FORMAT_ + "', 'AF WORKFLOW', '" + _ORIGIN_ + "', '" + TestEnv.Workgroup + @"', '\\AFIN', 1, 0, 0, 1, 2, 'OUT');
    INSERT INTO DTSPAYPROC (STATUS, LABEL, VPNAME, CONTINUEAFTERTKERR) VALUES (1, 'WHITE LIST', '" + _ORIGIN_ + @"', 0);
    INSERT INTO DTSPAYWORKFLOWPROC (IDPROC, IDWF) SELECT P.IDPROC, W.IDWF FROM DTSPAYPROC P, DTSPAYWORKFLOW W WHERE W.LABEL = 'AF WORKFLOW';
    INSERT INTO DTSPAYPROC_TASK (IDPROC, TASKPOS, LABEL, TASKTYPE) SELECT IDPROC, 1, 'LABEL', 1 FROM DTSPAYPROC");

            string l_strRoot = Path.Combine(Path.GetTempPath(), "afbkfiles-" + Guid.NewGuid().ToString("N"));
            string l_strFolder = Path.Combine(l_strRoot, TestEnv.Workgroup, "AFIN", _FORMAT_);
            Directory.CreateDirectory(l_strFolder);
            string l_strContent = "0302 transfer to control\r\n";
            File.WriteAllText(Path.Combine(l_strFolder, "[PAYJOB42]transfers.txt"), l_strContent);

            AfTasks.AfAsyncUser = "XRT";
            AfTasks.AfBkfileRoot = l_strRoot;
            List<string> l_lstWkGrp = new List<string>();
            AfTasks.GetListOfWorkGroup(ref l_lstWkGrp, "");
            Assert.Contains(TestEnv.Workgroup, l_lstWkGrp);

            AfTasks l_oAfTasks = new AfTasks();
            bool l_bMore = false;
            l_oAfTasks.ExecDematBankFile(TestEnv.Workgroup, ref l_bMore);

            Assert.Empty(Directory.GetFiles(l_strFolder));
            string l_strFileId = Convert.ToString(TestEnv.Scalar("SELECT FILE_ID FROM DTSAFBANKFILE WHERE STATUS = 10 AND EXTREFPOST = 'PAYJOB42'")).Trim();
            Assert.NotEqual("", l_strFileId);
            byte[] l_arrStored = (byte[])TestEnv.Scalar("SELECT FILECONTENT FROM DTSAFBANKFILE WHERE FILE_ID = '" + l_strFileId + "'");
            string l_strOut = Path.Combine(l_strRoot, "stored.txt");
            ZALDALIN.LZMA.Decompress(l_arrStored, l_strOut);
            Assert.Equal(l_strContent, File.ReadAllText(l_strOut));

            l_oAfTasks.AssosBankFileAndProc(TestEnv.Workgroup, ref l_bMore);

            Assert.True(l_bMore);
            Assert.Equal(18, Convert.ToInt32(TestEnv.Scalar("SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = '" + l_strFileId + "'")));
            Assert.Equal(1, Convert.ToInt32(TestEnv.Scalar("SELECT COUNT(*) FROM DTSAFPROC_EXEC E, DTSPAYPROC P WHERE E.IDPROC = P.IDPROC AND E.CTRLAF = 1 AND E.FILE_ID = '" + l_strFileId + "'")));
            string l_strRequest = Convert.ToString(TestEnv.Scalar("SELECT J.REQUEST FROM DTSAFJOB J, DTSAFPROC_EXEC_HST H WHERE J.IDJOB = H.IDJOB AND J.JOBSTATUS = 0 AND J.CTRLTYPE = 'TRANSACTION' AND J.PROVIDER = 'SAGE' AND H.FILE_ID = '" + l_strFileId + "'"));
            DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl l_oCtrl = new JavaScriptSerializer().Deserialize<DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl>(l_strRequest);
            Assert.Equal(l_strFileId, l_oCtrl.fileid);
            Assert.Equal("1", l_oCtrl.rule);

            Directory.Delete(l_strRoot, true);
        }

        /// <summary>
        /// A work queued as ApifmtPostWork queues it (DTS_JOB, WKSTATUS 0) is filled by worker II (1) and executed by
        /// worker I through the format engine (2), its output left under the request id.
        /// </summary>
        [Fact]
        public void QueuedApifmtWorkIsExecuted()
        {
            TestEnv.Sql(@"DELETE FROM DTS_JOB;
    INSERT INTO FMTPRODUCT (ID, NAME, DESCRIPTION) SELECT T.ID, 'BCP', 'BCP' FROM (SELECT COALESCE(MAX(ID), 0) + 1 AS ID FROM FMTPRODUCT) T WHERE NOT EXISTS (SELECT 1 FROM FMTPRODUCT WHERE NAME = 'BCP');
    INSERT INTO FMTPROJECT (PRODUCTID, NAME, DESCRIPTION) SELECT ID, 'VIR_160', 'VIR_160' FROM FMTPRODUCT WHERE NAME = 'BCP' AND NOT EXISTS (SELECT 1 FROM FMTPROJECT P, FMTPRODUCT D WHERE P.PRODUCTID = D.ID AND D.NAME = 'BCP' AND P.NAME = 'VIR_160');
    INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) SELECT P.ID, 'VIR_160_TO_SCT', 'VIR_160_TO_SCT' FROM FMTPROJECT P, FMTPRODUCT D WHERE P.PRODUCTID = D.ID AND D.NAME = 'BCP' AND P.NAME = 'VIR_160' AND NOT EXISTS (SELECT 1 FROM FMTWORK W WHERE W.PROJECTID = P.ID AND W.NAME = 'VIR_160_TO_SCT')");

            TorsaTo.DTS.ApifmtPostWorkReq l_oReq = new TorsaTo.DTS.ApifmtPostWorkReq { product = "BCP", project = "VIR_160", work = "VIR_160_TO_SCT", file = Gzip64("0302 line to convert\r\n") };
            string l_strIdJob = Guid.NewGuid().ToString().ToUpper();
            TestEnv.Sql("INSERT INTO DTS_JOB (IDJOB, WKSTATUS, REQUEST) VALUES ('" + l_strIdJob + "', 0, '" + new JavaScriptSerializer().Serialize(l_oReq).Replace("'", "''") + "')");

            ApiFmtTasks.ApifmtAsyncUser = "XRT";
            List<string> l_lstWkGrp = new List<string>();
            ApiFmtTasks.GetListOfWorkGroup(ref l_lstWkGrp, "");
            ApiFmtTasks l_oApiFmtTasks = new ApiFmtTasks();

            bool l_bMore = false;
            l_oApiFmtTasks.FillWorkAsync(TestEnv.Workgroup, ref l_bMore);
            Assert.True(l_bMore);
            Assert.Equal(1, Convert.ToInt32(TestEnv.Scalar("SELECT WKSTATUS FROM DTS_JOB WHERE IDJOB = '" + l_strIdJob + "'")));

            l_oApiFmtTasks.ExecuteWorkAsync(TestEnv.Workgroup);

            Assert.Equal(2, Convert.ToInt32(TestEnv.Scalar("SELECT WKSTATUS FROM DTS_JOB WHERE IDJOB = '" + l_strIdJob + "'")));
            string l_strOut = Path.Combine(Path.GetTempPath(), l_strIdJob + "_file.in.out");
            Assert.Equal("0302 line to convert\r\n", File.ReadAllText(l_strOut));
            File.Delete(l_strOut);
        }
    }
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Threading;
using System.Web.Script.Serialization;
using UMAPILib;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts for the payment and anti-fraud jobs: workers that wake every 2 seconds
    /// (payasyncfrequency, afasyncfrequency), the post-generation command of ORIGIN1, the Trustpair mode and token of
    /// ORIGIN1; the format works of the payment profile VIR_160 and an account of ORIGIN1; XRT signed in. Stopped on
    /// Dispose.
    /// </summary>
    public class PayJobHost : IDisposable
    {
        public readonly string Run;
        public readonly int Port;
        public readonly int DbPort;
        public readonly string Url;
        public readonly string[] Session;

        public PayJobHost()
        {
            Run = Path.Combine(Path.GetTempPath(), "dts-pay-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Port = TestEnv.FreePort();
            DbPort = TestEnv.FreePort();
            Url = "http://127.0.0.1:" + Port;
            try
            {
                DtsHost.Script(DbPort, "start", Run, Port.ToString(), "payasyncfrequency=2", "afasyncfrequency=2",
                               "paysendfilepostgen=[ORIGIN1_DEFAULT:]", "trustpairmode=[ORIGIN1_DEFAULT:TEST]", "trustpairbearertoken=[ORIGIN1_DEFAULT:TOKEN]");
            }
            catch (Exception)
            {
                DtsHost.Script(DbPort, "stop", Run);
                throw;
            }
            Sql("UPDATE DTSPAYPARTIES SET IS_CP = 0");
            Sql("INSERT INTO FMTPROJECT (PRODUCTID, NAME, DESCRIPTION) VALUES (3, 'VIR_160', 'Transfers'), (2, 'VIR_160', 'Transfers')");
            Sql("INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) SELECT ID, 'EDITION', 'Edition' FROM FMTPROJECT WHERE NAME = 'VIR_160' AND PRODUCTID = 2");
            Sql("INSERT INTO FMTWORK (PROJECTID, NAME, DESCRIPTION) SELECT ID, 'DelRejet', 'Link file' FROM FMTPROJECT WHERE NAME = 'VIR_160' AND PRODUCTID = 3");
            Sql("INSERT INTO DTSPAYCPTE (COMPTE, VPNAME) VALUES ('ACC1', 'ORIGIN1')");
            Sql("INSERT INTO DTSPAYCAT_TRANS_PAY (TYPETRANS, VPNAME, LIBELLE) VALUES (2, 'ORIGIN1', 'SUPP')");
            Sql("INSERT INTO DTSPAYPROFIL_PAY (PROFORMNAME, CATEGORIE, TYPETRANS, VPNAME, CODEAGENCE) SELECT 'VIR_160', IDCAT, 2, 'ORIGIN1', '*' FROM DTSPAYCAT_TRANS_PAY");

            Environment.SetEnvironmentVariable("XDLO_DATALINKS", Path.Combine(Run, "datalinks.xml"));
            UMAPIUser l_oUser = new UMAPIUser();
            l_oUser.Workgroup = "WG1";
            l_oUser.LoginWeb("XRT", "xrt-pwd", true, "CS", "FCS Web");
            Session = new[] { "SageUser", "XRT", "SageWkGrp", "WG1", "SageAuth", l_oUser.m_WebSession };
        }

        public void Dispose()
        {
            DtsHost.Script(DbPort, "stop", Run);
            Directory.Delete(Run, true);
        }

        /// <summary>Runs a statement on the server's database; the first column of its first row.</summary>
        public object Sql(string p_strSql, params object[] p_aValues)
        {
            using (OdbcConnection l_oConn = new OdbcConnection("Driver={MariaDB Unicode};Server=127.0.0.1;Port=" + DbPort + ";Database=fcs;Uid=fcs;Pwd=fcs;InitStmt=SET sql_mode=ORACLE"))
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

        /// <summary>Polls a query until it gives p_strExpected (or 30 seconds passed); its last value.</summary>
        public string WaitFor(string p_strExpected, string p_strSql, params object[] p_aValues)
        {
            string l_strValue = "";
            for (int i = 0; i < 60; i++)
            {
                l_strValue = Convert.ToString(Sql(p_strSql, p_aValues)).Trim();
                if (l_strValue == p_strExpected)
                {
                    break;
                }
                Thread.Sleep(500);
            }
            return l_strValue;
        }

        /// <summary>POST of a JSON body to an operation of the payment service ("workflowlist"); the JSON reply.</summary>
        public Dictionary<string, object> Pay(string p_strOperation, object p_oBody)
        {
            TestHttp.Reply l_oReply = TestHttp.Send("POST", Url + "/DTSPAY/" + p_strOperation, new JavaScriptSerializer().Serialize(p_oBody), "application/json", Session);
            if (l_oReply.Status != 200)
            {
                throw new Exception(p_strOperation + ": HTTP " + l_oReply.Status + " " + l_oReply.Body);
            }
            Dictionary<string, object> l_dicReply = l_oReply.Json;
            Assert.True(TestHttp.Error(l_dicReply) == 0, p_strOperation + ": " + l_oReply.Body);
            return l_dicReply;
        }

        /// <summary>
        /// A workflow of ORIGIN1 for the VIR_160 files of p_strFolder made by WorkflowCreate, results made available
        /// after the control; where the data may be modified the files wait for the users, else they are carried on
        /// at once; its id.
        /// </summary>
        public string Workflow(string p_strLabel, string p_strFolder, bool p_bCtrlAf, bool p_bModData)
        {
            return (string)Pay("workflowcreate", new
            {
                product = "ORIGIN1", description = p_strLabel, sens = "0", format = "VIR_160", folder = @"\" + p_strFolder,
                ctrlaf = p_bCtrlAf ? "1" : "0", cancelfileafteraf = "0", cleanfileafteraf = "0", donmod = p_bModData ? "1" : "0", suite = "2",
                suitesession = "", suiteconnexion = "", suitefolder = ""
            })["elmntid"];
        }

        /// <summary>Drops a bank file in the folder of a workflow; the id under which the worker stored it.</summary>
        public string DropBankFile(string p_strFolder, string p_strName, string p_strContent)
        {
            string l_strFolder = Path.Combine(Run, "afbkfiles", "WG1", p_strFolder, "VIR_160");
            Directory.CreateDirectory(l_strFolder);
            File.WriteAllText(Path.Combine(l_strFolder, p_strName), p_strContent);
            string l_strRef = p_strName.Substring(1, p_strName.IndexOf(']') - 1);
            Assert.Equal("1", WaitFor("1", "SELECT COUNT(*) FROM DTSAFBANKFILE WHERE EXTREFPOST = ?", l_strRef));
            return Convert.ToString(Sql("SELECT FILE_ID FROM DTSAFBANKFILE WHERE EXTREFPOST = ?", l_strRef)).Trim();
        }

        public static string GZipBase64(string p_strText)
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

        public static string GUnzipBase64(string p_strBase64)
        {
            using (GZipStream l_oZip = new GZipStream(new MemoryStream(Convert.FromBase64String(p_strBase64)), CompressionMode.Decompress))
            using (StreamReader l_oReader = new StreamReader(l_oZip, Encoding.UTF8))
            {
                return l_oReader.ReadToEnd();
            }
        }
    }

    /// <summary>
    /// The payment service's jobs (PAY): bulk payment jobs (PayPostTrn and the payment tasks), anti-fraud controls
    /// (PayPostTrnToCtrl and the payment task III), workflows, control procedures, file tracking and the management
    /// of the anti-fraud bank files stored by the AF workers.
    /// </summary>
    public class PayJobTests : IClassFixture<PayJobHost>
    {
        private readonly PayJobHost m_oHost;

        public PayJobTests(PayJobHost p_oHost)
        {
            m_oHost = p_oHost;
        }

        private static IEnumerable<Dictionary<string, object>> m_List(Dictionary<string, object> p_dicReply, string p_strName)
        {
            return ((ArrayList)p_dicReply[p_strName]).Cast<Dictionary<string, object>>();
        }

        /// <summary>
        /// IntFileToPayFile converts the internal file through clint4 (CLINT4_PATH) into the pay file and its link
        /// file; the usage count (OleDb, which Mono lacks) fails closed with error 10, and the connection it leaves
        /// behind does not end the server at the next collection (a large request makes one).
        /// </summary>
        [Fact]
        public void IntFileToPayFile_CountFailsClosed_AndTheServerGoesOn()
        {
            string l_strReq = new JavaScriptSerializer().Serialize(new { sageid = "XRT", file = PayJobHost.GZipBase64("000042;ACC1;100.00;EUR\r\n"), encodage = "UTF8", linkfile = "link" });
            for (int i = 0; i < 2; i++)
            {
                Dictionary<string, object> l_dicRep = TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/intfiletopayfile", l_strReq, "application/json", m_oHost.Session).Json;
                Assert.Equal(10, TestHttp.Error(l_dicRep));
                Assert.Contains("000042;ACC1;100.00;EUR", PayJobHost.GUnzipBase64((string)l_dicRep["file"]));
            }
            TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/payjoblist", "{\"filler\":\"" + new string('x', 20000000) + "\"}", "application/json", m_oHost.Session);
            m_oHost.Pay("payjoblist", new { });
        }

        /// <summary>
        /// A bulk payment job posted by PayPostTrn is queued (DTSPAYJOB) and taken by the payment task I, which
        /// converts its JSON flow through the format engine (RALMEDEX/DTSPAY/JSONPYSXA_TO_XMLPYDTS) and splits it per
        /// payment type (the original file of the job, DTSPAYORIFILE), imports the transactions (DTSPAYVIR_TMP) and
        /// their payees and hands the job on to the task II; PayJsonFlowOri gives the flow back and PayJobList lists
        /// the job.
        /// </summary>
        [Fact]
        public void PayPostTrn_QueuesTheJobForTheTaskI()
        {
            string l_strJson = "{\"Transaction\":[{\"TransactionType\":\"SUPP\",\"IssuingAgentBIC\":\"BNPAFRPPXXX\",\"DebtorAgentBIC\":\"BNPAFRPPXXX\",\"InitiatingPartyName\":\"Debtor SA\",\"BeneficiaryName\":\"Supplier SARL\"," +
                               "\"DebtorName1\":\"Debtor SA\",\"DebtorAcctId\":\"FR7630004000031234567890143\",\"DebtorAcctType\":\"0\",\"DebtorAcctCountryCode\":\"FR\"," +
                               "\"CreditorCode\":\"SUPP1\",\"CreditorName\":\"Supplier SARL\",\"CreditorAcctId\":\"FR7630006000011234567890189\",\"CreditorAcctType\":\"0\",\"CreditorAgtBIC\":\"CRLYFRPPXXX\",\"CreditorAgtCountryCode\":\"FR\"," +
                               "\"TransactionAmount\":\"1250.50\",\"TransactionAmountDecimalNb\":\"2\",\"TransactionTransfertCurrency\":\"EUR\"," +
                               "\"TransactionReference\":\"PAYREF1\",\"TransactionExecutionDate\":\"15122026\"}]}";
            string l_strJob = (string)m_oHost.Pay("payposttrn", new { file = PayJobHost.GZipBase64(l_strJson), origin = "ORIGIN1", nbroftrn = "1", mode = "APPLICANT", enrichment = "0" })["idjob"];
            Assert.Equal("ORIGIN1|1", Convert.ToString(m_oHost.Sql("SELECT CONCAT(VPNAME, '|', NBRTRN) FROM DTSPAYJOB WHERE IDJOB = ?", l_strJob)));
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSPAYORIFILE WHERE IDJOB = ?", l_strJob));
            // Task I imported the transaction and its payee (impfield.xml) and handed the job on to task II
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSPAYJOB WHERE JOBSTATUS >= 10 AND IDJOB = ?", l_strJob));
            Assert.Equal("2|PAYREF1|1250.500000|EUR|2026-12-15|Debtor SA|BNPAFRPPXXX|Supplier SARL",
                         Convert.ToString(m_oHost.Sql("SELECT CONCAT(V.VIR_TYPE, '|', V.REFERENCE, '|', V.AMOUNT, '|', V.CURRENCY_AMOUNT, '|', TO_CHAR(V.OP_DATE, 'YYYY-MM-DD'), '|', V.DONORDRE, '|', V.BANKEMET, '|', B.BENEF_LABEL) " +
                                                      "FROM DTSPAYVIR_TMP V, DTSPAYBENEF_TMP B, DTSPAYBATCH T, DTSPAYORIFILE F WHERE B.IDTRSVIR = V.IDTRSVIR AND T.IDBATCH = V.IDBATCH AND F.IDFILE = T.IDFILE AND F.IDJOB = ?", l_strJob)));

            Dictionary<string, object> l_dicFlow = m_oHost.Pay("payjsonflowori", new { payidjob = l_strJob });
            Assert.Equal(l_strJson, PayJobHost.GUnzipBase64((string)l_dicFlow["jsonori"]));
            Assert.Contains(m_List(m_oHost.Pay("payjoblist", new { filter = new { } }), "payjoblist"), j => (string)j["idjob"] == l_strJob);
        }

        /// <summary>
        /// Workflows: created, listed with their settings, updated and deleted; (de)activation is refused while the
        /// password policy does not ask for it.
        /// </summary>
        [Fact]
        public void Workflows_CreateListUpdateDelete()
        {
            string l_strId = m_oHost.Workflow("WF CRUD", "WFCRUD", false, false);
            Assert.False(string.IsNullOrEmpty(l_strId));

            m_oHost.Pay("workflowupdate", new { elmntid = l_strId, description = "WF CRUD 2", donmod = "1" });
            Dictionary<string, object> l_dicWorkflow = m_List(m_oHost.Pay("workflowlist", new { bGetFiltersList = true }), "workflows").Single(w => (string)w["elmntid"] == l_strId);
            Assert.Equal("WF CRUD 2", l_dicWorkflow["description"]);
            Assert.Equal("1", l_dicWorkflow["donmod"]);
            Assert.Equal(@"\WFCRUD", l_dicWorkflow["folder"]);
            Assert.Equal(true, l_dicWorkflow["active"]);

            TestHttp.Reply l_oReply = TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/workflowdeactivate", "{\"workflowslist\":[\"" + l_strId + "\"]}", "application/json", m_oHost.Session);
            Assert.Equal("Activation is disabled", ((Dictionary<string, object>)l_oReply.Json["error"])["description"]);

            Dictionary<string, object> l_dicDeleted = m_oHost.Pay("workflowdelete", new { workflowslist = new[] { l_strId } });
            Assert.Equal(new ArrayList { l_strId }, (ArrayList)l_dicDeleted["workflowdeletedlist"]);
            Assert.DoesNotContain(m_List(m_oHost.Pay("workflowlist", new { }), "workflows"), w => (string)w["elmntid"] == l_strId);
        }

        /// <summary>Control procedures of a workflow: created with their control points, listed, updated, deleted.</summary>
        [Fact]
        public void Ctrlprocs_CreateListUpdateDelete()
        {
            string l_strWorkflow = m_oHost.Workflow("WF PROC", "WFPROC", true, true);
            string l_strId = (string)m_oHost.Pay("ctrlproccreate", new
            {
                product = "ORIGIN1", description = "PROC CRUD", workflow = l_strWorkflow, continueafter = "0",
                ctrlpoints = new[] { new { type = "2", data = new object[0] } }
            })["elmntid"];
            Assert.False(string.IsNullOrEmpty(l_strId));

            m_oHost.Pay("ctrlprocupdate", new { elmntid = l_strId, ctrlpoints = new[] { new { type = "1", data = new object[0] }, new { type = "2", data = new object[0] } } });
            Dictionary<string, object> l_dicProc = m_List(m_oHost.Pay("ctrlproclist", new { }), "ctrlprocs").Single(p => (string)p["elmntid"] == l_strId);
            Assert.Equal("PROC CRUD", l_dicProc["description"]);
            Assert.Equal(l_strWorkflow, l_dicProc["workflow"]);
            Assert.Equal(new[] { "1", "2" }, m_List(l_dicProc, "ctrlpoints").Select(c => (string)c["type"]).ToArray());

            Dictionary<string, object> l_dicDeleted = m_oHost.Pay("ctrlprocdelete", new { ctrlprocslist = new[] { l_strId } });
            Assert.Equal(new ArrayList { l_strId }, (ArrayList)l_dicDeleted["ctrlprocdeletedlist"]);
            m_oHost.Pay("workflowdelete", new { workflowslist = new[] { l_strWorkflow } });
        }

        /// <summary>
        /// A bank file of a workflow without anti-fraud control is stored, available (11) and its result made
        /// available (17) without procedure; file tracking gives its status history, the download its content.
        /// </summary>
        [Fact]
        public void BankFileWithoutControl_IsAvailableAndTracked()
        {
            m_oHost.Workflow("WF FREE", "AFFREE", false, false);
            string l_strFileId = m_oHost.DropBankFile("AFFREE", "[FREE1]free.txt", "0302 transfer without control\r\n");

            Assert.Equal("17", m_oHost.WaitFor("17", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            Assert.Equal("1", Convert.ToString(m_oHost.Sql("SELECT COUNT(*) FROM DTSAFPROC_EXEC WHERE IDPROC IS NULL AND CTRLAF = 0 AND FILE_ID = ?", l_strFileId)));

            Dictionary<string, object> l_dicTracking = m_oHost.Pay("payfiletracking", new { fileid = l_strFileId, origin = "ORIGIN1" });
            List<string> l_lstStatus = m_List(l_dicTracking, "statuslist").Select(s => (string)s["status"]).ToList();
            Assert.Equal("17", l_lstStatus[0]);
            Assert.Contains("11", l_lstStatus);
            Assert.Contains("10", l_lstStatus);

            string l_strFile = (string)m_oHost.Pay("payfiledownload", new { fileid = l_strFileId, origin = "ORIGIN1" })["file"];
            Assert.Equal("0302 transfer without control\r\n", PayJobHost.GUnzipBase64(l_strFile));
        }

        /// <summary>
        /// A bank file of a workflow with control runs its procedure (payment task III, 18 then 20); a rule control
        /// asked by PayPostTrnToCtrl on the stored file flags the payee of the entity's black list: the job is
        /// followed (FollowTrnCrtl, PaySecJobList, CtrlprocMonitoring), the anomaly shows in the file tracking and in
        /// the transactions of the file (PayManageFileParentDataList), the file is printed (PayManageFileEdition)
        /// and its workflow ended (PayManageFileEndWorkFlow: results available, 17).
        /// </summary>
        [Fact]
        public void RuleControl_FlagsTheBlackListedPayee()
        {
            string l_strWorkflow = m_oHost.Workflow("WF CTRL", "AFCTRL", true, true);
            m_oHost.Pay("ctrlproccreate", new { product = "ORIGIN1", description = "BLACK LIST", workflow = l_strWorkflow, continueafter = "0", ctrlpoints = new[] { new { type = "2", data = new object[0] } } });
            string l_strFileId = m_oHost.DropBankFile("AFCTRL", "[CTRL1]transfers.txt", "0302 transfers to control\r\n");
            Assert.Equal("20", m_oHost.WaitFor("20", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));

            // The transactions of the file (the prepared file of the bank file) and the black list of ORIGIN1
            m_oHost.Sql("INSERT INTO DTSAFBANKFILECP (FILE_ID, POSITION, HPNUM, CTL_REF_TRANS, CTL_CPTDEBIT, CTL_DEVISE, CTL_MONTANT, CTL_EXEC_DATE, DEBTOR_NAME, CREDITOR_NAME, CREDITOR_ACCOUNT, CREDITOR_COUNTRY, LOCALACCOUNTID) " +
                        "VALUES (?, 1, 1, 'REF1', 'FR7630004000031234567890143', 'EUR', 100.5, '2026-12-15', 'Debtor SA', 'Bad Guy Ltd', 'FR7630006000011234567890189', 'FR', 'ACC1'), " +
                        "(?, 2, 1, 'REF2', 'FR7630004000031234567890143', 'EUR', 20, '2026-12-15', 'Debtor SA', 'Good Supplier', 'FR7611111000011234567890189', 'FR', 'ACC1')", l_strFileId, l_strFileId);
            m_oHost.Sql("INSERT INTO DTSPAYBENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB, BENEF_TYPELIST, BENEF_TYPELISTDATE) VALUES ('BAD1', 'ORIGIN1', 'Bad Guy Ltd', 'FR7630006000011234567890189', 2, NOW())");

            string l_strJob = (string)m_oHost.Pay("payposttrntoctrl", new { fileid = l_strFileId, origin = "ORIGIN1", mode = "0", format = "CFONB", rule = "2" })["idjob"];
            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT JOBSTATUS FROM DTSAFJOB WHERE IDJOB = ?", l_strJob));
            Assert.Equal("1|201", Convert.ToString(m_oHost.Sql("SELECT CONCAT(AFANOID, '|', AFANODESC) FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 1", l_strFileId)));
            Assert.Equal("0", Convert.ToString(m_oHost.Sql("SELECT AFANOID FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 2", l_strFileId)));

            Assert.Equal(l_strJob, m_oHost.Pay("followtrncrtl", new { idjob = l_strJob, origin = "ORIGIN1" })["idjob"]);
            Dictionary<string, object> l_dicSecJob = m_List(m_oHost.Pay("paysecjoblist", new { }), "paysecjoblist").Single(j => (string)j["idjob"] == l_strJob);
            Assert.Equal(2, l_dicSecJob["status"]);
            Assert.Equal("SAGE", l_dicSecJob["provider"]);
            Assert.Contains(m_List(m_oHost.Pay("ctrlprocmonitoring", new { sortedColumn = "IDFILE", filter = new { } }), "ctrlprocs"), p => (string)p["idfile"] == l_strFileId && (string)p["status"] == "2");

            Dictionary<string, object> l_dicAno = m_List(m_oHost.Pay("payfiletracking", new { fileid = l_strFileId, origin = "ORIGIN1" }), "statuslist").Single(s => (string)s["status"] == "ANO2");
            Assert.Equal("201", m_List(l_dicAno, "anolist").Single()["anomaly"]);

            List<Dictionary<string, object>> l_lstTrn = m_List(m_oHost.Pay("paymanagefileparentdatalist/" + l_strFileId, new { sortedColumn = "REF" }), "parentdatalist").ToList();
            Assert.Equal(2, l_lstTrn.Count);
            Assert.Equal("201", l_lstTrn.Single(t => (string)t["ctlreftrans"] == "REF1")["afanodesc"]);

            Assert.False(string.IsNullOrEmpty((string)m_oHost.Pay("paymanagefileedition", new { fileid = l_strFileId })["filecontent"]));

            m_oHost.Pay("paymanagefileendworkflow", new { fileid = l_strFileId });
            Assert.Equal("17", Convert.ToString(m_oHost.Sql("SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId)));
        }

        /// <summary>
        /// The transactions of an available bank file whose data may be modified: one is modified and put back
        /// (PayManageFileModifData, PayManageFileReinitData), one is taken into a link file (PayManageGenLinkFile,
        /// listed by PayManageFileChildList, sent by PayManageFileEndWorkFlowLinkFile); the file is listed by
        /// PayManageFileParentList and dropped out with its cause (PayManageFileDropOut: 13, it has a link file).
        /// </summary>
        [Fact]
        public void ManageFile_ModifyReinitLinkAndDropOut()
        {
            m_oHost.Workflow("WF MODIF", "AFMOD", false, true);
            string l_strFileId = m_oHost.DropBankFile("AFMOD", "[MOD1]transfers.txt", "0302 transfers to modify\r\n");
            Assert.Equal("11", m_oHost.WaitFor("11", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            m_oHost.Sql("INSERT INTO DTSAFBANKFILECP (FILE_ID, POSITION, HPNUM, CTL_REF_TRANS, CTL_CPTDEBIT, CTL_DEVISE, CTL_MONTANT, CTL_EXEC_DATE, CTL_URGENT, FEES_IMPUTATION, MOTIF_ECO, DEBTOR_NAME, CREDITOR_NAME, CREDITOR_ACCOUNT, LOCALACCOUNTID) " +
                        "VALUES (?, 1, 1, 'MREF1', 'FR7630004000031234567890143', 'EUR', 10, '2026-12-15', '0', 'SHARED', 'E1', 'Debtor SA', 'Supplier 1', 'FR7630006000011234567890189', 'ACC1'), " +
                        "(?, 2, 1, 'MREF2', 'FR7630004000031234567890143', 'EUR', 30, '2026-12-15', '0', 'SHARED', 'E1', 'Debtor SA', 'Supplier 2', 'FR7611111000011234567890189', 'ACC1')", l_strFileId, l_strFileId);
            string l_strCp = "SELECT CONCAT(CTL_URGENT, '|', TO_CHAR(CTL_EXEC_DATE, 'YYYYMMDD'), '|', MOTIF_ECO, '|', FEES_IMPUTATION) FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 1";

            m_oHost.Pay("paymanagefilemodifdata", new { fileid = l_strFileId, pos = "1", hpnum = "1", dataurgt = "1", datadateexec = "2026-12-20", dataecomotif = "E2", datafees = "PAYEE" });
            Assert.Equal("1|20261220|E2|PAYEE", Convert.ToString(m_oHost.Sql(l_strCp, l_strFileId)));
            m_oHost.Pay("paymanagefilereinitdata", new { fileid = l_strFileId, pos = "1", hpnum = "1" });
            Assert.Equal("0|20261215|E1|SHARED", Convert.ToString(m_oHost.Sql(l_strCp, l_strFileId)));

            string l_strLinkId = (string)m_oHost.Pay("paymanagegenlinkfile", new { trnlist = new[] { new { fileid = l_strFileId, pos = "2", hpnum = "1" } } })["linkfileid"];
            Dictionary<string, object> l_dicChild = m_List(m_oHost.Pay("paymanagefilechildlist/" + l_strFileId, new { sortedColumn = "id", sortOrder = "DESC", pageSize = 100, currentPage = 1, filter = new { } }), "childlist").Single();
            Assert.Equal(l_strLinkId, l_dicChild["fileid"]);
            Assert.Equal(1, l_dicChild["nbrtrn"]);
            m_oHost.Pay("paymanagefileendworkflowlinkfile", new { fileid = l_strLinkId });
            Assert.Equal("MREF2|" + l_strLinkId, Convert.ToString(m_oHost.Sql("SELECT CONCAT(C.CTL_REF_TRANS, '|', R.REJ_FILE_ID) FROM DTSAFBANKFILEREJ R, DTSAFBANKFILECP C WHERE R.FILE_ID = C.FILE_ID AND R.POSITION = C.POSITION AND R.HPNUM = C.HPNUM AND R.FILE_ID = ?", l_strFileId)));

            Dictionary<string, object> l_dicParent = m_List(m_oHost.Pay("paymanagefileparentlist", new { sortedColumn = "datedepot", filter = new { } }), "parentlist").Single(f => (string)f["fileid"] == l_strFileId);
            Assert.Equal(2, l_dicParent["nbrtrn"]);
            Assert.Equal("MOD1", l_dicParent["refext"]);
            Assert.Equal(new ArrayList { "40.000000 EUR" }, (ArrayList)l_dicParent["amountlst"]);

            m_oHost.Pay("paymanagefiledropout", new { fileid = l_strFileId, cause = "not wanted" });
            Assert.Equal("13|not wanted", Convert.ToString(m_oHost.Sql("SELECT CONCAT(STATUS, '|', STATUS_CAUSE) FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId)));
        }

        /// <summary>
        /// A Trustpair control of a JSON payment flow asked by PayPostTrnToCtrl stays refused by the licence: the job
        /// ends in error (payment task III) and so does its relaunch (PaySecJobRelaunch); its flow is given back
        /// (PaySecJsonFlowRequest) and the job deleted (PaySecJobDelete).
        /// </summary>
        [Fact]
        public void TrustpairControl_IsRefusedByTheLicence()
        {
            string l_strJson = "{\"Transaction\":[{\"TransactionType\":\"SUPP\",\"DebtorAcctType\":\"0\",\"CreditorAcctType\":\"0\",\"CreditorName\":\"Supplier SARL\"," +
                               "\"CreditorAcctId\":\"FR7630006000011234567890189\",\"TransactionAmount\":\"10\",\"TransactionTransfertCurrency\":\"EUR\"}]}";
            string l_strFile = PayJobHost.GZipBase64(l_strJson);
            string l_strJob = (string)m_oHost.Pay("payposttrntoctrl", new { file = l_strFile, origin = "ORIGIN1", mode = "1", format = "JSON", provider = "0" })["idjob"];
            Assert.Equal("3", m_oHost.WaitFor("3", "SELECT JOBSTATUS FROM DTSAFJOB WHERE IDJOB = ?", l_strJob));
            Assert.Contains("You do not have a license to use Trustpair Api.", Convert.ToString(m_oHost.Sql("SELECT JOBERROR FROM DTSAFJOB WHERE IDJOB = ?", l_strJob)));

            m_oHost.Pay("paysecjobrelaunch", new { paysecidjob = l_strJob });
            string l_strError = Convert.ToString(m_oHost.Sql("SELECT CONCAT(JOBSTATUS, '|', JOBERROR) FROM DTSAFJOB WHERE IDJOB = ?", l_strJob));
            Assert.StartsWith("3|ERROR RELAUNCH [", l_strError);
            Assert.Contains("You do not have a license to use Trustpair Api.", l_strError);

            Assert.Equal(l_strJson, PayJobHost.GUnzipBase64((string)m_oHost.Pay("paysecjsonflowrequest", new { paysecidjob = l_strJob })["jsonflowreq"]));
            m_oHost.Pay("paysecjobdelete", new { payseclistidjob = new[] { l_strJob } });
            Assert.Equal("0", Convert.ToString(m_oHost.Sql("SELECT COUNT(*) FROM DTSAFJOB WHERE IDJOB = ?", l_strJob)));
        }
    }
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.Odbc;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Web.Script.Serialization;
using UMAPILib;
using Xunit;

namespace DTS.Tests
{
    /// <summary>
    /// The DTS server started by scripts/dts for the payment and anti-fraud jobs: workers that wake every 2 seconds
    /// (payasyncfrequency, afasyncfrequency), the anti-fraud notifications on, the Trustpair mode and token of ORIGIN1;
    /// the payee of ORIGIN1's black list (its account, payment category, profile and
    /// import template are start data); XRT signed in. Stopped on Dispose.
    /// </summary>
    public class PayJobHost : IDisposable
    {
        public readonly string Run;
        public readonly int Port;
        public readonly int DbPort;
        public readonly string Url;
        public readonly string[] Session;

        /// <summary>The account of ORIGIN1 (bank, branch, account number) that its bank files debit (start data).</summary>
        public const string _ACCOUNT_ = "300040000312345678901";

        public PayJobHost()
        {
            Run = Path.Combine(Path.GetTempPath(), "dts-pay-" + Guid.NewGuid().ToString("N").Substring(0, 8));
            Port = TestEnv.FreePort();
            DbPort = TestEnv.FreePort();
            Url = "http://127.0.0.1:" + Port;
            try
            {
                DtsHost.Script(DbPort, "start", Run, Port.ToString(), "payasyncfrequency=2", "afasyncfrequency=2", "afnotification=1",
                               "trustpairmode=[ORIGIN1_DEFAULT:TEST]", "trustpairbearertoken=[ORIGIN1_DEFAULT:TOKEN]");
            }
            catch (Exception)
            {
                DtsHost.Script(DbPort, "stop", Run);
                throw;
            }
            Sql("INSERT INTO DTSPAYBENEF (BENEF_NAME, VPNAME, BENEF_LABEL, BENEF_RIB, BENEF_TYPELIST, BENEF_TYPELISTDATE) VALUES ('BAD1', 'ORIGIN1', 'Bad Guy Ltd', '300060000112345678901', 2, NOW())");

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
            return DtsHost.Scalar(DbPort, p_strSql, p_aValues);
        }

        /// <summary>The payees of the domestic supplier transfers: SUPP1 (IBAN) and SUPP2 (local account).</summary>
        private static readonly string[][] m_arrDomesticPayees =
        {
            new[] { "SUPP1", "Supplier One SARL", "FR7630006000011234567890189", "1", "AGRIFRPPXXX", "FR" }, new[] { "SUPP2", "Supplier Two SA", "30002005500000157845Z02", "0", "CRLYFRPPXXX", "FR" }
        };

        /// <summary>
        /// A JSON payment request of ORIGIN1 debiting its account of two transfers of type p_strType to the payees
        /// p_aPayees, each { code, name, account, account type, bank BIC, bank country } (by default supplier transfers
        /// to the domestic payees), with the references p_strRef1 and p_strRef2 (amounts p_strAmount1 and p_strAmount2);
        /// a treasury transfer (TREA) names its payee as the beneficiary too.
        /// </summary>
        public static string PaymentRequest(string p_strRef1, string p_strAmount1, string p_strRef2, string p_strAmount2 = "300", string p_strType = "SUPP", string[][] p_aPayees = null)
        {
            const string l_strTrn = "{{\"TransactionType\":\"{7}\",\"IssuingAgentBIC\":\"BNPAFRPPXXX\",\"DebtorAgentBIC\":\"BNPAFRPPXXX\",\"InitiatingPartyName\":\"Debtor SA\",\"DebtorName1\":\"Debtor SA\"," +
                                    "\"DebtorAcctId\":\"" + _ACCOUNT_ + "\",\"DebtorAcctType\":\"0\",\"DebtorAcctCountryCode\":\"FR\",\"CreditorCode\":\"{0}\",\"CreditorName\":\"{1}\",{9}" +
                                    "\"CreditorAcctId\":\"{2}\",\"CreditorAcctType\":\"{3}\",\"CreditorAgtBIC\":\"{4}\",\"CreditorAgtCountryCode\":\"{8}\",\"TransactionAmount\":\"{5}\"," +
                                    "\"TransactionAmountDecimalNb\":\"2\",\"TransactionTransfertCurrency\":\"EUR\",\"TransactionReference\":\"{6}\",\"TransactionExecutionDate\":\"15122026\"}}";
            p_aPayees = p_aPayees ?? m_arrDomesticPayees;
            string[] l_arrRefs = { p_strRef1, p_strRef2 }, l_arrAmounts = { p_strAmount1, p_strAmount2 };
            return "{\"Transaction\":[" + string.Join(",", p_aPayees.Select((p, i) => string.Format(l_strTrn, p[0], p[1], p[2], p[3], p[4], l_arrAmounts[i], l_arrRefs[i], p_strType, p[5],
                   p_strType == "TREA" ? "\"BeneficiaryName\":\"" + p[1] + "\"," : ""))) + "]}";
        }

        /// <summary>PayPostTrn of a JSON request of p_iNbr transactions of ORIGIN1, with enrichment; the job.</summary>
        public string PostPayments(string p_strJson, int p_iNbr)
        {
            return (string)Pay("payposttrn", new { file = GZipBase64(p_strJson), origin = "ORIGIN1", nbroftrn = p_iNbr.ToString(), mode = "APPLICANT", enrichment = "1" })["idjob"];
        }

        /// <summary>The job of the first request (PAYREF1, PAYREF2), posted once, followed to its generated file.</summary>
        public string GeneratedJob
        {
            get
            {
                lock (this)
                {
                    if (m_strGeneratedJob == null)
                    {
                        m_strGeneratedJob = PostPayments(PaymentRequest("PAYREF1", "1250.50", "PAYREF2"), 2);
                        Assert.Equal("1", WaitFor("1", "SELECT COUNT(*) FROM DTSPAYGENFILE WHERE IDFIC > 0 AND IDJOB = ?", m_strGeneratedJob));
                    }
                    return m_strGeneratedJob;
                }
            }
        }
        private string m_strGeneratedJob;

        /// <summary>Polls a query until it gives p_strExpected (or 30 seconds passed); its last value.</summary>
        public string WaitFor(string p_strExpected, string p_strSql, params object[] p_aValues)
        {
            return DtsHost.WaitFor(DbPort, p_strExpected, p_strSql, p_aValues);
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

        /// <summary>
        /// A CFONB 160 transfer file of one remittance of ORIGIN1's account, executed today: one transfer per
        /// { reference, payee, payee's bank + branch + account (21 digits), amount in cents, balance-of-payments code }.
        /// </summary>
        public static string Cfonb160(params string[][] p_aTransfers)
        {
            string l_strDate = DateTime.Today.ToString("ddMM") + (DateTime.Today.Year % 10).ToString();
            StringBuilder l_sbFile = new StringBuilder();
            l_sbFile.Append("0302        123456       " + l_strDate + "DEBTOR SA".PadRight(24) + "R000001" + new string(' ', 19) + "E     " + _ACCOUNT_.Substring(5) + new string(' ', 47) + _ACCOUNT_.Substring(0, 5) + "      \r\n");
            long l_lTotal = 0;
            foreach (string[] l_aTrn in p_aTransfers)
            {
                l_sbFile.Append("0602        123456" + l_aTrn[0].PadRight(12) + l_aTrn[1].PadRight(24) + "BANK".PadRight(20) + l_aTrn[4].PadRight(6) + l_aTrn[2].Substring(5) +
                                long.Parse(l_aTrn[3]).ToString("D16") + ("INVOICE " + l_aTrn[0]).PadRight(31) + l_aTrn[2].Substring(0, 5) + new string(' ', 12) + "\r\n");
                l_lTotal += long.Parse(l_aTrn[3]);
            }
            l_sbFile.Append("0802        123456" + new string(' ', 84) + l_lTotal.ToString("D16") + new string(' ', 42) + "\r\n");
            return l_sbFile.ToString();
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

        /// <summary>FollowBatch of a job of ORIGIN1: its files, remittances and transfers.</summary>
        public Dictionary<string, object> FollowBatch(string p_strJob)
        {
            return new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(GUnzipBase64((string)Pay("followbatch", new { idjob = p_strJob, origin = "ORIGIN1" })["file"]));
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

        /// <summary>Three transfers, the first to the payee of ORIGIN1's black list.</summary>
        private static readonly string[][] m_arrTransfers =
        {
            new[] { "REF1", "Bad Guy Ltd", "300060000112345678901", "10050", "" }, new[] { "REF2", "Good Supplier", "111110000112345678901", "2000", "" },
            new[] { "REF3", "Other Supplier", "300020055000001234567", "31225", "" }
        };

        /// <summary>The payees of the international transfers (foreign IBANs) and of the treasury transfers (companies of the group).</summary>
        private static readonly string[][] m_arrForeignPayees =
        {
            new[] { "INTL1", "Lieferant GmbH", "DE89370400440532013000", "1", "COBADEFFXXX", "DE" }, new[] { "INTL2", "Supplier Ltd", "GB29NWBK60161331926819", "1", "NWBKGB2LXXX", "GB" }
        };
        private static readonly string[][] m_arrTreasuryPayees =
        {
            new[] { "TRS1", "Debtor Treasury", "FR7630003000701234567890185", "1", "SOGEFRPPXXX", "FR" }, new[] { "TRS2", "Debtor Services", "FR7610107001011234567890129", "1", "BREDFRPPXXX", "FR" }
        };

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
        /// A bulk payment job posted by PayPostTrn (two transfers debiting ORIGIN1's account, to an IBAN and to a local
        /// account) is taken by the
        /// payment task I, which converts its JSON flow through the format engine and imports the transactions and
        /// their payees, then by the task II: enrichment (the import template), check, remittance and generation of
        /// the payment file (DTSPAYGENFILE), the job at 20; PayJsonFlowOri gives the flow back, PayJobList lists the
        /// job with its file.
        /// </summary>
        [Fact]
        public void PayPostTrn_GeneratesThePaymentFile()
        {
            string l_strJob = m_oHost.GeneratedJob;
            Assert.Equal("20|2", Convert.ToString(m_oHost.Sql("SELECT CONCAT(JOBSTATUS, '|', NBRTRN) FROM DTSPAYJOB WHERE IDJOB = ?", l_strJob)));
            Assert.Equal("PAYREF1|2|8|1250.500|EUR|2026-12-15|Debtor SA|BNPAFRPPXXX|300040000312345678901|SUPP1|30006000011234567890189|Supplier payments;" +
                         "PAYREF2|2|8|300.000|EUR|2026-12-15|Debtor SA|BNPAFRPPXXX|300040000312345678901|SUPP2|30002005500000157845Z02|Supplier payments",
                         Convert.ToString(m_oHost.Sql("SELECT GROUP_CONCAT(CONCAT_WS('|', V.REFERENCE, V.VIR_TYPE, V.STATUS, V.AMOUNT, V.CURRENCY_AMOUNT, TO_CHAR(V.OP_DATE, 'YYYY-MM-DD'), V.DONORDRE, V.BANKEMET, V.ACCT_FROM, V.PAYE, V.ACCT_TO, V.TEXTELIBRE) ORDER BY V.REFERENCE SEPARATOR ';') " +
                                                      "FROM DTSPAYVIR V, DTSPAYBATCH T, DTSPAYORIFILE F WHERE T.IDBATCH = V.IDBATCH AND F.IDFILE = T.IDFILE AND F.IDJOB = ?", l_strJob)));

            Assert.Equal(PayJobHost.PaymentRequest("PAYREF1", "1250.50", "PAYREF2"), PayJobHost.GUnzipBase64((string)m_oHost.Pay("payjsonflowori", new { payidjob = l_strJob })["jsonori"]));
            Dictionary<string, object> l_dicJob = m_List(m_oHost.Pay("payjoblist", new { filter = new { } }), "payjoblist").Single(j => (string)j["idjob"] == l_strJob);
            Assert.Equal(20, l_dicJob["status"]);
            Assert.Equal(Convert.ToInt32(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob)), l_dicJob["idfic"]);
        }

        /// <summary>
        /// PayFileGen gives the generated payment file of the job in the CFONB 160 format of its profile VIR_160: the
        /// sender record of its remittance (date, ordering party, remittance, debited account), its two transfers (payee,
        /// credited account, amount, free text) and their total.
        /// </summary>
        [Fact]
        public void PayFileGen_GivesTheGeneratedFile()
        {
            string l_strFile = Convert.ToString(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", m_oHost.GeneratedJob));
            string l_strRm = Convert.ToString(m_oHost.Sql("SELECT IDREMISE FROM DTSPAYVIR WHERE REFERENCE = 'PAYREF1'"));
            Dictionary<string, object> l_dicFile = m_oHost.Pay("payfilegen", new { payidfile = l_strFile });
            Assert.Equal("0302" + new string(' ', 21) + "15126Debtor SA" + new string(' ', 15) + l_strRm.PadRight(7) + new string(' ', 19) + "E     0000312345678901" + new string(' ', 47) + "30004      \r\n" +
                         "0602" + new string(' ', 14) + "PAYREF1     Supplier One SARL" + new string(' ', 33) + "00001123456789010000000000125050Supplier payments" + new string(' ', 14) + "30006" + new string(' ', 12) + "\r\n" +
                         "0602" + new string(' ', 14) + "PAYREF2     Supplier Two SA" + new string(' ', 35) + "005500000157845Z0000000000030000Supplier payments" + new string(' ', 14) + "30002" + new string(' ', 12) + "\r\n" +
                         "0802" + new string(' ', 98) + "0000000000155050" + new string(' ', 42) + "\r\n", PayJobHost.GUnzipBase64((string)l_dicFile["paygenfile"]));
        }

        /// <summary>FollowBatch of the finished job: its generated file, its remittance and its transfers generated.</summary>
        [Fact]
        public void FollowBatch_OfTheFinishedJob()
        {
            string l_strJob = m_oHost.GeneratedJob;
            string l_strFile = Convert.ToString(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob));
            Dictionary<string, object> l_dicFollow = m_oHost.FollowBatch(l_strJob);
            Assert.Equal("FileGenerated", m_List(l_dicFollow, "file_list").Single(f => (string)f["idfic"] == l_strFile)["statusfic"]);
            Assert.Equal("RmGenerated", m_List(l_dicFollow, "remittance_list").Single()["statusrm"]);
            Assert.Equal(new[] { "PAYREF1|TrnGenerated", "PAYREF2|TrnGenerated" }, m_List(l_dicFollow, "trn_list").Select(t => t["reftrn"] + "|" + t["statustrn"]).OrderBy(t => t).ToArray());
        }

        /// <summary>
        /// CheckTrnRef finds a generated transfer by its reference, with its job, debited and credited IBANs (agency
        /// country, IBAN key, account; the payee's from the transfer's own payee row), amount and date, and reports an
        /// unknown reference as not found.
        /// </summary>
        [Fact]
        public void CheckTrnRef_KnownAndUnknownReference()
        {
            string l_strJob = m_oHost.GeneratedJob;
            List<Dictionary<string, object>> l_lstRefs = m_List(m_oHost.Pay("checktrnref", new { origin = "ORIGIN1", TransactionReferenceList = new[] { new { TransactionReference = "PAYREF1" }, new { TransactionReference = "NOSUCHREF" } } }), "TransactionReferenceList").ToList();
            Dictionary<string, object> l_dicTrn = m_List(l_lstRefs[0], "TransactionList").Single();
            Assert.Equal(true, l_lstRefs[0]["TransactionFound"]);
            Assert.Equal(l_strJob + "|SUPP|FR300040000312345678901|FR7630006000011234567890189|1250.500|EUR|15122026", string.Join("|", l_dicTrn["IdJob"], l_dicTrn["TransactionType"], l_dicTrn["DebtorAcctId"], l_dicTrn["CreditorAcctId"],
                         Convert.ToDecimal(l_dicTrn["TransactionAmount"]).ToString(System.Globalization.CultureInfo.InvariantCulture), l_dicTrn["TransactionTransfertCurrency"], l_dicTrn["TransactionExecutionDate"]));
            Assert.Equal("NOSUCHREF", l_lstRefs[1]["TransactionReference"]);
            Assert.Equal(false, l_lstRefs[1]["TransactionFound"]);
        }

        /// <summary>
        /// A second request to the same payees (known payees: the strict payee mode is read) is generated; its
        /// transfer of empty amount is rejected by the check (IDS_MONTANT_DE_) and reported by FollowBatch.
        /// </summary>
        [Fact]
        public void SecondRequest_ToTheSamePayees_RejectsTheEmptyAmount()
        {
            Assert.NotEmpty(m_oHost.GeneratedJob);
            string l_strJob = m_oHost.PostPayments(PayJobHost.PaymentRequest("PAYREF3", "", "PAYREF4"), 2);
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSPAYGENFILE WHERE IDFIC > 0 AND IDJOB = ?", l_strJob));
            Assert.Equal("PAYREF4|8", m_oHost.WaitFor("PAYREF4|8", "SELECT CONCAT(REFERENCE, '|', STATUS) FROM DTSPAYVIR WHERE REFERENCE IN ('PAYREF3', 'PAYREF4')"));
            Dictionary<string, object> l_dicFollow = m_oHost.FollowBatch(l_strJob);
            Assert.Equal("TrnControlError", m_List(l_dicFollow, "trn_list").Single(t => (string)t["reftrn"] == "PAYREF3")["statustrn"]);
            Assert.Equal("{IDS_MONTANT_DE_}{}", Convert.ToString(m_oHost.Sql("SELECT X.VIRTMPERROR FROM DTSPAYIMPXML X, DTSPAYVIR_TMP V WHERE X.IDTRSVIR = V.IDTRSVIR AND V.REFERENCE = 'PAYREF3'")));
        }

        /// <summary>
        /// A job of empty amounts only reaches no remittance: its "NO DATA" file row (50009, the binary data given as a
        /// string) is written, FollowBatch shows its state and PayJobList the job with that row.
        /// </summary>
        [Fact]
        public void EmptyAmountsJob_ShowsItsNoDataFileRow()
        {
            string l_strJob = m_oHost.PostPayments(PayJobHost.PaymentRequest("PAYREF5", "", "PAYREF6", ""), 2);
            Assert.Equal("50009", m_oHost.WaitFor("50009", "SELECT MAX(FILESTATUS) FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob));
            Dictionary<string, object> l_dicFollow = m_oHost.FollowBatch(l_strJob);
            Assert.Equal("No domestic transfer pending process found in the database.", m_List(l_dicFollow, "file_list").Single()["exiterr"]);
            Dictionary<string, object> l_dicJob = m_List(m_oHost.Pay("payjoblist", new { filter = new { } }), "payjoblist").Single(j => (string)j["idjob"] == l_strJob);
            Assert.Equal(50009, l_dicJob["status"]);
            Assert.Equal(Convert.ToInt32(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob)), l_dicJob["idfic"]);
        }

        /// <summary>
        /// FrpSessionConnInfo drops the generated payment file in the folder of the workflow of its session and
        /// connection; the AF worker stores it, reads its two transfers (CFONB 160) and controls it by the workflow's
        /// procedure, then carries it on (17).
        /// </summary>
        [Fact]
        public void FrpSessionConnInfo_HandsThePaymentFileToAntiFraud()
        {
            string l_strJob = m_oHost.GeneratedJob;
            string l_strWorkflow = (string)m_oHost.Pay("workflowcreate", new
            {
                product = "ORIGIN1", description = "WF FRP", sens = "0", format = "VIR_160", folder = @"\AFFRP", ctrlaf = "1", cancelfileafteraf = "0", cleanfileafteraf = "0",
                donmod = "0", suite = "2", suitesession = "SES1", suiteconnexion = "CON1", suitefolder = ""
            })["elmntid"];
            m_oHost.Pay("ctrlproccreate", new { product = "ORIGIN1", description = "BLACK LIST FRP", workflow = l_strWorkflow, continueafter = "0", ctrlpoints = new[] { new { type = "2", data = new object[0] } } });
            Directory.CreateDirectory(Path.Combine(m_oHost.Run, "afbkfiles", "WG1", "AFFRP", "VIR_160"));
            string l_strFile = (string)m_oHost.Pay("payfilegen", new { payidfile = Convert.ToString(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob)) })["paygenfile"];

            Dictionary<string, object> l_dicRep = m_oHost.Pay("frpsessionconninfo", new { codetrn = "NOT_USED", issuingagentbic = "NOT_USED", parties = "[SES1][CON1]", payidjob = l_strJob, filedata = l_strFile, federatewkgrp = "WG1", send = "AF" });
            Assert.Equal("SES1|CON1", l_dicRep["sessioncode"] + "|" + l_dicRep["connectioncode"]);
            Assert.Equal("17", m_oHost.WaitFor("17", "SELECT STATUS FROM DTSAFBANKFILE WHERE EXTREFPOST = ?", l_strJob));
            string l_strFileId = Convert.ToString(m_oHost.Sql("SELECT FILE_ID FROM DTSAFBANKFILE WHERE EXTREFPOST = ?", l_strJob)).Trim();
            Assert.Equal("PAYREF1:1250.500000|PAYREF2:300.000000", Convert.ToString(m_oHost.Sql("SELECT GROUP_CONCAT(CONCAT(CTL_REF_TRANS, ':', CTL_MONTANT) ORDER BY POSITION SEPARATOR '|') FROM DTSAFBANKFILECP WHERE FILE_ID = ?", l_strFileId)));
            Assert.Equal("1|2", Convert.ToString(m_oHost.Sql("SELECT CONCAT(CTRLAF, '|', STATUS) FROM DTSAFPROC_EXEC WHERE IDPROC IS NOT NULL AND FILE_ID = ?", l_strFileId)));
        }

        /// <summary>
        /// SxaCodetrnIssuingagentbic reads the communication product's payments of the job's transfers (data link NEXT):
        /// their transaction code and issuing agent's BIC for the bank's BIC, none for another bank (41).
        /// </summary>
        [Fact]
        public void SxaCodetrnIssuingagentbic_CodeAndBicOfTheJob()
        {
            string l_strJob = m_oHost.GeneratedJob;
            m_oHost.Sql("INSERT INTO CS_TRNTP (TRNTP_ID, CODE) VALUES (1, 'PAYSUPP')");
            m_oHost.Sql("INSERT INTO CS_BLTF_SETUP (BLTF_SETUP_ID, ISSUINGAGENTBIC) VALUES (1, 'BNPAFRPPXXX')");
            m_oHost.Sql("INSERT INTO CS_BNKBATCH (BNKBATCH_ID, IDSERVICEJOB) VALUES (1, ?)", l_strJob);
            m_oHost.Sql("INSERT INTO CS_PAYTBASE (GNRLTRNNUMBER, BNKBATCH_ID, TRNTP_ID_GNRLTYPE, BLTF_SETUP_ID) VALUES ('PAYREF1', 1, 1, 1), ('PAYREF2', 1, 1, 1)");

            Dictionary<string, object> l_dicRep = m_oHost.Pay("sxacodetrnissuingagentbic", new { payidjob = l_strJob, bicbank = "BNPAFRPP", profilpay = "VIR_160" });
            Assert.Equal("PAYSUPP|BNPAFRPPXXX", l_dicRep["codetrn"] + "|" + l_dicRep["issuingagentbic"]);
            TestHttp.Reply l_oReply = TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/sxacodetrnissuingagentbic", new JavaScriptSerializer().Serialize(new { payidjob = l_strJob, bicbank = "AGRIFRPP", profilpay = "VIR_160" }), "application/json", m_oHost.Session);
            Assert.Equal(41, TestHttp.Error(l_oReply.Json));
        }

        /// <summary>
        /// Two international supplier transfers (SUPP to foreign IBANs, the international series) and two treasury
        /// transfers (TREA) posted by PayPostTrn reach their payment file through their category and profile;
        /// PayFileGen gives the file, FollowBatch the file, remittance and transfers generated.
        /// </summary>
        [Theory]
        [InlineData("SUPP", "INT", "H;BNPAFRPPXXX;ORIGIN1;INT;2;1550.50|T;INT1;300040000312345678901;INTL1;370400440532013000;1250.50;EUR;2026-12-15|T;INT2;300040000312345678901;INTL2;NWBK60161331926819;300.00;EUR;2026-12-15|")]
        [InlineData("TREA", "TRS", "H;BNPAFRPPXXX;ORIGIN1;TRS;2;1550.50|T;TRS1;300040000312345678901;Debtor Treasury;30003000701234567890185;1250.50;EUR;2026-12-15|T;TRS2;300040000312345678901;Debtor Services;10107001011234567890129;300.00;EUR;2026-12-15|")]
        public void PayPostTrn_InternationalAndTreasury_GenerateTheirFile(string p_strType, string p_strRef, string p_strFile)
        {
            string l_strJob = m_oHost.PostPayments(PayJobHost.PaymentRequest(p_strRef + "1", "1250.50", p_strRef + "2", "300", p_strType, p_strType == "TREA" ? m_arrTreasuryPayees : m_arrForeignPayees), 2);
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSPAYGENFILE WHERE IDFIC > 0 AND IDJOB = ?", l_strJob));
            string l_strFile = Convert.ToString(m_oHost.Sql("SELECT IDFIC FROM DTSPAYGENFILE WHERE IDJOB = ?", l_strJob));
            Assert.Equal(p_strFile.Replace("|", "\r\n"), PayJobHost.GUnzipBase64((string)m_oHost.Pay("payfilegen", new { payidfile = l_strFile })["paygenfile"]));

            Dictionary<string, object> l_dicFollow = m_oHost.FollowBatch(l_strJob);
            Assert.Equal("FileGenerated", m_List(l_dicFollow, "file_list").Single()["statusfic"]);
            Assert.Equal("RmGenerated", m_List(l_dicFollow, "remittance_list").Single()["statusrm"]);
            Assert.Equal(new[] { p_strRef + "1|TrnGenerated", p_strRef + "2|TrnGenerated" }, m_List(l_dicFollow, "trn_list").Select(t => t["reftrn"] + "|" + t["statustrn"]).OrderBy(t => t).ToArray());
        }

        /// <summary>
        /// The check of each type rejects its mistake while the sibling transfer is generated: an international
        /// transfer whose reference is longer than its profile allows, a treasury transfer to a foreign account under
        /// a domestic treasury profile; FollowBatch reports the rejected transfer.
        /// </summary>
        [Theory]
        [InlineData("SUPP", "INTERNATIONAL-REF", "INT4", "{IDS_LONGUEUR_RE}{16}")]
        [InlineData("TREA", "TRS3", "TRS4", "{IDS_PAY_CARACTERE_DOMESTIQUE_NON_RESPECTE}{}")]
        public void PayPostTrn_InternationalAndTreasury_CheckRejectsTheMistake(string p_strType, string p_strBadRef, string p_strRef, string p_strError)
        {
            string[][] l_aPayees = p_strType == "TREA" ? new[] { m_arrForeignPayees[0], m_arrTreasuryPayees[1] } : m_arrForeignPayees;
            string l_strJob = m_oHost.PostPayments(PayJobHost.PaymentRequest(p_strBadRef, "1250.50", p_strRef, "300", p_strType, l_aPayees), 2);
            Assert.Equal("1", m_oHost.WaitFor("1", "SELECT COUNT(*) FROM DTSPAYGENFILE WHERE IDFIC > 0 AND IDJOB = ?", l_strJob));
            Assert.Equal(p_strRef + "|8", m_oHost.WaitFor(p_strRef + "|8", "SELECT CONCAT(REFERENCE, '|', STATUS) FROM DTSPAYVIR WHERE REFERENCE IN (?, ?)", p_strBadRef, p_strRef));
            Assert.Equal(p_strError, Convert.ToString(m_oHost.Sql("SELECT X.VIRTMPERROR FROM DTSPAYIMPXML X, DTSPAYVIR_TMP V WHERE X.IDTRSVIR = V.IDTRSVIR AND V.REFERENCE = ?", p_strBadRef)));
            Dictionary<string, object> l_dicFollow = m_oHost.FollowBatch(l_strJob);
            Assert.Equal("TrnControlError", m_List(l_dicFollow, "trn_list").Single(t => (string)t["reftrn"] == p_strBadRef)["statustrn"]);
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
        /// A control procedure update that fails on its second control point (sent without its data) leaves the
        /// procedure's control points as they were.
        /// </summary>
        [Fact]
        public void CtrlprocUpdate_ThatFails_KeepsTheControlPoints()
        {
            string l_strWorkflow = m_oHost.Workflow("WF PROC UPD", "WFPROCUPD", true, true);
            string l_strId = (string)m_oHost.Pay("ctrlproccreate", new
            {
                product = "ORIGIN1", description = "PROC UPD", workflow = l_strWorkflow, continueafter = "0",
                ctrlpoints = new[] { new { type = "2", data = new object[0] } }
            })["elmntid"];

            TestHttp.Reply l_oReply = TestHttp.Send("POST", m_oHost.Url + "/DTSPAY/ctrlprocupdate", new JavaScriptSerializer().Serialize(new { elmntid = l_strId, ctrlpoints = new object[] { new { type = "1", data = new object[0] }, new { type = "2" } } }), "application/json", m_oHost.Session);
            Assert.Equal(40, TestHttp.Error(l_oReply.Json));
            Assert.Equal("2", Convert.ToString(m_oHost.Sql("SELECT GROUP_CONCAT(TASKTYPE ORDER BY TASKPOS) FROM DTSPAYPROC_TASK WHERE IDPROC = ?", l_strId)));
        }

        /// <summary>
        /// A bank file of a workflow without anti-fraud control is stored, available (11) and its result made
        /// available (17) without procedure; file tracking gives its status history, the download its content.
        /// </summary>
        [Fact]
        public void BankFileWithoutControl_IsAvailableAndTracked()
        {
            m_oHost.Workflow("WF FREE", "AFFREE", false, false);
            string l_strContent = PayJobHost.Cfonb160(new[] { "FREF1", "Supplier", "111110000112345678901", "1500", "" });
            string l_strFileId = m_oHost.DropBankFile("AFFREE", "[FREE1]free.txt", l_strContent);

            Assert.Equal("17", m_oHost.WaitFor("17", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            Assert.Equal("1", Convert.ToString(m_oHost.Sql("SELECT COUNT(*) FROM DTSAFPROC_EXEC WHERE IDPROC IS NULL AND CTRLAF = 0 AND FILE_ID = ?", l_strFileId)));

            Dictionary<string, object> l_dicTracking = m_oHost.Pay("payfiletracking", new { fileid = l_strFileId, origin = "ORIGIN1" });
            List<string> l_lstStatus = m_List(l_dicTracking, "statuslist").Select(s => (string)s["status"]).ToList();
            Assert.Equal("17", l_lstStatus[0]);
            Assert.Contains("11", l_lstStatus);
            Assert.Contains("10", l_lstStatus);

            string l_strFile = (string)m_oHost.Pay("payfiledownload", new { fileid = l_strFileId, origin = "ORIGIN1" })["file"];
            Assert.Equal(l_strContent, PayJobHost.GUnzipBase64(l_strFile));
        }

        /// <summary>
        /// A CFONB 160 bank file of three transfers, one to the payee of ORIGIN1's black list, dropped in the folder of
        /// a workflow with control: its transactions are read, its procedure flags that payee (payment task III, 18
        /// then 20, followed by CtrlprocMonitoring and the file tracking) and the file, awaiting the users, is notified
        /// in the anti-fraud event log.
        /// </summary>
        [Fact]
        public void ControlProcedure_FlagsTheBlackListedPayeeAndNotifies()
        {
            string l_strWorkflow = m_oHost.Workflow("WF PROC BL", "AFPROC", true, false);
            m_oHost.Pay("ctrlproccreate", new { product = "ORIGIN1", description = "BLACK LIST", workflow = l_strWorkflow, continueafter = "0", ctrlpoints = new[] { new { type = "2", data = new object[0] } } });
            string l_strFileId = m_oHost.DropBankFile("AFPROC", "[PROC1]transfers.txt", PayJobHost.Cfonb160(m_arrTransfers));

            Assert.Equal("20", m_oHost.WaitFor("20", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            Assert.Equal("REF1:1:201|REF2:0:|REF3:0:", Convert.ToString(m_oHost.Sql("SELECT GROUP_CONCAT(CONCAT(CTL_REF_TRANS, ':', AFANOID, ':', AFANODESC) ORDER BY POSITION SEPARATOR '|') FROM DTSAFBANKFILECP WHERE FILE_ID = ?", l_strFileId)));
            Assert.Contains(m_List(m_oHost.Pay("ctrlprocmonitoring", new { sortedColumn = "IDFILE", filter = new { } }), "ctrlprocs"), p => (string)p["idfile"] == l_strFileId && (string)p["status"] == "2");
            Dictionary<string, object> l_dicAno = m_List(m_oHost.Pay("payfiletracking", new { fileid = l_strFileId, origin = "ORIGIN1" }), "statuslist").Single(s => (string)s["status"] == "ANO2");
            Assert.Equal("201", m_List(l_dicAno, "anolist").Single()["anomaly"]);
            Assert.True(SpinWait.SpinUntil(() => Directory.GetFiles(Path.Combine(m_oHost.Run, "eventlog", "XRTSolutionServices"), "*.log")
                                                              .Any(f => File.ReadAllText(f).Contains("bank file [" + l_strFileId + "] status [20] anomalies [1]")), 20000));
        }

        /// <summary>CtrlprocMonitoring without a sort column takes its default, the file id.</summary>
        [Fact]
        public void CtrlprocMonitoring_WithoutASortColumn_IsAnswered()
        {
            Assert.NotNull(m_oHost.Pay("ctrlprocmonitoring", new { filter = new { } })["ctrlprocs"]);
        }

        /// <summary>
        /// The same bank file in a workflow that cleans the files after the control: the transfers without anomaly go
        /// on in a link file (DelRejet of the format engine), written to the workflow's outbound folder, and the
        /// transfer to the black-listed payee stays in the file (12).
        /// </summary>
        [Fact]
        public void CleaningWorkflow_CarriesOnTheTransfersWithoutAnomaly()
        {
            string l_strWorkflow = (string)m_oHost.Pay("workflowcreate", new
            {
                product = "ORIGIN1", description = "WF CLEAN", sens = "0", format = "VIR_160", folder = @"\AFCLEAN", ctrlaf = "1", cancelfileafteraf = "0", cleanfileafteraf = "1",
                donmod = "0", suite = "1", suitesession = "", suiteconnexion = "", suitefolder = "OUT"
            })["elmntid"];
            m_oHost.Pay("ctrlproccreate", new { product = "ORIGIN1", description = "BLACK LIST CLEAN", workflow = l_strWorkflow, continueafter = "0", ctrlpoints = new[] { new { type = "2", data = new object[0] } } });
            string l_strFileId = m_oHost.DropBankFile("AFCLEAN", "[CLEAN1]transfers.txt", PayJobHost.Cfonb160(m_arrTransfers));

            Assert.Equal("12", m_oHost.WaitFor("12", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            string l_strLinkId = Convert.ToString(m_oHost.Sql("SELECT FILE_ID FROM DTSAFBANKFILE WHERE FILE_ID_CHILDOF = ?", l_strFileId)).Trim();
            Assert.Equal("104", m_oHost.WaitFor("104", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strLinkId));
            string[] l_arrLink = File.ReadAllLines(Path.Combine(m_oHost.Run, "afbkfiles", "WG1", "AFCLEAN", "VIR_160", "OUT", l_strLinkId + "_banklinkfile.out"));
            Assert.Equal(new[] { "03", "06REF2", "06REF3", "08" }, l_arrLink.Select(l => l.Substring(0, 2) + (l.StartsWith("06") ? l.Substring(18, 12).Trim() : "")).ToArray());
            Assert.EndsWith("0000000000033225" + new string(' ', 42), l_arrLink[3]);
        }

        /// <summary>
        /// A rule control asked by PayPostTrnToCtrl on a bank file stored without control flags the payee of the
        /// entity's black list among the transactions read from the file: the job is followed (FollowTrnCrtl,
        /// PaySecJobList), the anomaly shows in the transactions of the file (PayManageFileParentDataList), the file is
        /// printed (PayManageFileEdition) and its workflow ended (PayManageFileEndWorkFlow: results available, 17).
        /// </summary>
        [Fact]
        public void RuleControl_FlagsTheBlackListedPayee()
        {
            m_oHost.Workflow("WF CTRL", "AFCTRL", false, true);
            string l_strFileId = m_oHost.DropBankFile("AFCTRL", "[CTRL1]transfers.txt", PayJobHost.Cfonb160(m_arrTransfers));
            Assert.Equal("11", m_oHost.WaitFor("11", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));

            string l_strJob = (string)m_oHost.Pay("payposttrntoctrl", new { fileid = l_strFileId, origin = "ORIGIN1", mode = "0", format = "CFONB", rule = "2" })["idjob"];
            Assert.Equal("2", m_oHost.WaitFor("2", "SELECT JOBSTATUS FROM DTSAFJOB WHERE IDJOB = ?", l_strJob));
            Assert.Equal("1|201", Convert.ToString(m_oHost.Sql("SELECT CONCAT(AFANOID, '|', AFANODESC) FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 1", l_strFileId)));
            Assert.Equal("0", Convert.ToString(m_oHost.Sql("SELECT AFANOID FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 2", l_strFileId)));

            Assert.Equal(l_strJob, m_oHost.Pay("followtrncrtl", new { idjob = l_strJob, origin = "ORIGIN1" })["idjob"]);
            Dictionary<string, object> l_dicSecJob = m_List(m_oHost.Pay("paysecjoblist", new { }), "paysecjoblist").Single(j => (string)j["idjob"] == l_strJob);
            Assert.Equal(2, l_dicSecJob["status"]);
            Assert.Equal("SAGE", l_dicSecJob["provider"]);

            List<Dictionary<string, object>> l_lstTrn = m_List(m_oHost.Pay("paymanagefileparentdatalist/" + l_strFileId, new { sortedColumn = "REF" }), "parentdatalist").ToList();
            Assert.Equal(3, l_lstTrn.Count);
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
            string l_strFileId = m_oHost.DropBankFile("AFMOD", "[MOD1]transfers.txt", PayJobHost.Cfonb160(new[] { "MREF1", "Supplier 1", "300060000112345678901", "1000", "E1" },
                new[] { "MREF2", "Supplier 2", "111110000112345678901", "3000", "E1" }));
            Assert.Equal("11", m_oHost.WaitFor("11", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));
            string l_strCp = "SELECT CONCAT(CTL_URGENT, '|', TO_CHAR(CTL_EXEC_DATE, 'YYYYMMDD'), '|', MOTIF_ECO, '|', FEES_IMPUTATION) FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 1";
            string l_strRead = "0|" + DateTime.Today.ToString("yyyyMMdd") + "|E1|";
            Assert.Equal(l_strRead, Convert.ToString(m_oHost.Sql(l_strCp, l_strFileId)));

            m_oHost.Pay("paymanagefilemodifdata", new { fileid = l_strFileId, pos = "1", hpnum = "1", dataurgt = "1", datadateexec = "2026-12-20", dataecomotif = "E2", datafees = "PAYEE" });
            Assert.Equal("1|20261220|E2|PAYEE", Convert.ToString(m_oHost.Sql(l_strCp, l_strFileId)));
            m_oHost.Pay("paymanagefilereinitdata", new { fileid = l_strFileId, pos = "1", hpnum = "1" });
            Assert.Equal(l_strRead, Convert.ToString(m_oHost.Sql(l_strCp, l_strFileId)));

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

        /// <summary>PayManageFileModifData of the urgency alone changes it and leaves the other data of the transaction.</summary>
        [Fact]
        public void ManageFile_ModifyTheUrgencyAlone()
        {
            m_oHost.Workflow("WF URGENT", "AFURG", false, true);
            string l_strFileId = m_oHost.DropBankFile("AFURG", "[URG1]transfers.txt", PayJobHost.Cfonb160(new[] { "UREF1", "Supplier 1", "300060000112345678901", "1000", "E1" }));
            Assert.Equal("11", m_oHost.WaitFor("11", "SELECT STATUS FROM DTSAFBANKFILE WHERE FILE_ID = ?", l_strFileId));

            m_oHost.Pay("paymanagefilemodifdata", new { fileid = l_strFileId, pos = "1", hpnum = "1", dataurgt = "1" });
            Assert.Equal("1|E1", Convert.ToString(m_oHost.Sql("SELECT CONCAT(CTL_URGENT, '|', MOTIF_ECO) FROM DTSAFBANKFILECP WHERE FILE_ID = ? AND POSITION = 1", l_strFileId)));
        }

        /// <summary>PayManageFileChildList of a message without paging takes the default page size and number.</summary>
        [Fact]
        public void ManageFileChildList_WithoutPaging()
        {
            Dictionary<string, object> l_dicRep = m_oHost.Pay("paymanagefilechildlist/0", new { sortedColumn = "id", sortOrder = "DESC", filter = new { } });
            Assert.Empty((ArrayList)l_dicRep["childlist"]);
        }

        /// <summary>The banks of the bank-API profile (BankApiList), with their security settings.</summary>
        [Fact]
        public void BankApiList_GivesTheBanksOfTheProfile()
        {
            List<Dictionary<string, object>> l_lstBanks = m_List(m_oHost.Pay("bankapilist", new { }), "bankapilist").ToList();
            Assert.Equal(new[] { "BBVAES", "NATIXIS" }, l_lstBanks.Select(b => (string)b["code"]).ToArray());
            Assert.Contains("\"resource\":\"/bbvaes/token\"", Encoding.UTF8.GetString(Convert.FromBase64String((string)l_lstBanks[0]["secu"])));
        }

        /// <summary>
        /// An instant payment through the BBVA ES API: the bank's sign-in comes back through InitBankApiToken (302 to
        /// the payment widget with its code); PayPostUnitInst gets the bank's OTP challenge; ManageBankApiOtp sends the
        /// user to the bank's OTP page (302) and takes the bank's answer back to the widget (302); PayValidUnitInst
        /// then creates the transfer.
        /// </summary>
        [Fact]
        public void InstantPayment_Bbvaes()
        {
            TestHttp.Reply l_oReply = TestHttp.Send("GET", m_oHost.Url + "/DTSPAY/initbankapitoken/bbvaes?code=BBVAAUTH2", null, null);
            Assert.Equal(302, l_oReply.Status);
            Assert.Equal(m_oHost.Url + "/WIDGETS/PAYINSTANT/#/?code=BBVAAUTH2&bank=BBVAES", l_oReply.Headers["Location"]);

            string l_strTrn = m_Trn("ES9121000418450200051332", "ES7620770024003102575766");
            string l_strOtp = (string)m_oHost.Pay("paypostunitinst", new { bank = "BBVAES", code = "BBVAAUTH2", trn = l_strTrn, redirecturladdon = "NO" })["data"];
            l_oReply = TestHttp.Send("GET", m_oHost.Url + "/DTSPAY/managebankapiotp/bbvaes?data=" + Uri.EscapeDataString(l_strOtp), null, null);
            Assert.Equal(302, l_oReply.Status);
            string l_strBank = "http://127.0.0.1:" + (m_oHost.Port + 1) + "/bbvaes/otp";
            Assert.StartsWith(l_strBank + "?ticket=", l_oReply.Headers["Location"]);

            // The user gives the OTP on the bank's page, which sends him back to the DTS server
            string l_strTicket = Regex.Match(l_oReply.Headers["Location"], "ticket=(\\w+)").Groups[1].Value;
            l_oReply = TestHttp.Send("POST", l_strBank, "ticket=" + l_strTicket + "&otp=123456&back_url=" + Uri.EscapeDataString(m_oHost.Url + "/DTSPAY/managebankapiotp/bbvaes"), "application/x-www-form-urlencoded");
            l_oReply = TestHttp.Send("GET", l_oReply.Headers["Location"], null, null);
            Assert.Equal(302, l_oReply.Status);
            Assert.Equal(m_oHost.Url + "/WIDGETS/PAYINSTANT/#/?result=OK&ticket=" + l_strTicket + "&bank=BBVAES", l_oReply.Headers["Location"]);

            Dictionary<string, object> l_dicResult = (Dictionary<string, object>)m_oHost.Pay("payvalidunitinst", new { bank = "BBVAES", auth = l_strOtp, trn = l_strTrn })["result"];
            Assert.Equal(true, l_dicResult["created"]);
            Assert.Equal("Transfer created", l_dicResult["desc"]);
        }

        /// <summary>A Natixis callback of ManageBankApiOtp sends the user back to the payment widget (302).</summary>
        [Fact]
        public void ManageBankApiOtp_NatixisGoesBackToTheWidget()
        {
            TestHttp.Reply l_oReply = TestHttp.Send("GET", m_oHost.Url + "/DTSPAY/managebankapiotp/natixis", null, null);
            Assert.Equal(302, l_oReply.Status);
            Assert.Equal(m_oHost.Url + "/WIDGETS/PAYINSTANT", l_oReply.Headers["Location"]);
        }

        /// <summary>
        /// Instant payments through the Natixis API: InitBankApiToken takes a token of the bank and sends it to the
        /// payment widget (302); PayPostUnitInst posts the signed pain.001 and PayValidUnitInst reads its status,
        /// accepted; the next payments of the server, one from an account that is not the client's, are rejected.
        /// </summary>
        [Fact]
        public void InstantPayment_Natixis()
        {
            TestHttp.Reply l_oReply = TestHttp.Send("GET", m_oHost.Url + "/DTSPAY/initbankapitoken/natixis", null, null);
            Assert.Equal(302, l_oReply.Status);
            Match l_oCode = Regex.Match(l_oReply.Headers["Location"], "^" + Regex.Escape(m_oHost.Url + "/WIDGETS/PAYINSTANT/#/") + ".*&code=([^&]+)&bank=NATIXIS$");
            Assert.True(l_oCode.Success, l_oReply.Headers["Location"]);

            string l_strTrn = m_Trn("FR7630007000111234567890144", "FR7630006000011234567890189");
            string l_strInit = (string)m_oHost.Pay("paypostunitinst", new { bank = "NATIXIS", code = Uri.UnescapeDataString(l_oCode.Groups[1].Value), trn = l_strTrn, redirecturladdon = "NO" })["data"];
            Dictionary<string, object> l_dicResult = (Dictionary<string, object>)m_oHost.Pay("payvalidunitinst", new { bank = "NATIXIS", auth = l_strInit, trn = l_strTrn })["result"];
            Assert.Equal(true, l_dicResult["created"]);
            Assert.NotEqual("", l_dicResult["opeid"]);

            for (int i = 0; i < 2; i++)
            {
                l_strTrn = m_Trn("FR7610107001011234567890129", "FR7630006000011234567890189");
                l_strInit = (string)m_oHost.Pay("paypostunitinst", new { bank = "NATIXIS", code = Uri.UnescapeDataString(l_oCode.Groups[1].Value), trn = l_strTrn, redirecturladdon = "NO" })["data"];
                l_dicResult = (Dictionary<string, object>)m_oHost.Pay("payvalidunitinst", new { bank = "NATIXIS", auth = l_strInit, trn = l_strTrn })["result"];
                Assert.Equal(false, l_dicResult["created"]);
                Assert.Equal("AC01 - Debtor account unknown", l_dicResult["desc"]);
            }
        }

        /// <summary>An instant transfer of 125.50 EUR between two accounts, to a payee of an accented name, as the payment widget sends it (base64 JSON).</summary>
        private static string m_Trn(string p_strDebtorAcct, string p_strCreditorAcct)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(new JavaScriptSerializer().Serialize(new
            {
                transaction = new
                {
                    DebtorName = "Debtor SA", DebtorAddressLine1 = "1 rue A", DebtorAddressLine2 = "Paris", DebtorCountryCode = "FR", DebtorAcctId = p_strDebtorAcct, DebtorAgentBIC = "BANKFRPPXXX",
                    CreditorName = "Société Hélène", CreditorAddressLine1 = "2 rue B", CreditorAddressLine2 = "Lyon", CreditorCountryCode = "FR", CreditorAcctId = p_strCreditorAcct,
                    CreditorAgtBIC = "AGRIFRPPXXX", TransactionReference = "INST1", TransactionAmount = 125.50m, TransactionTransfertCurrency = "EUR", TransactionReason = "Invoice 1"
                }
            })));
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

using System;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using System.Xml.XPath;
using Sage.fcs.client.Public;

namespace Sage.fcs.apifmt
{
    /// <summary>
    /// Runs a work of the format module on the DTS server for the apifmt console: signs in on the SCAS server
    /// (DoLogin), sends the work and its input files (Execute) and writes the outputs the server gives back. The
    /// servers' addresses come from Sage.fcs.client.dll.config beside the client library.
    /// </summary>
    public class SageFcsApifmt
    {
        #region Constants
        private const string _SCAS_SERVER_ = "SCASServer";
        private const string _DTS_SERVER_ = "DTSServer";
        // works that give back one output file (as the server tells them apart)
        private static readonly string[] m_astrOneFileWorks = new string[] { "DelRejet", "DelSigne", "BCP_GEN_CERG", "CONV_FMT_CERG", "UPDATEFILE", "BFI_MQ" };
        #endregion

        #region Global variables declaration
        private Token m_oToken = null;
        private JavaScriptSerializer m_oJsonSerializer = new JavaScriptSerializer();
        #endregion

        #region Constructor
        public SageFcsApifmt()
        {
        }
        #endregion

        #region Methods
        /// <summary>
        /// Signs the user in; the password is sent as given (/PWD), encrypted as /PWT tells (B64 or RSA).
        /// </summary>
        public void DoLogin(string p_sWKG, string p_sUSR, string p_sPWD, string p_sPWT)
        {
            m_oToken = null;

            LoginReq l_oReq = new LoginReq();
            l_oReq.workgroup = p_sWKG;
            l_oReq.user = p_sUSR;
            l_oReq.password = p_sPWD;
            l_oReq.pwdcryptype = p_sPWT;

            LoginRep l_oRep = m_Post<LoginRep>(_SCAS_SERVER_, "Auth", "Login", l_oReq);
            m_CheckError(l_oRep.error);

            m_oToken = new Token();
            m_oToken.SageAuth = l_oRep.authorization;
            m_oToken.SageUsr = l_oRep.username;
            m_oToken.SageWkGrp = l_oRep.workgroup;
        }

        /// <summary>
        /// Runs the work /PRD /PRJ /WRK with the given values and files, prints the server's trace and writes the
        /// outputs: a Prepa's zip as it is to /OUT, a conversion's files beside /OUT (or /FIL), any other work's one
        /// output to /OUT.
        /// </summary>
        public void Execute(string p_sPRD, string p_sPRJ, string p_sWRK, string p_sNOW, string p_sCLV, string p_sRPV,
                            string p_sFIL, string p_sREJ, string p_sUFP, string p_sUFT, string p_sUFS, string p_sUFC,
                            string p_sQUE, string p_sBNK, string p_sEBP, string p_sRPT, string p_sLAN, string p_sPAR,
                            string p_sSQL, string p_sZIP, string p_sH00, string p_sC00, string p_sC01, string p_sB00,
                            string p_sTOT, string p_sB01, string p_sSBS, string p_sSBF, string p_sFPT, string p_sFPR,
                            string p_sRBB, string p_sARG, string p_sOUT)
        {
            ApifmtPostWorkSyncReq l_oReq = new ApifmtPostWorkSyncReq();
            l_oReq.product = p_sPRD;
            l_oReq.project = p_sPRJ;
            l_oReq.work = p_sWRK;
            l_oReq.now = p_sNOW;
            l_oReq.clversion = p_sCLV;
            l_oReq.rpversion = p_sRPV;
            l_oReq.file = m_ReadFile(p_sFIL);
            l_oReq.rej = m_ReadFile(p_sREJ);
            l_oReq.ufp = p_sUFP;
            l_oReq.uft = p_sUFT;
            l_oReq.ufs = p_sUFS;
            l_oReq.ufc = p_sUFC;
            l_oReq.que = p_sQUE;
            l_oReq.bnk = p_sBNK;
            l_oReq.ebp = p_sEBP;
            l_oReq.rpt = p_sRPT;
            l_oReq.lan = p_sLAN;
            l_oReq.par = p_sPAR;
            l_oReq.sql = p_sSQL;
            l_oReq.zip = m_ReadFile(p_sZIP);
            l_oReq.h00 = m_ReadFile(p_sH00);
            l_oReq.c00 = m_ReadFile(p_sC00);
            l_oReq.c01 = m_ReadFile(p_sC01);
            l_oReq.b00 = m_ReadFile(p_sB00);
            l_oReq.tot = m_ReadFile(p_sTOT);
            l_oReq.b01 = m_ReadFile(p_sB01);
            l_oReq.sbs = p_sSBS;
            l_oReq.sbf = p_sSBF;
            l_oReq.fpt = p_sFPT;
            l_oReq.fpr = p_sFPR;
            l_oReq.rbb = p_sRBB;
            l_oReq.arg = p_sARG;

            ApifmtPostWorkSyncRep l_oRep = m_Post<ApifmtPostWorkSyncRep>(_DTS_SERVER_, "DTS", "ApifmtPostWorkSync", l_oReq);
            m_CheckError(l_oRep.error);

            if (!String.IsNullOrEmpty(l_oRep.trace))
            {
                Console.WriteLine(l_oRep.trace);
            }
            if (String.IsNullOrEmpty(l_oRep.file))
            {
                return;
            }

            byte[] l_abyFile = Convert.FromBase64String(l_oRep.file);
            string l_sWork = p_sWRK ?? "";
            if (String.Compare(l_sWork, "Prepa", true) == 0)
            {
                File.WriteAllBytes(p_sOUT, l_abyFile);
            }
            else if (l_sWork.IndexOf("VISU", StringComparison.OrdinalIgnoreCase) != -1
                     || String.Compare(l_sWork, "REMITTANCESLIP", true) == 0 || String.Compare(l_sWork, "BORDEREAU", true) == 0
                     || String.IsNullOrEmpty(p_sFIL)
                     || Array.Exists(m_astrOneFileWorks, w => String.Compare(w, l_sWork, true) == 0) || !String.IsNullOrEmpty(p_sREJ)
                     || String.Compare(p_sPRD, "U2", true) == 0 || !String.IsNullOrWhiteSpace(p_sARG))
            {
                l_abyFile.UnzipInFile(p_sOUT);
            }
            else
            {
                l_abyFile.UnzipInFiles(String.IsNullOrEmpty(p_sOUT) ? p_sFIL : p_sOUT);
            }
        }
        #endregion

        #region Plumbing
        /// <summary>
        /// Base64 of the gzipped contents of a file; null when no file is given.
        /// </summary>
        private static string m_ReadFile(string p_sFile)
        {
            if (String.IsNullOrEmpty(p_sFile))
            {
                return null;
            }
            return Convert.ToBase64String(File.ReadAllBytes(p_sFile).Zip());
        }

        /// <summary>
        /// POSTs the request as JSON at &lt;servicehost&gt;/&lt;service&gt;/&lt;operation in lower case&gt; with the
        /// session headers, and reads the JSON reply; an HTTP error (403 for a refused session) throws.
        /// </summary>
        private T m_Post<T>(string p_strServer, string p_strService, string p_strOperation, object p_oReq)
        {
            string l_strUrl = m_GetServiceHost(p_strServer).TrimEnd('/') + "/" + p_strService + "/" + p_strOperation.ToLowerInvariant();

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(l_strUrl);
            l_oRequest.Method = "POST";
            l_oRequest.ContentType = "application/json";
            l_oRequest.Timeout = System.Threading.Timeout.Infinite;
            l_oRequest.ReadWriteTimeout = System.Threading.Timeout.Infinite;
            if (m_oToken != null)
            {
                l_oRequest.Headers.Add("SageUser", WebUtility.UrlEncode(m_oToken.SageUsr ?? ""));
                l_oRequest.Headers.Add("SageWkGrp", m_oToken.SageWkGrp ?? "");
                l_oRequest.Headers.Add("SageAuth", m_oToken.SageAuth ?? "");
            }

            m_oJsonSerializer.MaxJsonLength = Int32.MaxValue;
            byte[] l_abyBody = Encoding.UTF8.GetBytes(m_oJsonSerializer.Serialize(p_oReq));
            l_oRequest.ContentLength = l_abyBody.Length;
            using (Stream l_oStream = l_oRequest.GetRequestStream())
            {
                l_oStream.Write(l_abyBody, 0, l_abyBody.Length);
            }

            try
            {
                using (HttpWebResponse l_oResponse = (HttpWebResponse)l_oRequest.GetResponse())
                using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream(), Encoding.UTF8))
                {
                    return m_oJsonSerializer.Deserialize<T>(l_oReader.ReadToEnd());
                }
            }
            catch (WebException l_oEx) when (l_oEx.Response is HttpWebResponse)
            {
                using (HttpWebResponse l_oResponse = (HttpWebResponse)l_oEx.Response)
                {
                    if (l_oResponse.StatusCode == HttpStatusCode.Forbidden)
                    {
                        throw new UnauthorizedAccessException("Forbidden access is denied : " + l_strUrl);
                    }
                    string l_strBody;
                    using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream(), Encoding.UTF8))
                    {
                        l_strBody = l_oReader.ReadToEnd();
                    }
                    throw new WebException("HTTP " + (int)l_oResponse.StatusCode + " " + l_oResponse.StatusDescription + " : " + l_strUrl + "\n" + l_strBody, l_oEx, l_oEx.Status, null);
                }
            }
        }

        private static void m_CheckError(Erreur p_oError)
        {
            if (p_oError != null && p_oError.number != 0)
            {
                throw new ApplicationException(p_oError.description + " (" + p_oError.number.ToString() + ")");
            }
        }

        /// <summary>
        /// Key &lt;securitylevel&gt;_servicehost_&lt;server&gt; of Sage.fcs.client.dll.config.
        /// </summary>
        private static string m_GetServiceHost(string p_strServer)
        {
            string l_strFile = typeof(Sage.fcs.client.SageFcsClient).Assembly.Location + ".config";
            if (!File.Exists(l_strFile))
            {
                throw new FileNotFoundException(l_strFile + " not found.", l_strFile);
            }
            XPathNavigator l_oNav = new XPathDocument(l_strFile).CreateNavigator();
            XPathNavigator l_oLevel = l_oNav.SelectSingleNode("/configuration/appSettings/add[@key = 'securitylevel']");
            string l_strKey = (l_oLevel == null ? "" : l_oLevel.GetAttribute("value", "")) + "_servicehost_" + p_strServer;
            XPathNavigator l_oHost = l_oNav.SelectSingleNode("/configuration/appSettings/add[@key = '" + l_strKey + "']");
            if (l_oHost == null)
            {
                throw new ApplicationException(l_strKey + " not found, please check " + l_strFile + ".");
            }
            return l_oHost.GetAttribute("value", "");
        }
        #endregion

        #region Server messages
        // the replies' Erreur and LoginRep are those of the client library (Sage.fcs.client.Public)
        private class LoginReq
        {
            public string workgroup = null;
            public string user = null;
            public string password = null;
            public string pwdcryptype = null;
        }

        private class ApifmtPostWorkSyncReq
        {
            public string product = null;
            public string project = null;
            public string work = null;
            public string now = null;
            public string clversion = null;
            public string rpversion = null;
            public string file = null;
            public string rej = null;
            public string ufp = null;
            public string uft = null;
            public string ufs = null;
            public string ufc = null;
            public string que = null;
            public string bnk = null;
            public string ebp = null;
            public string rpt = null;
            public string lan = null;
            public string par = null;
            public string sql = null;
            public string zip = null;
            public string h00 = null;
            public string c00 = null;
            public string c01 = null;
            public string b00 = null;
            public string tot = null;
            public string b01 = null;
            public string sbs = null;
            public string sbf = null;
            public string fpt = null;
            public string fpr = null;
            public string rbb = null;
            public string arg = null;
        }

        private class ApifmtPostWorkSyncRep
        {
            public Erreur error = null;
            public string trace = null;
            public string file = null;
        }
        #endregion
    }
}

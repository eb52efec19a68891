/*
 * Authenticates each web request for bank-statement widgets, then serves statement-import jobs and
 * account-balance queries. The constructor runs once per call and reads three HTTP headers to load
 * the user and check the web session; failures end the request with 403 Forbidden. It then fills a
 * per-workgroup cache of profile and initial catalog for each widget name, and loads the widget
 * XML navigator on first use. Each operation first checks a user right, reads the profile and
 * catalog from that cache, and hands the work to IMPSTMT or ACCTSTMT. Exceptions are not rethrown:
 * each operation puts the HResult and message into the reply's error object.
 */
using SELLATOR;
using DALLEMEX;
using DevTrends.WCFDataAnnotations;
using remoteclient;
using SwaggerWcf.Attributes;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.OleDb;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Runtime.InteropServices;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.Text;
using System.Web;
using System.Web.Configuration;
using System.Web.Script.Serialization;
using System.Xml.XPath;
using UMAPILib;
using static DALLEMEX.ACCTSTMT;
using static UMAPILib.UmapiEnums;

namespace TorsaTo
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [ValidateDataAnnotationsBehavior]
    [SwaggerWcf("/DTSBKSTMT")]
    public partial class BKSTMT : IBKSTMT
    {

        #region Event handler of the service

        /// <summary>
        /// Runs for every call because the instance context is per call. OPTIONS requests skip all
        /// of it, so no user is loaded and no header is checked for them. Otherwise the order
        /// matters: the user must be resolved and verified before the widget cache and XML
        /// navigator are built, and those must exist before any operation method reads them.
        /// </summary>
        public BKSTMT()
        {
            if (String.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0)
            {
                // Anonymous call that handles the http headers

                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                // All three headers must be present; a missing one is rejected before any user
                // lookup is attempted.
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");
                if ((m_strWebUser == null) || (m_strWebWorkgroup == null) || (m_strWebsession == null))
                {
                    if (Debug) Console.WriteLine("Http header is wrong.");
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    throw new ApplicationException("Forbidden access is denied");
                }

                try
                {
                    // Only the user code is URL-decoded; the workgroup and session token are used
                    // exactly as received.
                    m_strWebUser = WebUtility.UrlDecode(m_strWebUser);
                    // This first user object only carries code and workgroup so CopyWorkgroupInfos
                    // can fill in the database that OpenSingleUser needs.
                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;
                
                    UMAPIUsers oUmsers = new UMAPIUsers();
                    oUmsers.CopyWorkgroupInfos(m_oLoggedUser);

                    oUmsers.OpenSingleUser(m_oLoggedUser.Database, m_oLoggedUser, m_strWebUser);
                    // OpenSingleUser loads the matching user into the collection, and its first
                    // entry replaces the temporary object; workgroup details are then copied back
                    // onto that loaded user.
                    m_oLoggedUser = (UMAPIUser)oUmsers[0];
                
                    m_oLoggedUser.CopyWorkgroupInfos(oUmsers);

                    // The audit culture picks the language of resource strings written to the
                    // import audit log.
                    m_oAuditLang = m_oLoggedUser.GetAuditLanguageCulture();
                
                    // Checks the session token for this user and workgroup; if it throws, the
                    // catch below turns that into a 403 response.
                    m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");

                }
                catch (Exception e)
                {
                    if (Debug)
                    {
                        Console.WriteLine("Session Error");
                        Console.WriteLine("HResult : " + e.HResult.ToString());
                        Console.WriteLine("Message :" + e.Message);
                        Console.WriteLine("Stack Trace :" + e.StackTrace);
                    }
                    // The HResult header lets the caller see why the session failed even though
                    // the body only says access is denied.
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", e.HResult.ToString());
                    throw new ApplicationException("Forbidden access is denied");
                }
                
                // Cache setup of profile, initialcatalog in server
                lock (m_dicWidgetInfo)
                if (!m_dicWidgetInfo.ContainsKey(m_strWebWorkgroup))
                {
                    // Defaults when nothing better is found: empty catalog and the self-working
                    // profile, as with zero data links.
                    string strInitCatalog = "";
                    string strProfile = "SELFWORKING";

                    CDComXDLO objXDLO = new CDComXDLO();
                    IXDLOCOM rXDLO = objXDLO.GetRemoteXDLO();

                    // The data links of the workgroup decide the profile. One link, or more than
                    // two, counts as self-working; exactly two triggers the application lookup
                    // below.
                    IDataLinks IDAlinks = rXDLO.GetDLGroups().Find(m_strWebWorkgroup).GetDataLinks();
                    if ((IDAlinks.Count > 2) || (IDAlinks.Count == 1))
                    {
                        // self-working case
                        if (!string.IsNullOrWhiteSpace(DefaultWidgetModel))
                        {
                            // In the self-working case the profile and catalog can be overridden
                            // by the entry of the DefaultWidgetModel JSON list whose tenant equals
                            // the workgroup; with no match the defaults stay.
                            JavaScriptSerializer oJsonSerializasion = new JavaScriptSerializer();
                            defaultwidgetmodel oDefaultModel = (oJsonSerializasion.Deserialize<WidgetDefaultModelList>(DefaultWidgetModel).defaultwidgetmodel).Find(s => s.tenant == m_strWebWorkgroup);
                            if (oDefaultModel != null)
                            {
                                strInitCatalog = oDefaultModel.initcatalog;
                                strProfile = oDefaultModel.model;
                            }
                        }
                    }
                    else if (IDAlinks.Count == 2)
                    {
                        // Maps each application link code to the profile name stored in the cache.
                        Dictionary<string, string> obtProfilesWeight = new Dictionary<string, string>();
                        obtProfilesWeight.Add("P5", "SXBE");
                        obtProfilesWeight.Add("NEXT", "SXA");
                        obtProfilesWeight.Add("BCP", "FRPCOM");
                        obtProfilesWeight.Add("PDS", "FRPSIGN");
                        obtProfilesWeight.Add("U2", "FRPTREASURY");
                        obtProfilesWeight.Add("NFS", "NFS");
                        obtProfilesWeight.Add("DWH", "DWH");
                        // The array order is the priority: the first code with a link that has a
                        // non-empty Guid wins and the loop stops. For example, if links exist for
                        // both BCP and U2, BCP is found first and the profile becomes FRPCOM.
                        string[] arrApplicationList = { "P5", "NEXT", "BCP", "PDS", "U2", "NFS", "DWH" };

                        foreach (string strCode in arrApplicationList)
                        {
                            IDataLink oDataLink = IDAlinks.Find(strCode);
                            if ((oDataLink != null) && (oDataLink.Guid != ""))
                            {
                                // The catalog is stored in the quoting style of the provider: for
                                // an Oracle provider a catalog FIN becomes "FIN" in double quotes,
                                // otherwise it becomes [FIN].dbo.
                                if (oDataLink.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                                    strInitCatalog = "\"" + oDataLink.InitCatalog + "\"";
                                else
                                    strInitCatalog = "[" + oDataLink.InitCatalog + "].dbo";
                                strProfile = obtProfilesWeight[strCode].ToString();
                                break;
                            }
                        }
                    }

                    // Every widget name in m_arrListWidget gets its own WidgetInfos entry, all
                    // with the same profile and catalog.
                    Dictionary<string, WidgetInfos> dicoWidgetInfos = new Dictionary<string, WidgetInfos>();
                    for (int ii = 0; ii < m_arrListWidget.Length; ii++)
                    {
                        WidgetInfos oWidgetInfos = new WidgetInfos();
                        oWidgetInfos.Profile = strProfile;
                        oWidgetInfos.InitCatalog = strInitCatalog;
                        dicoWidgetInfos.Add(m_arrListWidget[ii], oWidgetInfos);
                    }
                    WidgetInfo oWidgetInfo = new WidgetInfo();
                    oWidgetInfo.DicoWidgetInfos = dicoWidgetInfos;
                    // The check and this Add sit in the same lock, so two requests for the same
                    // workgroup cannot both insert the key.
                    m_dicWidgetInfo.Add(m_strWebWorkgroup, oWidgetInfo);

                    // The remote session is only needed to read the data links and is closed once
                    // the cache entry is stored.
                    rXDLO.CloseSession();
                }

                // Get the Model Names in XML File
                if (m_objNavXmlWidget == null)
                {
                    // The widget XML is read once and its navigator is reused by later calls while
                    // it stays set.
                    string strInstallPath = "";
                    //recuperation du XML pour tous les widgets
                    Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                    if (rk != null)
                    {
                        strInstallPath = rk.GetValue("INSTALLPATH").ToString();
                        rk.Close();
                    }
                    // A trailing backslash is added when the registry path lacks one, before the
                    // file name is appended.
                    if (String.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), @"\") != 0)
                        strInstallPath += @"\";
                    XPathDocument objXmlDoc = new XPathDocument(strInstallPath + @"\dts_profilswidget.xml");
                    m_objNavXmlWidget = objXmlDoc.CreateNavigator();
                }
            }
        }

        /// <summary>
        /// Flushes pending trace output when the instance is finalized, so errors written with
        /// Trace.TraceError are not held in the buffer.
        /// </summary>
        ~BKSTMT()
        {
            Trace.Flush();
        }

        /// <summary>
        /// Set by the constructor to the user loaded from the database; every operation uses it for
        /// rights checks, connections and audit logging.
        /// </summary>
        private UMAPIUser m_oLoggedUser = null;
        private String m_strWebUser = "";
        private String m_strWebWorkgroup = "";
        private String m_strWebsession = "";
        /// <summary>
        /// Stays at the current culture until the constructor replaces it with the user's audit
        /// language.
        /// </summary>
        private CultureInfo m_oAuditLang = CultureInfo.CurrentCulture;

        #endregion


        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public WidgetImportParamRep WidgetImportParam()
        {
            if (Debug) Console.WriteLine("WidgetImportParam method has been called");
            
            WidgetImportParamRep rep = new WidgetImportParamRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_STMT_IMPORT_CREATE_JOB_) && !m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_STMT_IMPORT_FOLLOW_JOB_))
                {
                    rep.error.number = _STMT_IMPORT_CREATE_JOB_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                // Reads the cached BKIMPORT entry that the constructor filled for this workgroup.
                string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKIMPORT"].Profile;
                if (profile != "SELFWORKING")
                {
                    if (m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKIMPORT']/model[@m = '" + profile + "']").SelectSingleNode("display/copyrights").ToString() == "false")
                        rep.copyrights = false;
                    rep.widgetprofile = profile;
                }
                return rep;
            }
            catch(Exception err)
            {
                // Failures are written to the user's import audit log and returned in the reply
                // instead of being raised to the client.
                m_oLoggedUser.StmtImpAudit.AddStmtimpErrorLog(err.Message);
                
                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                if (Debug) Console.WriteLine("WidgetImportParam error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                return rep;
            }
        }

        /// <summary>
        /// Records a new import job for an uploaded statement and returns its job id. It needs the
        /// create-job right. Unless the profile is self-working, the request origin must equal the
        /// cached profile, or the call fails with a security error. After the job is recorded, the
        /// workgroup's wait event is signalled and an info entry goes to the audit log.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BsPostImportRep BsPostImport(BsPostImportReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("BsPostImport method has been called");

            BsPostImportRep rep = new BsPostImportRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_STMT_IMPORT_CREATE_JOB_))
                {
                    rep.error.number = _STMT_IMPORT_CREATE_JOB_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                }
                else
                {
                    string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKIMPORT"].Profile;
                    // A self-working profile accepts any origin; any other profile accepts only
                    // itself as origin.
                    if (profile != "SELFWORKING" && profile != p_oDataReq.origin)
                        throw new Exception("Security error : profile is different from the origin.");

                    // Job parameters are passed by key; the keys must match what RecordJob reads,
                    // including the STMTCONYINUITY spelling.
                    Hashtable hshParams = new Hashtable(10);

                    hshParams.Add("REQUEST", p_oDataReq.file);
                    hshParams.Add("WORKGROUP", m_oLoggedUser.Workgroup);
                    hshParams.Add("VPNAME", p_oDataReq.origin);
                    hshParams.Add("STMTMODE", p_oDataReq.mode);
                    hshParams.Add("STMTTYPE", p_oDataReq.type);
                    hshParams.Add("STMTFORMAT", p_oDataReq.format);
                    hshParams.Add("STMTINTEGRITY", p_oDataReq.ctrlinte);
                    hshParams.Add("STMTCONYINUITY", p_oDataReq.ctrlconti);
                    hshParams.Add("JOBPROFILE", profile);
                    hshParams.Add("JOBCREATOR", m_oLoggedUser.Code);
                    hshParams.Add("JOBCATALOG", m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKIMPORT"].InitCatalog);
                    
                    // The navigator, profile and catalog let the import object read the model
                    // settings from the XML; its connection must be set before RecordJob uses it.
                    IMPSTMT im = new IMPSTMT(m_objNavXmlWidget, profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKIMPORT"].InitCatalog, m_oLoggedUser.Code);
                    im.DsnFi = m_oLoggedUser.ActiveConnection;
                    // The id is stored in the reply before the event and audit steps, so it
                    // reaches the client even if those steps fail later in the error path.
                    rep.idjob = im.RecordJob(hshParams);

                    // sig event task to terminate current sleep
                    if(ShutdownStmtEventTask1.ContainsKey(m_oLoggedUser.Workgroup))
                        ShutdownStmtEventTask1[m_oLoggedUser.Workgroup].Set();

                    // Log Activity of Post Import
                    string strSubJnlTypeLabel = UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.type" + p_oDataReq.type, m_oAuditLang);
                    // The label key is built from the request type: type 2 gives
                    // Audit.Bkstmt.Stmtimp.type2. The entry is then filled as job id - label -
                    // format into the AddJob template.
                    string strLogEntry = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.AddJob", m_oAuditLang), rep.idjob + " - " + strSubJnlTypeLabel + " - " + p_oDataReq.format);
                    m_oLoggedUser.StmtImpAudit.AddStmtimpInfoLog(strLogEntry);
                }
                return rep;
            }
            catch (Exception err)
            {
                if (Debug) Console.WriteLine("BsPostImport error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                // The error is also written to the trace, which the finalizer flushes.
                Trace.TraceError("BsPostImport error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                m_oLoggedUser.StmtImpAudit.AddStmtimpErrorLog(err.Message);

                rep.error.number = err.HResult;
                rep.error.description = err.Message;

                return rep;
            }
        }

        /// <summary>
        /// Polls an import job with the follow-job right and the same origin check as posting.
        /// FollowJob fills three strings by reference, and they are read in a fixed order: a
        /// non-empty errMsg gives error number 1, else an empty msg means the job produced a file
        /// and its path is returned, else the message is returned.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BsFollowImportRep BsFollowImport(BsFollowImportReq p_oDataReq)
        {
            if (Debug) Console.WriteLine("BsFollowImport method has been called");
            
            BsFollowImportRep rep = new BsFollowImportRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_STMT_IMPORT_FOLLOW_JOB_))
                {
                    rep.error.number = _STMT_IMPORT_FOLLOW_JOB_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                }
                else
                {
                    string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKIMPORT"].Profile;
                    if (profile != "SELFWORKING" && profile != p_oDataReq.origin)
                        throw new Exception("Security error : profile is different from the origin.");

                    string FreshFileNamePath = "";
                    String msg = "";
                    String errMsg = "";
                    // The parameterless constructor is enough here because following a job only
                    // needs the connection, the job id and the origin.
                    IMPSTMT im = new IMPSTMT();
                    im.DsnFi = m_oLoggedUser.ActiveConnection;
                    im.FollowJob(p_oDataReq.idjob, p_oDataReq.origin, ref FreshFileNamePath, ref msg, ref errMsg);
                    if (!string.IsNullOrEmpty(errMsg))
                    {
                        rep.error.number = 1;
                        rep.error.description = errMsg;
                    }
                    else if (String.IsNullOrEmpty(msg))
                        rep.file = FreshFileNamePath;
                    else
                        rep.message = msg;
                }
                return rep;
            }
            catch (Exception err)
            {
                if (Debug) Console.WriteLine("BsFollowImport error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                Trace.TraceError("BsFollowImport error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                m_oLoggedUser.StmtImpAudit.AddStmtimpErrorLog(err.Message);

                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                return rep;
            }
        }

        /// <summary>
        /// Returns a page of consolidated account balances, plus optional filter lists. The right
        /// checked depends on the balance type: "0" uses the plain right, any other value uses the
        /// _VAL_ right, and the same choice becomes the error number. The request's paging, sort
        /// and filter are copied into sqlparamsbal, and totalRecords is filled by reference by
        /// ACCTSTMT.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountConsolidatedBalancesListRep AccountConsolidatedBalancesList(AccountConsolidatedBalancesListReq p_oReq)
        {
            if (Debug) Console.WriteLine("AccountConsolidatedBalancesList method has been called");

            AccountConsolidatedBalancesListRep rep = new AccountConsolidatedBalancesListRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_ : _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_VAL_)))
                {
                    rep.error.number = p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_ : _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_VAL_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                // ACCTSTMT gets the BKACCOUNT profile and catalog from the cache, plus the XML
                // navigator for model-specific settings.
                ACCTSTMT oAccount = new ACCTSTMT(m_objNavXmlWidget, profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;
                sqlparamsbal param = new sqlparamsbal();

                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                // An empty filter object is always created, so ACCTSTMT gets one even when the
                // request has none.
                param.filter = new sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.group = p_oReq.filter.group;
                    param.filter.creditindicator = p_oReq.filter.creditindicator;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    param.filter.bMatchExactAccount = false;     // match beginning of account
                    param.filter.description = p_oReq.filter.libbank;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                }
                param.bGetCount = p_oReq.bGetCount;

                // The balance type becomes a boolean: true only for "0". The intraday flag is
                // passed through unchanged.
                rep.accountbalancelist = oAccount.AccountConsolidatedBalancesList(m_oLoggedUser, param, ref rep.totalRecords, p_oReq.filter.balancetype == "0", p_oReq.filter.useintradays);

                // Selects the BKACCOUNT model node for this profile; it is null when the XML has
                // no such model.
                XPathNavigator nav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profile + "']");

                // Filter lists are built only when the client asks, and the balance page is always
                // returned first.
                if (p_oReq.bGetFiltersList)
                {
                    // The origin list is always built for self-working. For other profiles it is
                    // built unless display/origin reads "false", and is left unset when the model
                    // node is missing.
                    if (profile == "SELFWORKING")
                        rep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);  // process lines = 1000, process entity = 2  
                    else if (nav != null)
                    {
                        if (nav.SelectSingleNode("display/origin").ToString() == "false")
                            rep.originlist = null;
                        else
                            rep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);  // process lines = 1000, process entity = 2  
                    }
                    // The entity, bank and group lists are filled whatever the profile; the bank
                    // list comes from list code 1.
                    rep.entitylist = oAccount.AdditionalList(m_oLoggedUser, 2);  // process lines = 1000, process entity = 2
                    rep.banklist = oAccount.AdditionalList(m_oLoggedUser, 1);  // process lines = 1000, process entity = 2
                    rep.grouplist = oAccount.GroupList(m_oLoggedUser);
                }
            }
            catch (Exception err)
            {
                // Balance errors go to the reply but, unlike the import operations, are not
                // written to the audit log.
                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                if (Debug) Console.WriteLine("AccountConsolidatedBalancesList error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// Returns consolidated balance history for a date range and a closing-balance range. It
        /// chooses the _HISTO_ right by balance type the same way as the balance list. It sends no
        /// sort and no filter lists, and only copies origin, group and the two ranges into the
        /// filter.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountConsolidatedBalancesHistoRep AccountConsolidatedBalancesHisto(AccountConsolidatedBalancesHistoReq p_oReq)
        {
            if (Debug) Console.WriteLine("AccountConsolidatedBalancesHisto method has been called");

            AccountConsolidatedBalancesHistoRep rep = new AccountConsolidatedBalancesHistoRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_ : _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_VAL_)))
                {
                    rep.error.number = p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_ : _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_VAL_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                ACCTSTMT oAccount = new ACCTSTMT(m_objNavXmlWidget, profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;
                sqlparamsbal param = new sqlparamsbal();

                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.group = p_oReq.filter.group;
                    param.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                    param.filter.searchclosbalto = p_oReq.filter.searchclosbalto;
                    param.filter.searchclosbalfrom = p_oReq.filter.searchclosbalfrom;
                }
                param.bGetCount = p_oReq.bGetCount;

                // totalRecords is filled by reference, so the count reaches the client even though
                // only the list is assigned here.
                rep.accountbalancelist = oAccount.AccountConsolidatedBalancesHisto(m_oLoggedUser, param, ref rep.totalRecords, p_oReq.filter.balancetype == "0", p_oReq.filter.useintradays);

                XPathNavigator nav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profile + "']");
            }
            catch (Exception err)
            {
                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                if (Debug) Console.WriteLine("AccountConsolidatedBalancesHisto error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                return rep;
            }
            return rep;
        }


        /// <summary>
        /// Returns a page of balances per bank account, chosen by the _RIGHT_ACCOUNT_BALANCES_
        /// rights with the same balance-type rule. It matches the consolidated list except that the
        /// filter has no group and no group list is returned.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountBankBalancesListRep AccountBankBalancesList(AccountBankBalancesListReq p_oReq)
        {
            if (Debug) Console.WriteLine("AccountBankBalancesList method has been called");

            AccountBankBalancesListRep rep = new AccountBankBalancesListRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCES_ : _RIGHT_ACCOUNT_BALANCES_VAL_)))
                {
                    rep.error.number = p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCES_ : _RIGHT_ACCOUNT_BALANCES_VAL_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                ACCTSTMT oAccount = new ACCTSTMT(m_objNavXmlWidget, profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                sqlparamsbal param = new sqlparamsbal();
                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    // The credit indicator, account prefix and currency limit which bank accounts
                    // are returned.
                    param.filter.creditindicator = p_oReq.filter.creditindicator;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    param.filter.bMatchExactAccount = false;     // match beginning of account
                    param.filter.description = p_oReq.filter.libbank;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                }
                param.bGetCount = p_oReq.bGetCount;

                // A balance type of "0" gives true; every other value, including an empty one,
                // gives false.
                rep.accountbalancelist = oAccount.AccountBankBalancesList(m_oLoggedUser, param, ref rep.totalRecords, p_oReq.filter.balancetype == "0", p_oReq.filter.useintradays);

                XPathNavigator nav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profile + "']");

                if (p_oReq.bGetFiltersList)
                {
                    // The origin list follows the same rule as the consolidated list: always for
                    // self-working, otherwise unless the model turns off display/origin.
                    if (profile == "SELFWORKING")
                        rep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);  // process lines = 1000, process entity = 2
                    else if (nav != null)
                    {
                        if (nav.SelectSingleNode("display/origin").ToString() == "false")
                            rep.originlist = null;
                        else
                            rep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);  // process lines = 1000, process entity = 2
                    }
                    rep.entitylist = oAccount.AdditionalList(m_oLoggedUser, 2);  // process lines = 1000, process entity = 2
                    rep.banklist = oAccount.AdditionalList(m_oLoggedUser, 1);  // process lines = 1000, process entity = 2
                }
            }
            catch (Exception err)
            {
                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                if (Debug) Console.WriteLine("AccountBankBalancesList error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                return rep;
            }

            return rep;
        }


        /// <summary>
        /// Returns bank-account balance history for a date range and a closing-balance range, with
        /// the right chosen by balance type as in the other history query. The filter keeps bank
        /// and account currency, has no group, and no filter lists are built.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountBankBalancesHistoRep AccountBankBalancesHisto(AccountBankBalancesHistoReq p_oReq)
        {
            if (Debug) Console.WriteLine("AccountBankBalancesHisto method has been called");

            AccountBankBalancesHistoRep rep = new AccountBankBalancesHistoRep();
            rep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_HISTO_ : _RIGHT_ACCOUNT_HISTO_VAL_)))
                {
                    rep.error.number = p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_HISTO_ : _RIGHT_ACCOUNT_HISTO_VAL_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;
                    return rep;
                }

                string profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                ACCTSTMT oAccount = new ACCTSTMT(m_objNavXmlWidget, profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                sqlparamsbal param = new sqlparamsbal();
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    param.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                    param.filter.searchclosbalto = p_oReq.filter.searchclosbalto;
                    param.filter.searchclosbalfrom = p_oReq.filter.searchclosbalfrom;
                }
                param.bGetCount = p_oReq.bGetCount;

                // Paging comes from pageSize and currentPage only, so the sort order is left to
                // ACCTSTMT.
                rep.accountbalancelist = oAccount.AccountBankBalancesHisto(m_oLoggedUser, param, ref rep.totalRecords, p_oReq.filter.balancetype == "0", p_oReq.filter.useintradays);

                XPathNavigator nav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profile + "']");
            }
            catch (Exception err)
            {
                // The exception's HResult becomes the error number, so clients see the underlying
                // code rather than a right constant.
                rep.error.number = err.HResult;
                rep.error.description = err.Message;
                if (Debug) Console.WriteLine("AccountBankBalancesHisto error : HResult = [" + err.HResult.ToString() + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
                return rep;
            }

            return rep;
        }
    }
}

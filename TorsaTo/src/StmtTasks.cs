/*
 * Runs the background work of statement processing for each workgroup. GetListOfWorkGroup must run
 * first: it fills the static per-workgroup tables of named mutexes, claim lists and import
 * profiles that every other method looks up by workgroup name. The intraday task and ImportStmt
 * work on DTSSTMTJOB rows, DematImpReportStmt passes the responses of finished import jobs to the
 * processor, CreateRptJobStmt and ExecRptJobStmt create and run DTSSTMTRPTJOB rows, and
 * DeleteStmtAndRpt purges old data. Most methods select or claim work while holding their task's
 * mutex for the workgroup, release it before the long processing, and record the outcome in
 * JOBSTATUS (0 waiting, 1 claimed, 2 done, 3 failed).
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Xml.XPath;
using System.Collections;
using System.Data.OleDb;
using System.Globalization;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Reflection;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.Threading;

namespace TorsaTo
{
    /// <summary>
    /// All shared state is static, so every instance in the process sees the same mutex tables,
    /// claim lists and profiles. An instance adds only the one-time loading of the widget document
    /// in its constructor.
    /// </summary>
    public class StmtTasks
    {
        /// <summary>
        /// When true, progress and errors are also written to the console, temporary files are kept
        /// instead of deleted, and the flag is handed on to the processing objects.
        /// </summary>
        public static bool Debug = false;
        /// <summary>
        /// User code given to every UMAPIUser these tasks create, alongside the workgroup name;
        /// ImportStmt and the intraday task also record it as the job creator.
        /// </summary>
        public static string StmtAsyncUser = "";
        /// <summary>
        /// JSON read by GetListOfWorkGroup: an object whose defaultwidgetmodel array holds tenant,
        /// model and initcatalog entries. A blank value means no per-tenant default is looked up.
        /// </summary>
        public static string DefaultWidgetModel = "";
        /// <summary>
        /// Import profile and catalog per workgroup, keyed by workgroup name and then by widget
        /// name. GetListOfWorkGroup fills it and the intraday task reads the BKIMPORT entry from
        /// it.
        /// </summary>
        private static Dictionary<string, WidgetInfo> m_dicWidgetInfo = new Dictionary<string, WidgetInfo>();
        /// <summary>
        /// In-memory claim of one finished import job by one managed thread. DematImpReportStmt
        /// uses these so that two threads of this process do not pass the same job on at the same
        /// time.
        /// </summary>
        private class DematImpRpt
        {
            public string idjob { get; set; }

            public int owner { get; set; }
        }

        /// <summary>
        /// Widget names for which GetListOfWorkGroup stores profile data. The intraday task reads
        /// the BKIMPORT entry, so that name has to stay in this list.
        /// </summary>
        private static string[] m_arrListWidget = new string[] { "BKIMPORT" };
        /// <summary>
        /// Per-workgroup events that the intraday task sets after recording a job. The dictionary
        /// must be assigned before ImpIntradayStmt runs, since a null dictionary makes ContainsKey
        /// throw into that method's catch.
        /// </summary>
        public static Dictionary<string, AutoResetEvent> ShutdownStmtEventTask1 = null;
        private static Hashtable m_mutexHndTaskI = new Hashtable(50);
        private static Hashtable m_mutexHndTaskII = new Hashtable(50);
        private static Hashtable m_mutexHndTaskIII = new Hashtable(50);
        private static Hashtable m_mutexHndTaskIV = new Hashtable(50);
        private static Hashtable m_mutexHndTaskV = new Hashtable(50);
        private static Hashtable m_mutexHndTaskIntraday = new Hashtable(50);
        /// <summary>
        /// Claim lists of DematImpReportStmt, one list per workgroup. They are read and changed
        /// only while that workgroup's task IV mutex is held.
        /// </summary>
        private static Dictionary<string, List<DematImpRpt>> m_dicoDematImpRpt = new Dictionary<string, List<DematImpRpt>>();
        
        /// <summary>
        /// Widget profile document loaded by the first constructor call and shared by all
        /// instances; ImportStmt passes it to each import processor it creates.
        /// </summary>
        private static XPathNavigator m_objNavXmlWidget = null;
        /// <summary>
        /// One entry of the DefaultWidgetModel JSON. The property names match the JSON keys because
        /// JavaScriptSerializer binds values to properties by name.
        /// </summary>
        private class defaultwidgetmodel
        {
            public string tenant { get; set; }

            public string model { get; set; }

            public string initcatalog { get; set; }
        }

        /// <summary>
        /// Root of the DefaultWidgetModel JSON; Deserialize fills its list from the
        /// defaultwidgetmodel key.
        /// </summary>
        private class WidgetDefaultModelList
        {
            public List<defaultwidgetmodel> defaultwidgetmodel { get; set; }
        }


        /// <summary>
        /// Profile and catalog stored for one widget of one workgroup. InitCatalog holds a
        /// double-quoted name, a bracketed name followed by .dbo, the JSON default, or an empty
        /// string.
        /// </summary>
        private class WidgetInfos
        {
            public string Profile { get; set; }

            public string InitCatalog { get; set; }
        }

        /// <summary>
        /// Wraps the per-widget table of one workgroup inside m_dicWidgetInfo.
        /// </summary>
        private class WidgetInfo
        {
            public Dictionary<string, WidgetInfos> DicoWidgetInfos { get; set; }
        }

        //---------------------
        // CONSTRUCTOR
        //---------------------
        public StmtTasks()
        {
            // Only the first instance loads the document. Its folder comes from the INSTALLPATH
            // value of a key under the local machine registry, so the process needs read access to
            // that key.
            if (m_objNavXmlWidget == null)
            {
                string l_strInstallpath = "";
                Microsoft.Win32.RegistryKey l_objReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                if (l_objReg != null)
                {
                    l_strInstallpath = l_objReg.GetValue("INSTALLPATH").ToString();
                    l_objReg.Close();
                }

                if (string.Compare(l_strInstallpath.Substring(l_strInstallpath.Length - 1, 1), @"\") != 0)
                {
                    l_strInstallpath = l_strInstallpath + @"\";
                }

                XPathDocument l_XDoc = new XPathDocument(l_strInstallpath + @"\dts_profilswidget.xml");
                m_objNavXmlWidget = l_XDoc.CreateNavigator();
            }
        }

        //+ BUG 44433
        private void m_LogError(string p_strIdJob, string p_strError, string p_strConn, int p_iJobStatus)
        {
            // Records a failure on one DTSSTMTJOB row through a connection of its own, opened from
            // the given connection string, so the caller's command and parameters are not touched.
            // The message is bound to the ? placeholder as long text of up to int.MaxValue
            // characters. The status is written into the SQL as a number, and the job id is quoted
            // through m_EscapeSql.
            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command(); 
            Object l_objRowAffected = Type.Missing;

            l_objStmtConn.Open(p_strConn, "", "", -1);

            l_objStmtCommand.ActiveConnection = l_objStmtConn;

            l_objStmtCommand.CommandText = "UPDATE DTSSTMTJOB SET JOBERROR = ?, JOBSTATUS = " + p_iJobStatus.ToString() + " WHERE IDJOB = '" + m_EscapeSql(p_strIdJob) + "'";
            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, p_strError));
           
            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
            l_objStmtCommand.Parameters.Delete("JOBERROR");
            l_objStmtCommand = null;

            l_objStmtConn.Close();
            l_objStmtConn = null;
        }
        //- BUG 44433

        //+ BUG 44689
        private void m_LogErrorRpt(string p_strIdJob, string p_strError, string p_strConn, int p_iJobStatus)
        {
            // Same work as m_LogError, but for DTSSTMTRPTJOB, and it also stamps ENDJOB with the
            // server's current time through the ODBC {fn now()} escape.
            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;

            l_objStmtConn.Open(p_strConn, "", "", -1);

            l_objStmtCommand.ActiveConnection = l_objStmtConn;

            l_objStmtCommand.CommandText = "UPDATE DTSSTMTRPTJOB SET JOBERROR = ?, ENDJOB = {fn now()}, JOBSTATUS = " + p_iJobStatus.ToString() + " WHERE IDJOB = '" + m_EscapeSql(p_strIdJob) + "'";
            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, p_strError));

            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
            l_objStmtCommand.Parameters.Delete("JOBERROR");
            l_objStmtCommand = null;

            l_objStmtConn.Close();
            l_objStmtConn = null;
        }
        //- BUG 44689

        private static string m_EscapeSql(string p_strValue)
        {
            // Doubles each single quote so the value can sit inside a quoted SQL literal: A'B
            // becomes A''B. A null input returns null, which concatenates into the SQL as an empty
            // string.
            return p_strValue == null ? null : p_strValue.Replace("'", "''");
        }

        //----------------------------------------------------------------------------
        // GetListOfWorkGroup
        //----------------------------------------------------------------------------
        public static void GetListOfWorkGroup(ref List<string> p_oWkGrp, string p_strStmtWorkGrpException)
        {
            // Adds the name of each data-link group to p_oWkGrp and registers the mutexes, claim
            // list and widget profile that the other tasks expect for it. A group is skipped when
            // its name in square brackets occurs in p_strStmtWorkGrpException: with
            // "[TEST][DEMO]", groups TEST and DEMO are left out. The test is a case-sensitive
            // substring match.
            try
            {
                if (Debug)
                {
                    Console.WriteLine("Start GetListOfWorkGroup For Statement.");
                }

                //+ BUG 47102
                remoteclient.CDComXDLO l_objCDComXDLO = new remoteclient.CDComXDLO();
                // The remote session opened here is closed by CloseSession once the loop has
                // finished.
                remoteclient.IXDLOCOM l_IXDLO = l_objCDComXDLO.GetRemoteXDLO();
                remoteclient.IDataLinksGroups l_DataLinksGroups = l_IXDLO.GetDLGroups();

                for (int i = 0; i < l_DataLinksGroups.Count; i = i + 1)
                {
                    if (!p_strStmtWorkGrpException.Contains("[" + l_DataLinksGroups[i + 1].Name + "]"))
                    {
                        if (Debug)
                        {
                            Console.WriteLine("-->" + l_DataLinksGroups[i + 1].Name);
                        }

                        p_oWkGrp.Add(l_DataLinksGroups[i + 1].Name);
                        // Hashtable.Add throws when the name is already a key, so registering a
                        // group a second time lands in the catch below, which ends the scan for
                        // all later groups.
                        m_mutexHndTaskI.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T1_" + i.ToString()));
                        m_mutexHndTaskII.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T2_" + i.ToString()));
                        m_mutexHndTaskIII.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T3_" + i.ToString()));
                        m_mutexHndTaskIV.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T4_" + i.ToString()));
                        m_mutexHndTaskV.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T5_" + i.ToString()));
                        m_mutexHndTaskIntraday.Add(l_DataLinksGroups[i + 1].Name, new Mutex(false, "DTSSTMT_MUTEX_T6_" + i.ToString()));
                        m_dicoDematImpRpt.Add(l_DataLinksGroups[i + 1].Name, new List<DematImpRpt>());

                        if (!m_dicWidgetInfo.ContainsKey(l_DataLinksGroups[i + 1].Name))
                        {
                            string l_strInitCatalog = "";
                            string l_strWidgetProfilImport = "SELFWORKING";
                            remoteclient.IDataLinks l_colDataLinks = l_IXDLO.GetDLGroups().Find(l_DataLinksGroups[i + 1].Name).GetDataLinks();
                            // One data link, or more than two: the profile comes from the
                            // DefaultWidgetModel entry whose tenant equals the group name. Without
                            // a matching entry the profile stays SELFWORKING with an empty
                            // catalog. A group with no data link at all matches neither branch and
                            // keeps those defaults as well.
                            if (l_colDataLinks.Count > 2 || l_colDataLinks.Count == 1)
                            {
                                if (!string.IsNullOrWhiteSpace(DefaultWidgetModel))
                                {
                                    System.Web.Script.Serialization.JavaScriptSerializer js = new System.Web.Script.Serialization.JavaScriptSerializer();
                                    // The JSON is parsed again for each group that reaches this
                                    // point. Find returns the first entry with a matching tenant,
                                    // or null.
                                    defaultwidgetmodel l_defaultwidgetmodel = js.Deserialize<WidgetDefaultModelList>(DefaultWidgetModel).defaultwidgetmodel.Find(
                                        delegate (defaultwidgetmodel s)
                                        {
                                            return s.tenant == l_DataLinksGroups[i + 1].Name;
                                        });

                                    if (l_defaultwidgetmodel != null)
                                    { 
                                        l_strInitCatalog = l_defaultwidgetmodel.initcatalog;
                                        l_strWidgetProfilImport = l_defaultwidgetmodel.model;
                                    }
                                }
                            }
                            else if (l_colDataLinks.Count == 2)
                            {
                                // Exactly two data links: the first key of l_strTabKey whose data
                                // link exists with a non-empty Guid decides the outcome, and this
                                // dictionary maps that key to its profile name. If no key matches,
                                // the defaults remain.
                                Dictionary<string, string> l_dicoProfile = new Dictionary<string, string>();
                                l_dicoProfile.Add("P5", "SXBE");
                                l_dicoProfile.Add("NEXT", "SXA");
                                l_dicoProfile.Add("BCP", "FRPCOM");
                                l_dicoProfile.Add("PDS", "FRPSIGN");
                                l_dicoProfile.Add("U2", "FRPTREASURY");
                                l_dicoProfile.Add("NFS", "NFS");
                                l_dicoProfile.Add("DWH", "DWH");

                                // The array fixes the order in which keys are tried, which the
                                // dictionary alone would not guarantee; the break below stops at
                                // the first hit.
                                string[] l_strTabKey = { "P5", "NEXT", "BCP", "PDS", "U2", "NFS", "DWH" };

                                for (int l_iKey = 0; l_iKey < l_strTabKey.Length; l_iKey++)
                                {
                                    remoteclient.IDataLink l_objDataLink = l_colDataLinks.Find(l_strTabKey[l_iKey]);
                                    if (l_objDataLink != null && l_objDataLink.Guid != "")
                                    {
                                        // The catalog is written in the qualifier form of the
                                        // database. A provider name containing ORA, in any case,
                                        // gives a double-quoted name, so FIN becomes "FIN"; any
                                        // other provider gives [FIN].dbo.
                                        if (l_objDataLink.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                                        {
                                            l_strInitCatalog = "\"" + l_objDataLink.InitCatalog + "\"";
                                        }
                                        else
                                        {
                                            l_strInitCatalog = "[" + l_objDataLink.InitCatalog + "].dbo";
                                        }

                                        l_strWidgetProfilImport = l_dicoProfile[l_strTabKey[l_iKey]].ToString();
                                        break;
                                    }
                                }
                            }

                            Dictionary<string, WidgetInfos> l_dicoWidgetInfo = new Dictionary<string, WidgetInfos>();
                            // Every widget in m_arrListWidget gets the same profile and catalog;
                            // with the single BKIMPORT entry this builds one WidgetInfos.
                            for (int l_iKey = 0; l_iKey < m_arrListWidget.Length; l_iKey++)
                            {
                                var l_infos = new WidgetInfos()
                                {
                                    Profile = l_strWidgetProfilImport, 
                                    InitCatalog = l_strInitCatalog 
                                };

                                l_dicoWidgetInfo.Add(m_arrListWidget[l_iKey], l_infos);
                            }

                            var l_objWidgetInfos = new WidgetInfo() 
                            {
                                DicoWidgetInfos = l_dicoWidgetInfo 
                            };

                            m_dicWidgetInfo.Add(l_DataLinksGroups[i + 1].Name, l_objWidgetInfos);
                        }
                    }
                }
                l_IXDLO.CloseSession();
                //- BUG 47102

                if (Debug)
                {
                    Console.WriteLine("End GetListOfWorkGroup For Statement.");
                }
            }
            catch (Exception e)
            {
                // Errors are swallowed and printed only in Debug mode. Groups registered before
                // the failure stay registered, and the caller keeps whatever names were added so
                // far.
                if (Debug)
                {
                    Console.WriteLine("GetListOfWorkGroup error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
        }

        //----------------------------------------------------------------------------
        // Intraday Statement
        //----------------------------------------------------------------------------
        public void ImpIntradayStmt(string p_strWorkGroup)
        {
            // Turns intraday statement files for one workgroup into new import jobs, but only
            // inside a daily time window read from an XML file. The whole run holds the
            // workgroup's intraday mutex. The database type starts as Oracle until the user object
            // reports otherwise.
            short l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE;
            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            bool l_bGotMutex = false;
            // Declared outside the try so that the finally can delete fetched files even after a
            // failure; it stays empty if no files were fetched.
            Tuple<string, string>[] invalidFiles = new Tuple<string, string>[0];
            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImpIntradayStmt(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
                }

                // WaitOne blocks until the mutex is free. A workgroup that GetListOfWorkGroup did
                // not register has no entry, so the cast yields null and the call throws into the
                // catch.
                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskIntraday[p_strWorkGroup]).WaitOne();//Manage multithread

                XPathNavigator l_objPNav = null;
                string l_strFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\XRT\xrtintraday.xml";
                // A missing file is created from a template whose tenant is a placeholder, so no
                // real workgroup matches until the file is edited. The template also shows the
                // time format: two-digit hour, one separator character, two-digit minutes.
                if (!File.Exists(l_strFilePath))
                {
                    string l_strIntraday = "<?xml version=\"1.0\" encoding=\"UTF-8\" standalone=\"yes\"?>\r\n";
                    l_strIntraday += "<xrtintraday>\r\n";
                    l_strIntraday += "\t<intraday tenant=\"YOUR_WORKGROUP\">\r\n";
                    l_strIntraday += "\t\t<!--startdate : jj-mm-yyyy or DEFAULT -->\r\n";
                    l_strIntraday += "\t\t<startdate>DEFAULT</startdate>\r\n";
                    l_strIntraday += "\t\t<starthour>07h00</starthour>\r\n";
                    l_strIntraday += "\t\t<endhour>19h00</endhour>\r\n";
                    l_strIntraday += "\t</intraday>\r\n";
                    l_strIntraday += "</xrtintraday>\r\n";

                    File.WriteAllText(l_strFilePath, l_strIntraday);
                }

                if (l_objPNav == null)
                {
                    XPathDocument l_XDoc = new XPathDocument(l_strFilePath);
                    l_objPNav = l_XDoc.CreateNavigator();
                }

                // Selects the intraday element whose tenant attribute equals the workgroup name,
                // which is placed inside quotes in the XPath predicate.
                XPathNavigator l_objChildIntraday = l_objPNav.SelectSingleNode("/xrtintraday/intraday[@tenant = '" + p_strWorkGroup + "']");
                if (l_objChildIntraday != null)
                {
                    string l_strStartDate = "";
                    string l_strStartHour = "";
                    string l_strEndHour = "";
                    DateTime l_dt = DateTime.Now;
                    XPathNavigator l_objChild = l_objChildIntraday.SelectSingleNode("startdate");
                    if (l_objChild != null)
                    {
                        // DEFAULT means today, formatted day-month-year with two digits for day
                        // and month; the fifth of March gives 05-03 followed by the year. Any
                        // other value is passed on unchanged.
                        if (l_objChild.Value == "DEFAULT")
                        {
                            l_strStartDate = l_dt.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            l_strStartDate = l_objChild.Value;
                        }
                    }

                    l_objChild = l_objChildIntraday.SelectSingleNode("starthour");
                    if (l_objChild != null)
                    {
                        l_strStartHour = l_objChild.Value;
                    }

                    l_objChild = l_objChildIntraday.SelectSingleNode("endhour");
                    if (l_objChild != null)
                    {
                        l_strEndHour = l_objChild.Value;
                    }

                    // All three values must be present; otherwise nothing is imported and the
                    // mutex is simply released.
                    if (l_strStartDate != "" && l_strStartHour != "" && l_strEndHour != "")
                    {
                        l_objUMAPIUser = new UMAPILib.UMAPIUser();
                        l_objUMAPIUser.Workgroup = p_strWorkGroup;
                        l_objUMAPIUser.Code = StmtAsyncUser;

                        // IsOracleConnection decides the database type that is handed to the
                        // import objects below.
                        if (!l_objUMAPIUser.IsOracleConnection())
                            l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.SQLSERVER;

                        // Times are compared as minutes since midnight, reading hours from
                        // characters 0–1 and minutes from characters 3–4. With 07h00–19h00 the
                        // window is 420–1140, so 12:30 (750) qualifies. Both bounds are inclusive
                        // and taken on the same day, so the test passes only when the start is not
                        // after the end. A value shorter than five characters or not numeric
                        // throws into the catch.
                        if (l_dt.Hour * 60 + l_dt.Minute >= int.Parse(l_strStartHour.Substring(0, 2)) * 60 + int.Parse(l_strStartHour.Substring(3, 2)) && l_dt.Hour * 60 + l_dt.Minute <= int.Parse(l_strEndHour.Substring(0, 2)) * 60 + int.Parse(l_strEndHour.Substring(3, 2)))
                        {
                            // GetFileToIntrdayImp returns pairs of file path and product name for
                            // the given start date, and each pair becomes one job.
                            invalidFiles = new CYVOVO.AFTERBANK()
                            {
                                Debug = Debug,
                                DsnFi = l_objUMAPIUser.ActiveConnection,
                                DsnFiType = l_iDsnFiType
                            }.GetFileToIntrdayImp(l_strStartDate);

                            for (int i = 0; i < invalidFiles.Length; i++)
                            {
                                Hashtable l_oHTable = new Hashtable(10);
                                // The file text is compressed and Base64 encoded, which is the
                                // REQUEST encoding that ImportStmt reverses with FromBase64String
                                // and UnzipInFile.
                                l_oHTable.Add("REQUEST", Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(invalidFiles[i].Item1))));
                                l_oHTable.Add("WORKGROUP", l_objUMAPIUser.Workgroup);
                                l_oHTable.Add("VPNAME", invalidFiles[i].Item2);
                                // The keys match the DTSSTMTJOB columns that ImportStmt reads
                                // back, including the STMTCONYINUITY spelling. Each job is JSON
                                // format with mode 0 and type 2, and its integrity and continuity
                                // values are 0.
                                l_oHTable.Add("STMTMODE", "0");
                                l_oHTable.Add("STMTTYPE", "2");
                                l_oHTable.Add("STMTFORMAT", "JSON");
                                l_oHTable.Add("STMTINTEGRITY", "0");
                                l_oHTable.Add("STMTCONYINUITY", "0");
                                // Profile and catalog come from the BKIMPORT entry that
                                // GetListOfWorkGroup stored for this workgroup.
                                l_oHTable.Add("JOBPROFILE", m_dicWidgetInfo[l_objUMAPIUser.Workgroup].DicoWidgetInfos["BKIMPORT"].Profile);
                                l_oHTable.Add("JOBCREATOR", l_objUMAPIUser.Code);
                                l_oHTable.Add("JOBCATALOG", m_dicWidgetInfo[l_objUMAPIUser.Workgroup].DicoWidgetInfos["BKIMPORT"].InitCatalog);

                                new DALLEMEX.IMPSTMT()
                                {
                                    DsnFi = l_objUMAPIUser.ActiveConnection,
                                    DsnFiType = l_iDsnFiType
                                }.RecordJob(l_oHTable);

                                // The event is set once per recorded file; an AutoResetEvent that
                                // is set several times before anyone waits still releases only one
                                // wait.
                                if (ShutdownStmtEventTask1.ContainsKey(l_objUMAPIUser.Workgroup))
                                {
                                    ShutdownStmtEventTask1[l_objUMAPIUser.Workgroup].Set();
                                }
                            }
                        }
                    }
                }
                else
                {
                    if (Debug)
                    {
                        Console.WriteLine("Tenant [" + p_strWorkGroup + "] not found in [" + l_strFilePath + "] file.");
                    }
                }

                // Released here on success; when a failure happens while the mutex is held, the
                // catch releases it instead.
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIntraday[p_strWorkGroup]).ReleaseMutex();
                }
                l_bGotMutex = false;
            }
            catch (Exception e)
            {
                // l_bGotMutex is still true only when the failure came after WaitOne and before
                // the normal release.
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIntraday[p_strWorkGroup]).ReleaseMutex();
                }

                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImpIntradayStmt(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }
                // Errors go to the event log in every mode, and also to the console in Debug mode.
                XRTSolutionServicesEventLogger.BkStmtLog.WriteLogError(l_strErrorMessage);
            }
            finally
            {
                // Fetched files are deleted unless Debug is on, whether the run succeeded or
                // failed.
                if (!Debug)
                {
                    for (int i = 0; i < invalidFiles.Length; i++)
                    {
                        if (File.Exists(invalidFiles[i].Item1))
                        {
                            File.Delete(invalidFiles[i].Item1);
                        }
                    }
                }
            }
        }

        //----------------------------------------------------------------------------
        // Import Statement
        //----------------------------------------------------------------------------
        public void ImportStmt(string p_strWorkGroup, ref bool p_blnContinue)
        {
            // Takes the oldest waiting job (JOBSTATUS 0) of the workgroup, claims it and runs it.
            // p_blnContinue turns true once a job row has been read, so the caller can call again
            // until no job is left; it is reset first so that a failure before the read reports no
            // more work.
            p_blnContinue = false;

            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;
            ADODB.Recordset l_objRecordSet = null;
            short l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE;
            string l_strJobId = "";
            string l_strRequest = "";
            string l_strRequestFile = "";
            string l_strProduct = "";
            string l_strJobCreator = "";
            string l_strJobCatalog = "";
            int l_iStmtMode = 0;
            int l_iStmtType = 0;
            int l_iStmtContinuity = 0;
            int l_iStmtIntegrity = 0;

            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            string l_strJobProfile = "";
            bool l_bGotMutex = false;

            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
                }

                l_objUMAPIUser = new UMAPILib.UMAPIUser();
                l_objUMAPIUser.Workgroup = p_strWorkGroup;
                l_objUMAPIUser.Code = StmtAsyncUser;

                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskI[p_strWorkGroup]).WaitOne();//Manage multithread

                l_objStmtConn.Open(l_objUMAPIUser.ActiveConnection, "", "", -1);
                // The DBMS Name property tells the server type: a name starting with Microsoft, in
                // any case, switches to SQL Server, and anything else keeps Oracle.
                if (((string)l_objStmtConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                    l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.SQLSERVER;

                l_objStmtCommand.ActiveConnection = l_objStmtConn;

                // Only the first row of this oldest-first result is used; later rows wait for the
                // next call.
                l_objStmtCommand.CommandText = "SELECT IDJOB,REQUEST,STMTMODE,STMTTYPE,STMTFORMAT,STMTINTEGRITY,STMTCONYINUITY,JOBCREATOR,JOBPROFILE,VPNAME,JOBCATALOG FROM DTSSTMTJOB WHERE JOBSTATUS = 0 AND WORKGROUP = '" + m_EscapeSql(p_strWorkGroup) + "' ORDER BY DATECREA ASC";

                l_objRecordSet = l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adOptionUnspecified));
                if (!l_objRecordSet.EOF)
                {
                    l_strRequest = l_objRecordSet["REQUEST"];
                    // Trailing padding is trimmed from the text columns used in later WHERE
                    // clauses and file names; REQUEST is kept as read because it is decoded as
                    // Base64.
                    l_strJobId = ((string)(l_objRecordSet["IDJOB"])).TrimEnd();
                    l_iStmtMode = (int)l_objRecordSet["STMTMODE"];
                    l_iStmtType = (int)l_objRecordSet["STMTTYPE"];
                    l_strJobCreator = ((string)(l_objRecordSet["JOBCREATOR"])).TrimEnd();
                    l_strJobProfile = ((string)(l_objRecordSet["JOBPROFILE"])).TrimEnd();
                    l_iStmtContinuity = (int)l_objRecordSet["STMTCONYINUITY"];
                    l_iStmtIntegrity = (int)l_objRecordSet["STMTINTEGRITY"];
                    l_strRequestFile = ((string)(l_objRecordSet["STMTFORMAT"])).TrimEnd();
                    l_strProduct = ((string)(l_objRecordSet["VPNAME"])).TrimEnd();
                    l_strJobCatalog = ((string)(l_objRecordSet["JOBCATALOG"])).TrimEnd();
                    p_blnContinue = true;
                }
                l_objRecordSet.Close();
                l_objRecordSet = null;

                //+ BUG 40283 MERGE WORKFLOW
                try
                {
                    // Status 1 marks the job as taken. A failure here is wrapped and rethrown, so
                    // the outer catch logs it and marks the job 3.
                    if (!String.IsNullOrWhiteSpace(l_strJobId))
                    {
                        l_objStmtCommand.CommandText = "UPDATE DTSSTMTJOB SET JOBSTATUS = 1 WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                        l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    }
                }
                catch (Exception e)
                {
                    string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                    if (Debug)
                    {
                        Console.WriteLine(l_strErrorMessage);
                    }
                    throw new Exception(l_strErrorMessage);
                }

                // The mutex is released before the long processing, so other threads can claim
                // other jobs of the workgroup in the meantime.
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskI[p_strWorkGroup]).ReleaseMutex();
                }

                l_bGotMutex = false;

                if (!string.IsNullOrEmpty(l_strJobId) && l_objUMAPIUser != null)
                {
                    if (Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(5) Workgroup {" + p_strWorkGroup + "} Job {" + l_strJobId + "} was handled.");
                    }
                    string l_strTraceFile = "";
                    string l_strErrorMessage = "";
                    string l_strJsonFile = "";
                    string l_strJsonOutFile = "";
                    string l_strFilePath = "";

                    try
                    {
                        Hashtable l_oHTable = new Hashtable(10);

                        // REQUEST is Base64 of compressed JSON; UnzipInFile writes it to a file
                        // named after the job and returns that path.
                        l_strJsonFile = JsonHelpers.UnzipInFile(Convert.FromBase64String(l_strRequest), l_strJobId, "in", true);
                        // Output paths are built from the job id in the temp folder, so each job
                        // has its own files.
                        l_strJsonOutFile = Path.GetTempPath() + l_strJobId + "_file.out";

                        l_oHTable.Add("IDJOB", l_strJobId);
                        l_oHTable.Add("STMTINFILE", l_strJsonFile);
                        l_oHTable.Add("STMTOUTFILE", l_strJsonOutFile);
                        l_oHTable.Add("STMTMODE", l_iStmtMode);
                        l_oHTable.Add("STMTTYPE", l_iStmtType);
                        l_oHTable.Add("STMTCONTINUITY", l_iStmtContinuity);
                        l_oHTable.Add("STMTINTEGRITY", l_iStmtIntegrity);
                        l_oHTable.Add("STMTFORMAT", l_strRequestFile);

                        // The resource key ends with the statement type, so type 2 reads
                        // Audit.Bkstmt.Stmtimp.type2, in the user's audit language.
                        string auditType = UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.type" + l_iStmtType, l_objUMAPIUser.GetAuditLanguageCulture());

                        DALLEMEX.IMPSTMT l_objStmtProcess = new DALLEMEX.IMPSTMT(m_objNavXmlWidget, l_strJobProfile, l_strJobCatalog, l_strJobCreator);
                        l_objStmtProcess.Debug = Debug;
                        l_objStmtProcess.DsnFiType = l_iDsnFiType;
                        l_objStmtProcess.DsnFi = l_objUMAPIUser.ActiveConnection;
                        l_objStmtProcess.Product = l_strProduct;

                        // Success is signalled only by an empty error string; the trace is filled
                        // in either case.
                        l_objStmtProcess.RunStmtFileToJson(l_oHTable, ref l_strTraceFile, ref l_strErrorMessage);

                        if (string.IsNullOrEmpty(l_strErrorMessage))
                        {
                            l_strFilePath = Path.GetTempPath() + l_strJobId + "_file.rpt";
                            // Runs only after a clean conversion. RunJsonToDatabase writes a
                            // report file at l_strFilePath, whose text, compressed and Base64
                            // encoded, becomes RESPONSE.
                            l_objStmtProcess.RunJsonToDatabase(l_oHTable, l_strFilePath);

                            string l_strResponse = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(l_strFilePath)));

                            //+ BUG 41153 WorkOflow
                            l_objStmtCommand.CommandText = "UPDATE DTSSTMTJOB SET JOBSTATUS = 2, JOBTRACE = ?, RESPONSE = ? WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                            // ADO binds ? placeholders by position, so the append order must
                            // follow the SQL: trace first, response second. Both parameters are
                            // removed after execution so the command holds no parameters once
                            // done.
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBTRACE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strTraceFile));
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RESPONSE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strResponse));

                            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                            l_objStmtCommand.Parameters.Delete("JOBTRACE");
                            l_objStmtCommand.Parameters.Delete("RESPONSE");

                            string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.EndTrtJob", l_objUMAPIUser.GetAuditLanguageCulture()), l_strJobId + " - " + auditType + " - " + l_strRequestFile);
                            l_objUMAPIUser.StmtImpAudit.AddStmtimpInfoLog(l_strAudit);

                            //- BUG 41153 WorkOflow
                        }
                        else
                        {
                            // Write result
                            l_objStmtCommand.CommandText = "UPDATE DTSSTMTJOB SET JOBSTATUS = 3, JOBTRACE = ?, JOBERROR = ? WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                            // Failure path: status 3 with the trace and the processor's error
                            // message, bound in the order of the placeholders.
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBTRACE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strTraceFile));
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strErrorMessage));

                            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                            l_objStmtCommand.Parameters.Delete("JOBTRACE");
                            l_objStmtCommand.Parameters.Delete("JOBERROR");

                            // The error audit entry uses the same job id, type text and format as
                            // the success entry, but the EndTrtJobWithError resource.
                            string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.EndTrtJobWithError", l_objUMAPIUser.GetAuditLanguageCulture()), l_strJobId + " - " + auditType + " - " + l_strRequestFile);
                            l_objUMAPIUser.StmtImpAudit.AddStmtimpErrorLog(l_strAudit);
                        }
                    }
                    catch (Exception e)
                    {
                        string l_strErrorMessage2 = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                        if (Debug)
                        {
                            Console.WriteLine(l_strErrorMessage2);
                        }
                        // Wrapped with thread and workgroup and rethrown; the outer catch then
                        // logs it and marks the job 3 through m_LogError.
                        throw new Exception(l_strErrorMessage2);
                    }
                    finally
                    {
                        // The job's temp files are removed unless Debug keeps them: the decoded
                        // input, the output file, the output file with .log appended, and the
                        // report file.
                        if (!Debug)
                        {
                            if (File.Exists(l_strJsonFile))
                            {
                                File.Delete(l_strJsonFile);
                            }
                            if (File.Exists(l_strJsonOutFile))
                            {
                                File.Delete(l_strJsonOutFile);
                            }
                            if (File.Exists(l_strJsonOutFile + ".log"))
                            {
                                File.Delete(l_strJsonOutFile + ".log");
                            }
                            if (File.Exists(l_strFilePath))
                            {
                                File.Delete(l_strFilePath);
                            }
                        }
                    }
                }
                else
                {
                    if (Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(6) Workgroup {" + p_strWorkGroup + "} There is no job available.");
                    }
                }
                //- BUG 40283 MERGE WORKFLOW
            }
            catch (Exception e)
            {
                // Any failure after the job id was read, including a wrapped inner one, ends here.
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskI[p_strWorkGroup]).ReleaseMutex();
                }

                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ImportStmt(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }
                XRTSolutionServicesEventLogger.BkStmtLog.WriteLogError(l_strErrorMessage);

                //+ BUG 44433
                if (!string.IsNullOrEmpty(l_strJobId))
                {
                    // Runs only when a job id was read, and in that case the user object exists
                    // because it is created before the select. The status is written over a new
                    // connection, independent of l_objStmtConn.
                    m_LogError(l_strJobId, l_strErrorMessage, l_objUMAPIUser.ActiveConnection, 3);
                }
                //- BUG 44433

                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    l_objStmtConn.Close();
            }
            finally
            {
                // Closes the connection if the catch did not already do so; checking State first
                // keeps a second close from being attempted.
                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_objStmtConn.Close();
                }
            }
        }


        //----------------------------------------------------------------------------
        // Purge Statement and Report
        //----------------------------------------------------------------------------
        public void DeleteStmtAndRpt(string p_strWorkGroup, int p_iStmtDeleteDays, int p_iRptDeleteDays, int p_iNtfDeleteDays, int p_iStsDeleteDays)
        {
            // Purges statements, reports, notifications and status messages older than the given
            // day counts, in one transaction under the workgroup's task V mutex. A day count of 0
            // or less skips that category.
            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;

            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            bool l_bGotMutex = false;

            int l_iTransacitonCount = 0;

            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DeleteStmtAndRpt(1) Workgroup {" + p_strWorkGroup + "} Start delete database.");
                }

                l_objUMAPIUser = new UMAPILib.UMAPIUser();
                l_objUMAPIUser.Workgroup = p_strWorkGroup;
                l_objUMAPIUser.Code = StmtAsyncUser;

                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskV[p_strWorkGroup]).WaitOne();//Manage multithread

                l_objStmtConn.Open(l_objUMAPIUser.ActiveConnection, "", "", -1);

                //begin transaction
                l_iTransacitonCount = l_objStmtConn.BeginTrans();

                // BeginTrans above returns the nesting level, which is non-zero once a transaction
                // is open. The catch uses this value to decide whether to roll back, and it is
                // reset to 0 after the commit.
                l_objStmtCommand.ActiveConnection = l_objStmtConn;

                // The cutoff is now minus the day count, so 30 deletes rows stamped at or before
                // the same moment 30 days ago. The subquery makes the delete all or nothing: if
                // DTSREPORT holds any report of type 201, no statement row is deleted.
                if (p_iStmtDeleteDays > 0)
                {
                    l_objStmtCommand.CommandText = "DELETE FROM DTSACCTSTMT_STATEMENT WHERE OPENINGBALANCEDATETIME <= ? AND (SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE = 201) = 0";
                    l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("OPENINGBALANCEDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.Now.AddDays(-p_iStmtDeleteDays)));
                    l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    // Parameters are removed from the last index down, which keeps each remaining
                    // index valid, so the next statement starts from an empty parameter list.
                    for (int i = l_objStmtCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        l_objStmtCommand.Parameters.Delete(i);
                    }
                }

                if (p_iRptDeleteDays > 0)
                {
                    // Same pattern for reports, held back by any DTSREPORT row of type 202.
                    l_objStmtCommand.CommandText = "DELETE FROM DTSACCTRPT_REPORT WHERE CREATIONDATETIME <= ? AND (SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE = 202) = 0";
                    l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.Now.AddDays(-p_iRptDeleteDays)));
                    l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    for (int i = l_objStmtCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        l_objStmtCommand.Parameters.Delete(i);
                    }
                }

                if (p_iNtfDeleteDays > 0)
                {
                    // Same pattern for notifications, held back by any DTSREPORT row of type 203.
                    l_objStmtCommand.CommandText = "DELETE FROM DTSACCTNTF_NOTIFICATION WHERE CREATIONDATETIME <= ? AND (SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE = 203) = 0";
                    l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.Now.AddDays(-p_iNtfDeleteDays)));
                    l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    for (int i = l_objStmtCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        l_objStmtCommand.Parameters.Delete(i);
                    }
                }

                if (p_iStsDeleteDays > 0)
                {
                    // Same pattern for status messages, held back by any DTSREPORT row of type
                    // 204.
                    l_objStmtCommand.CommandText = "DELETE FROM DTSACCTSTATUS_MESSAGE WHERE CREATIONDATETIME <= ? AND (SELECT COUNT(*) FROM DTSREPORT WHERE RPTTYPE = 204) = 0";
                    l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("CREATIONDATETIME", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, 0, DateTime.Now.AddDays(-p_iStsDeleteDays)));
                    l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    for (int i = l_objStmtCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        l_objStmtCommand.Parameters.Delete(i);
                    }
                }

                //commit transaction
                l_objStmtConn.CommitTrans();
                l_iTransacitonCount = 0;

                // The mutex is released only after the commit, so all four deletes run together
                // under it.
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskV[p_strWorkGroup]).ReleaseMutex();
                }
                l_bGotMutex = false;

                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DeleteStmtAndRpt(2) Workgroup {" + p_strWorkGroup + "} End delete database.");
                }
            }
            catch (Exception e)
            {
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskV[p_strWorkGroup]).ReleaseMutex();
                }
                // In this method the message is only shown on the console in Debug mode; it is not
                // sent to the event log.
                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DeleteStmtAndRpt(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }

                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    // Rolls back only a transaction that was opened and not yet committed, so a
                    // failure in any of the four deletes also undoes the earlier ones.
                    if (l_iTransacitonCount != 0)
                    {
                        l_objStmtConn.RollbackTrans();
                    }
                    l_objStmtConn.Close();
                }
            }
            finally
            {
                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_objStmtConn.Close();
                }
            }
        }

        //----------------------------------------------------------------------------
        // Demat Import Report
        //----------------------------------------------------------------------------
        public void DematImpReportStmt(string p_strWorkGroup, ref bool p_blnContinue)
        {
            // Passes the response of one finished import job (status 2) that has no DTSSTMTIMPRPT
            // row yet to the processor's DematImpReportStmt. p_blnContinue turns true as soon as
            // any candidate row is read, even when all candidates turn out to be claimed by other
            // threads.
            p_blnContinue = false;

            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;
            ADODB.Recordset l_objRecordSet = null;
            short l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE;

            string l_strResponse = "";
            string l_strResponseFile = "";
            string l_strJobId = "";

            int l_iStmtIntegrity = 0;
            int l_iStmtContinuity = 0;

            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            bool l_bGotMutex = false;

            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DematImpReportStmt(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
                }

                l_objUMAPIUser = new UMAPILib.UMAPIUser();
                l_objUMAPIUser.Workgroup = p_strWorkGroup;
                l_objUMAPIUser.Code = StmtAsyncUser;

                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskIV[p_strWorkGroup]).WaitOne();//Manage multithread

                l_objStmtConn.Open(l_objUMAPIUser.ActiveConnection, "", "", -1);
                if (((string)l_objStmtConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                    l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.SQLSERVER;

                l_objStmtCommand.ActiveConnection = l_objStmtConn;

                // Candidates are the workgroup's finished jobs not yet present in DTSSTMTIMPRPT,
                // oldest first; the loop below walks them while the task IV mutex is held.
                l_objStmtCommand.CommandText = "SELECT RESPONSE,IDJOB,STMTINTEGRITY,STMTCONYINUITY FROM DTSSTMTJOB WHERE IDJOB NOT IN (SELECT IDJOB FROM DTSSTMTIMPRPT WHERE WORKGROUP = '" + m_EscapeSql(p_strWorkGroup) + "') AND JOBSTATUS = 2 AND WORKGROUP = '" + m_EscapeSql(p_strWorkGroup) + "' ORDER BY DATECREA ASC";

                l_objRecordSet = l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adOptionUnspecified));
                while (!l_objRecordSet.EOF)
                {
                    l_strResponse = l_objRecordSet["RESPONSE"];
                    l_strJobId = ((string)(l_objRecordSet["IDJOB"])).TrimEnd(); // Mandatory because IDJOB is Nchar(36)
                    l_iStmtIntegrity = (int)l_objRecordSet["STMTINTEGRITY"];
                    l_iStmtContinuity = (int)l_objRecordSet["STMTCONYINUITY"];
                    p_blnContinue = true;

                    // A job already in the claim list is skipped. The first free job is claimed by
                    // this thread, which first gives up its previous claim, and the loop stops
                    // there. Trace: thread 7 claimed job A earlier. If A now has its DTSSTMTIMPRPT
                    // row, it is no longer listed, free job B is claimed, and A's claim is
                    // dropped. If A is still listed, the else branch drops A and the walk goes on
                    // to B.
                    DematImpRpt l_oLock = m_dicoDematImpRpt[p_strWorkGroup].Find(o => o.idjob == l_strJobId);
                    if (l_oLock == null)
                    {
                        // Because a thread removes its old claim before adding a new one, each
                        // thread holds at most one claim per workgroup, and Find returns it.
                        DematImpRpt l_oPrevLock = m_dicoDematImpRpt[p_strWorkGroup].Find(o => o.owner == Thread.CurrentThread.ManagedThreadId); // get lock done by us
                        if (l_oPrevLock != null)
                        {
                            m_dicoDematImpRpt[p_strWorkGroup].Remove(l_oPrevLock); // release previous lock done by us
                        }

                        DematImpRpt l_objDematImpRpt = new DematImpRpt()
                        {
                            idjob = l_strJobId,
                            owner = Thread.CurrentThread.ManagedThreadId
                        };
                        m_dicoDematImpRpt[p_strWorkGroup].Add(l_objDematImpRpt); // set a new lock
                        break;
                    }
                    else
                    {
                        // Meeting its own older claim again means the report of that job is not in
                        // DTSSTMTIMPRPT yet, so the claim is dropped and the job may be taken
                        // again at a later pass.
                        if (l_oLock.owner == Thread.CurrentThread.ManagedThreadId)
                        {
                            m_dicoDematImpRpt[p_strWorkGroup].Remove(l_oLock); // release lock done by us
                        }
                    }

                    // Cleared so that a skipped row leaves no response behind; only the break path
                    // keeps one.
                    l_strResponse = "";
                    l_objRecordSet.MoveNext();
                }
                l_objRecordSet.Close();
                l_objRecordSet = null;

                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIV[p_strWorkGroup]).ReleaseMutex();
                }
                l_bGotMutex = false;

                try
                {
                    // An empty response means there was no candidate, or every candidate was
                    // claimed.
                    if (!string.IsNullOrWhiteSpace(l_strResponse))
                    {
                        DALLEMEX.IMPSTMT l_objStmtProcess = new DALLEMEX.IMPSTMT();
                        l_objStmtProcess.Debug = Debug;
                        l_objStmtProcess.DsnFiType = l_iDsnFiType;
                        l_objStmtProcess.DsnFi = l_objUMAPIUser.ActiveConnection;

                        // The response is decoded into a file named after the job and marked
                        // impresp, then passed on with the job's integrity and continuity values.
                        l_strResponseFile = JsonHelpers.UnzipInFile(Convert.FromBase64String(l_strResponse), l_strJobId, "impresp", true);

                        l_objStmtProcess.DematImpReportStmt(l_strResponseFile, l_strJobId, p_strWorkGroup, l_iStmtIntegrity, l_iStmtContinuity);
                    }
                    else
                    {
                        if (Debug)
                        {
                            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DematImpReportStmt(6) Workgroup {" + p_strWorkGroup + "} There is no job available.");
                        }
                    }
                }
                catch (Exception e)
                {
                    string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DematImpReportStmt(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                    if (Debug)
                    {
                        Console.WriteLine(l_strErrorMessage);
                    }
                    // Wrapped with thread and workgroup and rethrown to the outer catch, which
                    // logs it.
                    throw new Exception(l_strErrorMessage);
                }
            }
            catch (Exception e)
            {
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIV[p_strWorkGroup]).ReleaseMutex();
                }

                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DematImpReportStmt(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }
                // No job status is changed on failure; the thread's claim stays until its next
                // pass meets the job again or claims another.
                XRTSolutionServicesEventLogger.BkStmtLog.WriteLogError(l_strErrorMessage);
            }
            finally
            {
                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_objStmtConn.Close();
                }
            }
        }

        //----------------------------------------------------------------------------
        // Create Report Job
        //----------------------------------------------------------------------------
        public void CreateRptJobStmt(string p_strWorkGroup, ref bool p_blnContinue)
        {
            // Creates at most one waiting report job (status 0) in DTSSTMTRPTJOB, for a report
            // that has no waiting or running job in this workgroup. p_blnContinue is true when
            // such a report was found, so the caller can repeat until every eligible report has a
            // job.
            p_blnContinue = false;
            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;
            ADODB.Recordset l_objRecordSet = null;

            int l_iRptId = 0;
            short l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE;
            string l_strVpName = "";
            
            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            bool l_bGotMutex = false;
            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreateRptJobStmt(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
                }

                l_objUMAPIUser = new UMAPILib.UMAPIUser();
                l_objUMAPIUser.Workgroup = p_strWorkGroup;
                l_objUMAPIUser.Code = StmtAsyncUser;

                // The select and the insert both run under the task III mutex, so two callers
                // cannot create jobs for the same report at once.
                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskIII[p_strWorkGroup]).WaitOne();//Manage multithread

                l_objStmtConn.Open(l_objUMAPIUser.ActiveConnection, "", "", -1);
                if (((string)l_objStmtConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                    l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.SQLSERVER;

                l_objStmtCommand.ActiveConnection = l_objStmtConn;

                string l_strRptFilter = "";
                UMAPILib.PasswordPolicyWeb objUMPPolicy = new UMAPILib.PasswordPolicyWeb(l_objUMAPIUser);
                // With bank report activated in the password policy, only reports with RPTSTATUS 1
                // qualify.
                if (objUMPPolicy.ActivateBankreport)
                {
                    l_strRptFilter = " AND DTSREPORT.RPTSTATUS = 1";
                }

                // DTSCANRUNRPT must also return 1. SQL Server calls a scalar user function with
                // its schema, hence the dbo. prefix there. For SQL Server with bank report on, the
                // filter reads: AND DTSREPORT.RPTSTATUS = 1 AND dbo.DTSCANRUNRPT(DTSREPORT.RPTID)
                // = 1.
                if (l_iDsnFiType == (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE)
                {
                    l_strRptFilter += " AND DTSCANRUNRPT(DTSREPORT.RPTID) = 1";
                }
                else
                {
                    l_strRptFilter += " AND dbo.DTSCANRUNRPT(DTSREPORT.RPTID) = 1";
                }

                // There is no ORDER BY, so the database decides which eligible report comes first;
                // only that row is used.
                l_objStmtCommand.CommandText = "SELECT DTSREPORT.RPTID, DTSREPORT.RPTVPNAME FROM DTSREPORT WHERE DTSREPORT.RPTID NOT IN (SELECT DTSSTMTRPTJOB.RPTID FROM DTSSTMTRPTJOB WHERE DTSSTMTRPTJOB.JOBSTATUS IN (0,1) AND DTSSTMTRPTJOB.WORKGROUP = '" + m_EscapeSql(p_strWorkGroup) + "')" + l_strRptFilter;
                l_objRecordSet = l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adOptionUnspecified));
                if (!l_objRecordSet.EOF)
                {
                    l_iRptId = (int)l_objRecordSet["RPTID"];
                    l_strVpName = (string)l_objRecordSet["RPTVPNAME"];
                    p_blnContinue = true;
                }
                l_objRecordSet.Close();
                l_objRecordSet = null;

                // A found RPTID of 0 or less still sets p_blnContinue but inserts nothing.
                if (l_iRptId > 0)
                {
                    // The job id is a new GUID in upper case. DATECREA takes the server time,
                    // which sets the oldest-first order that ExecRptJobStmt uses.
                    l_objStmtCommand.CommandText = "INSERT INTO DTSSTMTRPTJOB (IDJOB,RPTID,JOBSTATUS,DATECREA,WORKGROUP,VPNAME) VALUES ('" + System.Guid.NewGuid().ToString().ToUpper() + "'," + l_iRptId + ",0,{fn now()},'" + m_EscapeSql(p_strWorkGroup) + "','" + m_EscapeSql(l_strVpName) + "')";
                    l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                }

                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIII[p_strWorkGroup]).ReleaseMutex();
                }
                l_bGotMutex = false;
            }
            catch (Exception e)
            {
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskIII[p_strWorkGroup]).ReleaseMutex();
                }

                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] CreateRptJobStmt(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }
                XRTSolutionServicesEventLogger.BkStmtLog.WriteLogError(l_strErrorMessage);
            }
            finally
            {
                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_objStmtConn.Close();
                }
            }
        }

        //----------------------------------------------------------------------------
        // Exec Report Job
        //----------------------------------------------------------------------------
        public void ExecRptJobStmt(string p_strWorkGroup, ref bool p_blnContinue)
        {
            // Takes the oldest waiting report job of the workgroup and marks it running with
            // STARTJOB. It then runs the report export and stores the output as RESPONSE with
            // status 2, or the error with status 3; ENDJOB is stamped in both cases.
            p_blnContinue = false;
            ADODB.Connection l_objStmtConn = new ADODB.Connection();
            ADODB.Command l_objStmtCommand = new ADODB.Command();
            Object l_objRowAffected = Type.Missing;
            ADODB.Recordset l_objRecordSet = null;

            string l_strRequest = "";
            string l_strJobId = "";
            int l_iRptId = 0;
            short l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.ORACLE;
            string l_strVpName = "";
           
            UMAPILib.UMAPIUser l_objUMAPIUser = null;
            bool l_bGotMutex = false;

            try
            {
                if (Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(1) Workgroup {" + p_strWorkGroup + "} Try to handle a job.");
                }

                l_objUMAPIUser = new UMAPILib.UMAPIUser();
                l_objUMAPIUser.Workgroup = p_strWorkGroup;
                l_objUMAPIUser.Code = StmtAsyncUser;

                // The select and the claim happen under the task II mutex, which is released
                // before the export runs.
                l_bGotMutex = ((System.Threading.Mutex)m_mutexHndTaskII[p_strWorkGroup]).WaitOne();//Manage multithread

                l_objStmtConn.Open(l_objUMAPIUser.ActiveConnection, "", "", -1);
                if (((string)l_objStmtConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                    l_iDsnFiType = (short)DALLEMEX.IMPSTMT.BASETYPE.SQLSERVER;

                l_objStmtCommand.ActiveConnection = l_objStmtConn;

                l_objStmtCommand.CommandText = "SELECT IDJOB,REQUEST,RPTID,VPNAME FROM DTSSTMTRPTJOB WHERE JOBSTATUS = 0 AND WORKGROUP = '" + m_EscapeSql(p_strWorkGroup) + "' ORDER BY DATECREA ASC";
                l_objRecordSet = l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adOptionUnspecified));
                if (!l_objRecordSet.EOF)
                {
                    // REQUEST and RPTID may be null in DTSSTMTRPTJOB; a null value leaves the
                    // empty string or 0 in place.
                    if (!Convert.IsDBNull(l_objRecordSet["REQUEST"]))
                    {
                        l_strRequest = (string)l_objRecordSet["REQUEST"];
                    }
                    l_strJobId = ((string)(l_objRecordSet["IDJOB"])).TrimEnd(); // Mandatory because IDJOB is Nchar(36)

                    if (!Convert.IsDBNull(l_objRecordSet["RPTID"]))
                    {
                        l_iRptId = (int)l_objRecordSet["RPTID"];
                    }
                    l_strVpName = ((string)(l_objRecordSet["VPNAME"])).TrimEnd();
                    p_blnContinue = true;
                }
                l_objRecordSet.Close();
                l_objRecordSet = null;

                //+ BUG 40283 MERGE WORKFLOW
                try
                {
                    if (!string.IsNullOrWhiteSpace(l_strJobId))
                    {
                        l_objStmtCommand.CommandText = "UPDATE DTSSTMTRPTJOB SET JOBSTATUS = 1 , STARTJOB = {fn now()} WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                        l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                    }
                }
                catch (Exception e)
                {
                    string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(3) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                    if (Debug)
                    {
                        Console.WriteLine(l_strErrorMessage);
                    }
                    throw new Exception(l_strErrorMessage);
                }

                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
                }
                l_bGotMutex = false;

                if (!string.IsNullOrEmpty(l_strJobId) && l_objUMAPIUser != null)
                {
                    if (Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(5) Workgroup {" + p_strWorkGroup + "} Job {" + l_strJobId + "} was handled.");
                    }
                    string l_strTraceFile = "";
                    string l_strErrorMessage = "";
                    string l_strRptFile = "";
                    int l_filetype = 0;
                    int numberrpt = 0;
                    int rpttype = 0;
                    int rptid = 0;

                    try
                    {
                        Hashtable l_oHTable = new Hashtable(10);

                        // Base output path. The export sets l_filetype, rptid, numberrpt and
                        // rpttype through its ref arguments.
                        l_strRptFile = Path.GetTempPath() + l_strJobId + "_file.out";

                        l_oHTable.Add("IDJOB", l_strJobId);
                        l_oHTable.Add("STMTOUTFILE", l_strRptFile);
                        l_oHTable.Add("RPTID", l_iRptId);

                        DALLEMEX.IMPSTMT l_objStmtProcess = new DALLEMEX.IMPSTMT();
                        l_objStmtProcess.Debug = Debug;
                        l_objStmtProcess.DsnFiType = l_iDsnFiType;
                        l_objStmtProcess.DsnFi = l_objUMAPIUser.ActiveConnection;
                        l_objStmtProcess.Product = l_strVpName;

                        l_objStmtProcess.RunRptExpStmt(l_oHTable, ref l_strTraceFile, ref l_strErrorMessage, ref l_filetype, ref rptid, ref numberrpt, ref rpttype);

                        if (string.IsNullOrEmpty(l_strErrorMessage))
                        {
                            string l_strResponse = "";
                            // With file type 1, the output is read from the base path plus .pdf,
                            // packed by ZipInFile, and the archive's bytes become RESPONSE in
                            // Base64. Other types are read as text and compressed with Zip. A
                            // missing file leaves RESPONSE empty.
                            if (l_filetype == 1)
                            {
                                l_strRptFile = l_strRptFile + ".pdf";
                                if (File.Exists(l_strRptFile))
                                {
                                    l_strResponse = Convert.ToBase64String(File.ReadAllBytes(JsonHelpers.ZipInFile(new List<string> { l_strRptFile })));
                                }
                            }
                            else
                            {
                                if (File.Exists(l_strRptFile))
                                {
                                    l_strResponse = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(l_strRptFile)));
                                }

                                //+ BUG VISION 65765 - MERGE ACS
                                if (rpttype == (int)DTSSTMTREPORTS.BKREPORT.ATY.ACC)
                                {
                                    string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.NbrDelAcct", l_objUMAPIUser.GetAuditLanguageCulture()), numberrpt);
                                    l_objUMAPIUser.StmtAccAudit.AddStmtaccInfoLog(l_strAudit);
                                }
                                else if (rpttype == (int)DTSSTMTREPORTS.BKREPORT.ATY.INTRA)
                                {
                                    string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.NbrDelRpt", l_objUMAPIUser.GetAuditLanguageCulture()), numberrpt);
                                    l_objUMAPIUser.StmtIntraAudit.AddStmtintraInfoLog(l_strAudit);
                                }
                                else if (rpttype == (int)DTSSTMTREPORTS.BKREPORT.ATY.NTF)
                                {
                                    string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.NbrDelNtf", l_objUMAPIUser.GetAuditLanguageCulture()), numberrpt);
                                    l_objUMAPIUser.StmtOpeAudit.AddStmtopeInfoLog(l_strAudit);
                                }
                                else if (rpttype == (int)DTSSTMTREPORTS.BKREPORT.ATY.STS)
                                {
                                    string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.NbrDelSts", l_objUMAPIUser.GetAuditLanguageCulture()), numberrpt);
                                    l_objUMAPIUser.StmtStatusAudit.AddStmtstatusInfoLog(l_strAudit);
                                }
                                //-BUG VISION 65765 - MERGE ACS
                            }

                            //+ BUG 41153 WorkOflow
                            l_objStmtCommand.CommandText = "UPDATE DTSSTMTRPTJOB SET JOBSTATUS = 2, ENDJOB = {fn now()}, JOBTRACE = ?, RESPONSE = ?, RPTFORMAT = ?, RPTLCID = ? WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBTRACE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strTraceFile));
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RESPONSE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strResponse));
                            // RPTFORMAT and RPTLCID are numeric with precision 5 and scale 0, so
                            // whole values up to 99999. Indexes 2 and 3 point at them only because
                            // the command holds no other parameters before these four appends.
                            // RPTLCID receives the rptid value returned by the export.
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, l_filetype));
                            l_objStmtCommand.Parameters[2].NumericScale = 0; l_objStmtCommand.Parameters[2].Precision = 5;
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, rptid));
                            l_objStmtCommand.Parameters[3].NumericScale = 0; l_objStmtCommand.Parameters[3].Precision = 5;

                            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                            l_objStmtCommand.Parameters.Delete("JOBTRACE");
                            l_objStmtCommand.Parameters.Delete("RESPONSE");
                            l_objStmtCommand.Parameters.Delete("RPTFORMAT");
                            l_objStmtCommand.Parameters.Delete("RPTLCID");

                            string l_strAuditEnd = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.EndTrtJob", l_objUMAPIUser.GetAuditLanguageCulture()), l_strJobId + " - RptId(" + l_iRptId.ToString() + ")");
                            l_objUMAPIUser.StmtImpAudit.AddStmtimpInfoLog(l_strAuditEnd);
                            //- BUG 41153 WorkOflow
                        }
                        else
                        {
                            // Write result
                            l_objStmtCommand.CommandText = "UPDATE DTSSTMTRPTJOB SET JOBSTATUS = 3, ENDJOB = {fn now()}, JOBTRACE = ?, JOBERROR = ?, RPTFORMAT = ?, RPTLCID = ? WHERE IDJOB = '" + m_EscapeSql(l_strJobId) + "'";
                            // Failure path: the same four placeholders, with JOBERROR in place of
                            // RESPONSE, again appended in SQL order.
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBTRACE", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strTraceFile));
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("JOBERROR", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, int.MaxValue, l_strErrorMessage));
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RPTFORMAT", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, l_filetype));
                            l_objStmtCommand.Parameters[2].NumericScale = 0; l_objStmtCommand.Parameters[2].Precision = 5;
                            l_objStmtCommand.Parameters.Append(l_objStmtCommand.CreateParameter("RPTLCID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, rptid));
                            l_objStmtCommand.Parameters[3].NumericScale = 0; l_objStmtCommand.Parameters[3].Precision = 5;

                            l_objStmtCommand.Execute(out l_objRowAffected, Missing.Value, (int)(ADODB.ExecuteOptionEnum.adExecuteNoRecords));
                            l_objStmtCommand.Parameters.Delete("JOBTRACE");
                            l_objStmtCommand.Parameters.Delete("JOBERROR");
                            l_objStmtCommand.Parameters.Delete("RPTFORMAT");
                            l_objStmtCommand.Parameters.Delete("RPTLCID");

                            string l_strAudit = String.Format(UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtimp.EndTrtJobWithError", l_objUMAPIUser.GetAuditLanguageCulture()), l_strJobId + " - RptId(" + l_iRptId.ToString() + ")");
                            l_objUMAPIUser.StmtImpAudit.AddStmtimpErrorLog(l_strAudit);
                        }
                    }
                    catch (Exception e)
                    {
                        string l_strErrorMessage2 = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                        if (Debug)
                        {
                            Console.WriteLine(l_strErrorMessage2);
                        }
                        throw new Exception(l_strErrorMessage2);
                    }
                    finally
                    {
                        // Only the path held in l_strRptFile is removed; for file type 1, that is
                        // the .pdf path set above.
                        if (!Debug)
                        {
                            if (File.Exists(l_strRptFile))
                            {
                                File.Delete(l_strRptFile);
                            }
                        }
                    }
                }
                else
                {
                    if (Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(6) Workgroup {" + p_strWorkGroup + "} There is no job available.");
                    }
                }
                //- BUG 40283 MERGE WORKFLOW
            }
            catch (Exception e)
            {
                if (l_bGotMutex)
                {
                    ((System.Threading.Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
                }

                string l_strErrorMessage = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecRptJobStmt(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]";
                if (Debug)
                {
                    Console.WriteLine(l_strErrorMessage);
                }
                XRTSolutionServicesEventLogger.BkStmtLog.WriteLogError(l_strErrorMessage);

                //+ BUG 44689
                if (!string.IsNullOrEmpty(l_strJobId))
                {
                    // Marks the job 3 and stamps ENDJOB over a fresh connection, and only when a
                    // job id had been read.
                    m_LogErrorRpt(l_strJobId, l_strErrorMessage, l_objUMAPIUser.ActiveConnection, 3);
                }
                //- BUG 44689
            }
            finally
            {
                if (l_objStmtConn != null && l_objStmtConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_objStmtConn.Close();
                }
            }
        }
    }
}

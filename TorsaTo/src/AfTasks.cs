using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web.Script.Serialization;

namespace TorsaTo
{
    /// <summary>
    /// Anti-fraud workers of the bank files, per workgroup. A bank file dropped in the folder of an active workflow
    /// (afbkfileroot\&lt;workgroup&gt;&lt;BASEFOLDER&gt;\&lt;FMTFORMAT&gt;) goes through :
    /// - Task1 ExecDematBankFile : stored in DTSAFBANKFILE (FILECONTENT in LZMA), status 10, its transactions read by
    ///   the format engine into DTSAFBANKFILECP;
    /// - Task2 AssosBankFileAndProc : tied to its workflow's control procedure (DTSAFPROC_EXEC, DTSAFPROC_EXEC_HST)
    ///   with one DTSAFJOB control per task, run by PayTasks.ExecuteValidPay, status 18 (19/20/21 once controlled);
    ///   without anti-fraud control it is available at once, status 11;
    /// - Task3 ExecPostBankFile / Task4 ExecAutomate : carried on by the workflow's post-control (POSTCTRL, via
    ///   MANAGEFILE.EndWorkFlow : 15, 16, 17 or 24) when no user decision is awaited;
    /// - Task5 DeleteBankFile : purged once its workflow is over and it is older than the given days;
    /// - Task6 ExecNotification : the files which await a user are notified in the anti-fraud event log.
    /// </summary>
    public class AfTasks
    {
        #region Statics
        /// <summary>
        /// Display the service debug messages if true
        /// </summary>
        public static Boolean Debug = false;

        /// <summary>
        /// Asynchronous user name
        /// </summary>
        public static string AfAsyncUser = "";

        /// <summary>
        /// Root folder of the bank files
        /// </summary>
        public static string AfBkfileRoot = "";

        /// <summary>
        /// Default widget model of the tenants : {"defaultwidgetmodel":[{tenant,model,initcatalog}]}
        /// </summary>
        public static string DefaultWidgetModel = "";

        /// <summary>
        /// Events of the AF tasks per workgroup
        /// </summary>
        public static Dictionary<string, AutoResetEvent> ShutdownAfEventTask1 = new Dictionary<string, AutoResetEvent>();
        public static Dictionary<string, AutoResetEvent> ShutdownAfEventTask2 = new Dictionary<string, AutoResetEvent>();
        public static Dictionary<string, AutoResetEvent> ShutdownAfEventTask4 = new Dictionary<string, AutoResetEvent>();

        /// <summary>
        /// Events of the payment task III (control of the transactions) per workgroup
        /// </summary>
        public static Dictionary<string, AutoResetEvent> ShutdownPayEventTask3 = new Dictionary<string, AutoResetEvent>();

        /// <summary>
        /// Store the mutex handle for the tasks I to VI
        /// </summary>
        private static Hashtable m_mutexHndTaskI = new Hashtable(50);
        private static Hashtable m_mutexHndTaskII = new Hashtable(50);
        private static Hashtable m_mutexHndTaskIII = new Hashtable(50);
        private static Hashtable m_mutexHndTaskIV = new Hashtable(50);
        private static Hashtable m_mutexHndTaskV = new Hashtable(50);
        private static Hashtable m_mutexHndTaskVI = new Hashtable(50);

        /// <summary>
        /// Widget profile and init catalog of each workgroup (JOBPROFILE, JOBCATALOG of its bank files)
        /// </summary>
        private static Dictionary<string, string[]> m_dicWidgetInfo = new Dictionary<string, string[]>();

        /// <summary>
        /// Date of the last notification pass of each workgroup
        /// </summary>
        private static Dictionary<string, DateTime> m_dicLastNotification = new Dictionary<string, DateTime>();

        /// <summary>
        /// Transport workgroup
        /// </summary>
        private static string m_strTransportWorkgroup = null;

        /// <summary>
        /// Statuses of the bank files whose workflow is over
        /// </summary>
        private const string _BANKFILE_ENDED_STATUS_ = "13,14,15,16,17,21,24";

        /// <summary>
        /// Task type of the control made by Trustpair, the other controls are made by the rules (SAGE)
        /// </summary>
        private const int _TASKTYPE_TRUSTPAIR_ = 1001;

        /// <summary>
        /// Columns of DTSAFBANKFILECP read from the transactions of a bank file
        /// </summary>
        private static readonly string[] m_arrCpColumns = { "POSITION", "HPNUM", "CTL_REF_TRANS", "CTL_CPTDEBIT", "CTL_DEVISE", "CTL_MONTANT", "CTL_EXEC_DATE", "CTL_URGENT",
                                                            "DEBTOR_NAME", "DEBTOR_ACCOUNT", "DEBTOR_BANK_BIC", "DEBTOR_MOTIF", "CREDITOR_NAME", "CREDITOR_ACCOUNT", "CTL_CPTCREDIT",
                                                            "CREDITOR_BANK_NAME", "CREDITOR_MOTIF", "CREDITOR_COUNTRY", "CREDITOR_BANK_BIC", "CREDITOR_BANK_COUNTRY",
                                                            "FEES_IMPUTATION", "LOCALACCOUNTID", "MOTIF_ECO" };

        /// <summary>
        /// One entry of the DefaultWidgetModel JSON.
        /// </summary>
        private class defaultwidgetmodel
        {
            public string tenant { get; set; }

            public string model { get; set; }

            public string initcatalog { get; set; }
        }

        private class WidgetDefaultModelList
        {
            public List<defaultwidgetmodel> defaultwidgetmodel { get; set; }
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Default constructor
        /// </summary>
        public AfTasks()
        {
            // Initialization of transport workgroup global variable
            if (m_strTransportWorkgroup == null)
            {
                string l_strWorkgroupTransport = "";
                Microsoft.Win32.RegistryKey l_oKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\BCP\Setting", false);
                if (l_oKey != null)
                {
                    object l_oValue = l_oKey.GetValue("Workgroup");
                    if (l_oValue != null)
                    {
                        l_strWorkgroupTransport = l_oValue.ToString();
                    }
                    l_oKey.Close();
                }
                m_strTransportWorkgroup = l_strWorkgroupTransport;
            }
        }
        #endregion

        #region Workgroups
        /// <summary>
        /// Get the list of work groups.
        /// </summary>
        /// <param name="p_oWkGrp">Generic list of work groups</param>
        /// <param name="p_strAfWorkGrpException">Workgroups left out, as "[WG1][WG2]"</param>
        public static void GetListOfWorkGroup(ref List<string> p_oWkGrp, string p_strAfWorkGrpException)
        {
            try
            {
                if (AfTasks.Debug)
                {
                    Console.WriteLine("Start GetListOfWorkGroup For Antifraud.");
                }
                remoteclient.CDComXDLO l_oRemoteLogin = new remoteclient.CDComXDLO();
                remoteclient.IXDLOCOM l_oXDLO = l_oRemoteLogin.GetRemoteXDLO();
                remoteclient.IDataLinksGroups l_oXDLG = l_oXDLO.GetDLGroups();
                // The groups collection is 1-based.
                for (int l_iCount = l_oXDLG.Count, i = 0; i < l_iCount; i++)
                {
                    if (!p_strAfWorkGrpException.Contains("[" + l_oXDLG[i + 1].Name + "]"))
                    {
                        if (AfTasks.Debug)
                        {
                            Console.WriteLine("-->" + l_oXDLG[i + 1].Name);
                        }
                        p_oWkGrp.Add(l_oXDLG[i + 1].Name);
                        if (!m_mutexHndTaskI.ContainsKey(l_oXDLG[i + 1].Name))
                        {
                            m_mutexHndTaskI.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T1_" + i.ToString()));
                            m_mutexHndTaskII.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T2_" + i.ToString()));
                            m_mutexHndTaskIII.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T3_" + i.ToString()));
                            m_mutexHndTaskIV.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T4_" + i.ToString()));
                            m_mutexHndTaskV.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T5_" + i.ToString()));
                            m_mutexHndTaskVI.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAF_MUTEX_T6_" + i.ToString()));
                        }
                        lock (m_dicLastNotification)
                        {
                            m_dicLastNotification[l_oXDLG[i + 1].Name] = DateTime.Now;
                        }
                    }
                }
                l_oXDLO.CloseSession();
                if (AfTasks.Debug)
                {
                    Console.WriteLine("End GetListOfWorkGroup For Antifraud.");
                }
            }
            catch (Exception exc)
            {
                if (AfTasks.Debug)
                {
                    Console.WriteLine("GetListOfWorkGroup error : HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
                }
            }
        }

        /// <summary>
        /// Widget profile and init catalog of the workgroup : the tenant's entry of DefaultWidgetModel when the
        /// workgroup has one data link or more than two, the first product link found when it has two (as the
        /// statement tasks), SELFWORKING and "" otherwise. Read once per workgroup, the host setting
        /// DefaultWidgetModel after the workers start.
        /// </summary>
        private static string[] m_GetWidgetInfo(string p_strWorkGroup)
        {
            lock (m_dicWidgetInfo)
            {
                if (m_dicWidgetInfo.ContainsKey(p_strWorkGroup))
                {
                    return m_dicWidgetInfo[p_strWorkGroup];
                }

                string l_strProfile = "SELFWORKING";
                string l_strInitCatalog = "";

                remoteclient.CDComXDLO l_oRemoteLogin = new remoteclient.CDComXDLO();
                remoteclient.IXDLOCOM l_oXDLO = l_oRemoteLogin.GetRemoteXDLO();
                remoteclient.IDataLinks l_colDataLinks = l_oXDLO.GetDLGroups().Find(p_strWorkGroup).GetDataLinks();
                if (l_colDataLinks.Count > 2 || l_colDataLinks.Count == 1)
                {
                    if (!string.IsNullOrWhiteSpace(DefaultWidgetModel))
                    {
                        JavaScriptSerializer l_oJs = new JavaScriptSerializer();
                        defaultwidgetmodel l_oModel = l_oJs.Deserialize<WidgetDefaultModelList>(DefaultWidgetModel).defaultwidgetmodel.Find(s => s.tenant == p_strWorkGroup);
                        if (l_oModel != null)
                        {
                            l_strProfile = l_oModel.model;
                            l_strInitCatalog = l_oModel.initcatalog;
                        }
                    }
                }
                else if (l_colDataLinks.Count == 2)
                {
                    string[] l_arrKey = { "P5", "NEXT", "BCP", "PDS", "U2", "NFS", "DWH" };
                    string[] l_arrProfile = { "SXBE", "SXA", "FRPCOM", "FRPSIGN", "FRPTREASURY", "NFS", "DWH" };
                    for (int i = 0; i < l_arrKey.Length; i++)
                    {
                        remoteclient.IDataLink l_oDataLink = l_colDataLinks.Find(l_arrKey[i]);
                        if (l_oDataLink != null && l_oDataLink.Guid != "")
                        {
                            if (l_oDataLink.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                            {
                                l_strInitCatalog = "\"" + l_oDataLink.InitCatalog + "\"";
                            }
                            else
                            {
                                l_strInitCatalog = "[" + l_oDataLink.InitCatalog + "].dbo";
                            }
                            l_strProfile = l_arrProfile[i];
                            break;
                        }
                    }
                }
                l_oXDLO.CloseSession();

                m_dicWidgetInfo.Add(p_strWorkGroup, new string[] { l_strProfile, l_strInitCatalog });
                return m_dicWidgetInfo[p_strWorkGroup];
            }
        }
        #endregion

        #region Task1 : bank files storage
        /// <summary>
        /// Stores the bank files dropped in the folders of the workgroup's active workflows in DTSAFBANKFILE
        /// (status 10) with their transactions (DTSAFBANKFILECP) and removes them from the folder, then wakes the
        /// task 2. A file name starting with "[&lt;reference&gt;]" (file sent by the payment service) keeps the
        /// reference in EXTREFPOST.
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        /// <param name="p_blnContinue">Always true : the folders are watched, the task runs again after its frequency</param>
        public void ExecDematBankFile(string p_strWorkGroup, ref Boolean p_blnContinue)
        {
            p_blnContinue = true;

            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            int l_iTrans = 0;
            bool l_bGotMutex = false;
            int l_iNbStored = 0;
            string l_strFile = "";

            try
            {
                if (AfTasks.Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecDematBankFile(1) Workgroup {" + p_strWorkGroup + "} Try to handle bank files.");
                }

                UMAPILib.UMAPIUser l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = AfAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndTaskI[p_strWorkGroup]).WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                // Active workflows of the workgroup
                List<object[]> l_lstWorkflow = new List<object[]>();
                l_oCmd.CommandText = "SELECT IDWF,VPNAME,FMTFAMTYPE,FMTFORMAT,BASEFOLDER FROM DTSPAYWORKFLOW WHERE WORKGROUP = ? AND STATUS <> 0 ORDER BY IDWF";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup));
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                l_oCmd.Parameters.Delete("WORKGROUP");
                while (l_oRs.EOF == false)
                {
                    l_lstWorkflow.Add(new object[] { l_oRs.Fields["IDWF"].Value, m_Str(l_oRs.Fields["VPNAME"].Value), l_oRs.Fields["FMTFAMTYPE"].Value,
                                                     m_Str(l_oRs.Fields["FMTFORMAT"].Value), m_Str(l_oRs.Fields["BASEFOLDER"].Value) });
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oRs = null;

                string[] l_arrWidgetInfo = null;
                foreach (object[] l_arrWorkflow in l_lstWorkflow)
                {
                    // Same folder as the one MANAGEFILE writes the outbound files under (BASEFOLDER starts with '\')
                    string l_strFolder = AfBkfileRoot + @"\" + p_strWorkGroup + (string)l_arrWorkflow[4] + @"\" + (string)l_arrWorkflow[3];
                    if (!Directory.Exists(l_strFolder))
                    {
                        continue;
                    }

                    // Only the files of the folder itself : its sub-folders are the outbound folders
                    List<string> l_lstFiles = new List<string>(Directory.GetFiles(l_strFolder));
                    l_lstFiles.Sort((a, b) => File.GetLastWriteTime(a).CompareTo(File.GetLastWriteTime(b)));
                    foreach (string l_strPath in l_lstFiles)
                    {
                        l_strFile = l_strPath;
                        byte[] l_arrContent;
                        try
                        {
                            // A file still being written is left for the next pass.
                            using (FileStream l_oStream = new FileStream(l_strPath, FileMode.Open, FileAccess.Read, FileShare.None))
                            {
                                l_arrContent = new byte[l_oStream.Length];
                                int l_iRead = 0;
                                while (l_iRead < l_arrContent.Length)
                                {
                                    l_iRead += l_oStream.Read(l_arrContent, l_iRead, l_arrContent.Length - l_iRead);
                                }
                            }
                        }
                        catch (IOException)
                        {
                            continue;
                        }

                        if (l_arrWidgetInfo == null)
                        {
                            l_arrWidgetInfo = m_GetWidgetInfo(p_strWorkGroup);
                        }

                        string l_strFileId = Guid.NewGuid().ToString().ToUpperInvariant();
                        string l_strName = Path.GetFileName(l_strPath);
                        string l_strExtRef = null;
                        if (l_strName.StartsWith("[") && l_strName.IndexOf(']') > 1)
                        {
                            l_strExtRef = l_strName.Substring(1, l_strName.IndexOf(']') - 1);
                        }

                        l_iTrans = l_oConn.BeginTrans();
                        l_oCmd.CommandText = "INSERT INTO DTSAFBANKFILE (FILE_ID,STATUS,STATUS_DATE,DATECREA,VPNAME,FMTFAMTYPE,FMTFORMAT,FILECONTENT,JOBPROFILE,JOBCREATOR,JOBCATALOG,IDWF,STATUS_USER_CODE,EXTREFPOST) VALUES (?,10,{fn now()},{fn now()},?,?,?,?,?,?,?,?,?,?)";
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, l_strFileId));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, (string)l_arrWorkflow[1]));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FMTFAMTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_arrWorkflow[2])));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FMTFORMAT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 25, (string)l_arrWorkflow[3]));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FILECONTENT", ADODB.DataTypeEnum.adLongVarBinary, ADODB.ParameterDirectionEnum.adParamInput, Int32.MaxValue, ZALDALIN.LZMA.Compress(l_arrContent)));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("JOBPROFILE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_arrWidgetInfo[0]));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("JOBCREATOR", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, AfAsyncUser));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("JOBCATALOG", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, l_arrWidgetInfo[1]));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDWF", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_arrWorkflow[0])));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, AfAsyncUser));
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("EXTREFPOST", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, l_strExtRef));
                        l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                        m_ClearParameters(l_oCmd);
                        m_DematTransactions(l_oConn, l_oCmd, l_strFileId, (string)l_arrWorkflow[3], l_arrContent);

                        // The file leaves the folder before the commit, so that it is never stored twice.
                        File.Delete(l_strPath);
                        l_oConn.CommitTrans();
                        l_iTrans = 0;
                        l_iNbStored++;

                        if (AfTasks.Debug)
                        {
                            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecDematBankFile(2) Workgroup {" + p_strWorkGroup + "} File {" + l_strPath + "} stored as {" + l_strFileId + "}.");
                        }
                    }
                }
                l_strFile = "";

                if (AfTasks.Debug && l_iNbStored == 0)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecDematBankFile(3) Workgroup {" + p_strWorkGroup + "} There is no bank file available.");
                }
            }
            catch (Exception exc)
            {
                if (l_iTrans != 0)
                {
                    l_oConn.RollbackTrans();
                }
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecDematBankFile(4) error for workgroup {" + p_strWorkGroup + "} file {" + l_strFile + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                m_WriteError(l_strError);
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndTaskI[p_strWorkGroup]).ReleaseMutex();
                }
            }

            // The stored files are tied to their procedure by the task 2
            if (l_iNbStored > 0)
            {
                m_SetEvent(ShutdownAfEventTask2, p_strWorkGroup);
            }
        }

        /// <summary>
        /// Reads the transactions of a bank file into DTSAFBANKFILECP : the work DEMAT of the project of its format
        /// (product RALMEDEX) of the format engine turns the file into {"Transaction":[{...}]}, one object per
        /// transaction whose properties are the columns of DTSAFBANKFILECP.
        /// </summary>
        private static void m_DematTransactions(ADODB.Connection p_oConn, ADODB.Command p_oCmd, string p_strFileId, string p_strFormat, byte[] p_arrContent)
        {
            string l_strFileIn = Path.GetTempPath() + p_strFileId + "_bankfile_demat.in";
            string l_strFileOut = Path.GetTempPath() + p_strFileId + "_bankfile_demat.out";
            string l_strFileErr = Path.GetTempPath() + p_strFileId + "_bankfile_demat.err";
            object l_oRows = Type.Missing;
            try
            {
                File.WriteAllBytes(l_strFileIn, p_arrContent);
                CFFMTMODLib.CFFmtRun l_oFmtRun = new CFFMTMODLib.CFFmtRun();
                l_oFmtRun.ActiveConnection = p_oConn;
                int l_iFmtCon = l_oFmtRun.FMTConnect("RALMEDEX");
                int l_iRetCode = l_oFmtRun.FMTWorkExecute("RALMEDEX", p_strFormat, "DEMAT", "\"" + l_strFileIn + "\" \"" + l_strFileOut + "\" \"" + l_strFileErr + "\"", "", false, 10, 0);
                string l_strFmtError = "";
                int l_iFmtError;
                if (l_iRetCode != 0)
                {
                    l_oFmtRun.FMTGetErrorString(out l_strFmtError, out l_iFmtError);
                }
                string l_strTrace = l_oFmtRun.FMTReadTraceEx();
                l_oFmtRun.FMTDisconnect(l_iFmtCon);
                if (l_iRetCode != 0 || !File.Exists(l_strFileOut))
                {
                    throw new Exception("The transactions of the file cannot be read : Error [" + l_strFmtError + "] Trace [" + l_strTrace + "]");
                }

                JavaScriptSerializer l_oJs = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue };
                foreach (Dictionary<string, object> l_dicTrn in (ArrayList)l_oJs.Deserialize<Dictionary<string, object>>(File.ReadAllText(l_strFileOut))["Transaction"])
                {
                    string l_strColumns = "FILE_ID";
                    string l_strValues = "?";
                    p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId));
                    foreach (string l_strColumn in m_arrCpColumns)
                    {
                        if (l_dicTrn.ContainsKey(l_strColumn))
                        {
                            l_strColumns += "," + l_strColumn;
                            l_strValues += ",?";
                            ADODB.DataTypeEnum l_eType = (l_strColumn == "CTL_EXEC_DATE") ? ADODB.DataTypeEnum.adDBTimeStamp : (l_dicTrn[l_strColumn] is string) ? ADODB.DataTypeEnum.adVarWChar : ADODB.DataTypeEnum.adNumeric;
                            p_oCmd.Parameters.Append(p_oCmd.CreateParameter(l_strColumn, l_eType, ADODB.ParameterDirectionEnum.adParamInput, 2000, l_dicTrn[l_strColumn]));
                        }
                    }
                    p_oCmd.CommandText = "INSERT INTO DTSAFBANKFILECP (" + l_strColumns + ") VALUES (" + l_strValues + ")";
                    p_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    m_ClearParameters(p_oCmd);
                }
            }
            finally
            {
                m_ClearParameters(p_oCmd);
                foreach (string l_strFile in new string[] { l_strFileIn, l_strFileOut, l_strFileErr })
                {
                    if (File.Exists(l_strFile))
                    {
                        File.Delete(l_strFile);
                    }
                }
            }
        }
        #endregion

        #region Task2 : bank files and control procedures
        /// <summary>
        /// Ties the oldest stored bank file (status 10) of the workgroup to its workflow's control :
        /// - workflow with anti-fraud control (CTRLAF = 1) : its first active procedure (DTSPAYWORKFLOWPROC,
        ///   DTSPAYPROC) in DTSAFPROC_EXEC, one DTSAFPROC_EXEC_HST row and one DTSAFJOB control (CTRLTYPE
        ///   'TRANSACTION', REQUEST = PayPostTrnToCtrl on the file) per task of the procedure (DTSPAYPROC_TASK), the
        ///   file goes to 18 and the payment task III is woken; a procedure without task leaves the file controlled
        ///   (20), a workflow without active procedure puts it in error (19);
        /// - workflow without control : DTSAFPROC_EXEC without procedure, the file is available (11) and the task 4
        ///   is woken.
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        /// <param name="p_blnContinue">Set to true when a file was handled</param>
        public void AssosBankFileAndProc(string p_strWorkGroup, ref Boolean p_blnContinue)
        {
            p_blnContinue = false;

            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            int l_iTrans = 0;
            bool l_bGotMutex = false;
            string l_strFileId = "";
            UMAPILib.UMAPIUser l_oUser = null;
            bool l_bWakePay = false;
            bool l_bWakeAutomate = false;

            try
            {
                if (AfTasks.Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] AssosBankFileAndProc(1) Workgroup {" + p_strWorkGroup + "} Try to handle a bank file.");
                }

                l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = AfAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                string l_strVpName = "";
                string l_strFormat = "";
                object l_oIdWf = null;
                int l_iCtrlAf = 0;
                string l_strCancel = "";
                string l_strClean = "";

                l_oCmd.CommandText = "SELECT DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.VPNAME,DTSAFBANKFILE.FMTFORMAT,DTSPAYWORKFLOW.IDWF,DTSPAYWORKFLOW.CTRLAF,DTSPAYWORKFLOW.CANCELFILEAFTERAF,DTSPAYWORKFLOW.CLEANFILEAFTERAF " +
                                     "FROM DTSAFBANKFILE,DTSPAYWORKFLOW WHERE DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSPAYWORKFLOW.WORKGROUP = ? AND DTSAFBANKFILE.STATUS = 10 AND DTSAFBANKFILE.FILE_ID_CHILDOF IS NULL ORDER BY DTSAFBANKFILE.DATECREA ASC";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup));
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                l_oCmd.Parameters.Delete("WORKGROUP");
                if (l_oRs.EOF == false)
                {
                    l_strFileId = m_Str(l_oRs.Fields["FILE_ID"].Value);
                    l_strVpName = m_Str(l_oRs.Fields["VPNAME"].Value);
                    l_strFormat = m_Str(l_oRs.Fields["FMTFORMAT"].Value);
                    l_oIdWf = l_oRs.Fields["IDWF"].Value;
                    l_iCtrlAf = m_Int(l_oRs.Fields["CTRLAF"].Value);
                    l_strCancel = m_Int(l_oRs.Fields["CANCELFILEAFTERAF"].Value).ToString();
                    l_strClean = m_Int(l_oRs.Fields["CLEANFILEAFTERAF"].Value).ToString();
                    p_blnContinue = true;
                }
                l_oRs.Close();
                l_oRs = null;

                if (String.IsNullOrEmpty(l_strFileId))
                {
                    if (AfTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] AssosBankFileAndProc(2) Workgroup {" + p_strWorkGroup + "} There is no bank file available.");
                    }
                }
                else
                {
                    int l_iNewStatus;
                    l_iTrans = l_oConn.BeginTrans();

                    if (l_iCtrlAf == 1)
                    {
                        object l_oIdProc = null;
                        l_oCmd.CommandText = "SELECT DTSPAYPROC.IDPROC FROM DTSPAYPROC,DTSPAYWORKFLOWPROC WHERE DTSPAYWORKFLOWPROC.IDPROC = DTSPAYPROC.IDPROC AND DTSPAYWORKFLOWPROC.IDWF = ? AND DTSPAYPROC.STATUS <> 0 ORDER BY DTSPAYPROC.IDPROC ASC";
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDWF", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_oIdWf)));
                        l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                        l_oCmd.Parameters.Delete("IDWF");
                        if (l_oRs.EOF == false)
                        {
                            l_oIdProc = l_oRs.Fields["IDPROC"].Value;
                        }
                        l_oRs.Close();
                        l_oRs = null;

                        if (l_oIdProc == null)
                        {
                            // No procedure to run : the control is in error
                            m_InsertProcExec(l_oCmd, l_strFileId, null, 3, 1);
                            l_iNewStatus = 19;
                            m_SetFileStatus(l_oCmd, l_strFileId, 10, l_iNewStatus, "No active control procedure for the workflow.");
                        }
                        else
                        {
                            List<object[]> l_lstTasks = new List<object[]>();
                            l_oCmd.CommandText = "SELECT IDTASK,TASKTYPE FROM DTSPAYPROC_TASK WHERE IDPROC = ? ORDER BY TASKPOS ASC";
                            l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDPROC", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_oIdProc)));
                            l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                            l_oCmd.Parameters.Delete("IDPROC");
                            while (l_oRs.EOF == false)
                            {
                                l_lstTasks.Add(new object[] { l_oRs.Fields["IDTASK"].Value, m_Int(l_oRs.Fields["TASKTYPE"].Value) });
                                l_oRs.MoveNext();
                            }
                            l_oRs.Close();
                            l_oRs = null;

                            m_InsertProcExec(l_oCmd, l_strFileId, l_oIdProc, (l_lstTasks.Count == 0) ? 2 : 0, 1);

                            JavaScriptSerializer l_oJs = new JavaScriptSerializer { MaxJsonLength = Int32.MaxValue };
                            foreach (object[] l_arrTask in l_lstTasks)
                            {
                                int l_iTaskType = (int)l_arrTask[1];
                                string l_strIdJob = Guid.NewGuid().ToString().ToUpper();

                                DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl l_oCtrl = new DTSCOMMONPAY.PAYSECURITY.PayPostTrnToCtrl();
                                l_oCtrl.fileid = l_strFileId;
                                l_oCtrl.origin = l_strVpName;
                                l_oCtrl.format = l_strFormat;
                                l_oCtrl.rule = l_iTaskType.ToString();
                                l_oCtrl.ctrlano = "1";
                                l_oCtrl.cancelfileafteraf = l_strCancel;
                                l_oCtrl.cleanfileafteraf = l_strClean;

                                l_oCmd.CommandText = "INSERT INTO DTSAFPROC_EXEC_HST (FILE_ID,IDPROC,IDTASK,TASKTYPE,IDJOB,STATUS) VALUES (?,?,?,?,?,0)";
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, l_strFileId));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDPROC", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_oIdProc)));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDTASK", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, m_Int(l_arrTask[0])));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("TASKTYPE", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, l_iTaskType));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strIdJob));
                                l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                m_ClearParameters(l_oCmd);

                                l_oCmd.CommandText = "INSERT INTO DTSAFJOB (IDJOB,JOBSTATUS,DATECREA,REQUEST,WORKGROUP,VPNAME,PROVIDER,CTRLTYPE) VALUES (?,0,{fn now()},?,?,?,?,?)";
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strIdJob));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("REQUEST", ADODB.DataTypeEnum.adLongVarChar, ADODB.ParameterDirectionEnum.adParamInput, Int32.MaxValue, l_oJs.Serialize(l_oCtrl)));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strWorkGroup));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, l_strVpName));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("PROVIDER", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, (l_iTaskType == _TASKTYPE_TRUSTPAIR_) ? "TRUSTPAIR" : "SAGE"));
                                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("CTRLTYPE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 50, "TRANSACTION"));
                                l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                                m_ClearParameters(l_oCmd);
                            }

                            l_iNewStatus = (l_lstTasks.Count == 0) ? 20 : 18;
                            m_SetFileStatus(l_oCmd, l_strFileId, 10, l_iNewStatus, null);
                            l_bWakePay = (l_lstTasks.Count > 0);
                        }
                    }
                    else
                    {
                        // No anti-fraud control : the file is available at once
                        m_InsertProcExec(l_oCmd, l_strFileId, null, 2, 0);
                        l_iNewStatus = 11;
                        m_SetFileStatus(l_oCmd, l_strFileId, 10, l_iNewStatus, null);
                        l_bWakeAutomate = true;
                    }

                    l_oConn.CommitTrans();
                    l_iTrans = 0;

                    if (AfTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] AssosBankFileAndProc(3) Workgroup {" + p_strWorkGroup + "} File {" + l_strFileId + "} set to status {" + l_iNewStatus.ToString() + "}.");
                    }
                }
            }
            catch (Exception exc)
            {
                if (l_iTrans != 0)
                {
                    l_oConn.RollbackTrans();
                }
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] AssosBankFileAndProc(4) error for workgroup {" + p_strWorkGroup + "} file {" + l_strFileId + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                m_WriteError(l_strError);
                // The file is put in error so that it is not taken again
                if (!String.IsNullOrEmpty(l_strFileId))
                {
                    m_LogErrorFile(l_strFileId, exc.Message, l_oUser.ActiveConnection, 10, 19);
                }
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndTaskII[p_strWorkGroup]).ReleaseMutex();
                }
            }

            if (l_bWakePay)
            {
                m_SetEvent(ShutdownPayEventTask3, p_strWorkGroup);
            }
            if (l_bWakeAutomate)
            {
                m_SetEvent(ShutdownAfEventTask4, p_strWorkGroup);
            }
        }
        #endregion

        #region Task3 and Task4 : post-control of the bank files
        /// <summary>
        /// Carries on the controlled bank files of the workgroup (status 20) in which the control found no anomaly,
        /// when their workflow does not let the users modify the data (MODDATAFILE) : MANAGEFILE.EndWorkFlow applies
        /// the workflow's post-control (POSTCTRL). The files with anomalies wait for the users (or were cleaned or
        /// cancelled by the control).
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        public void ExecPostBankFile(string p_strWorkGroup)
        {
            m_EndWorkFlows(p_strWorkGroup, 20, (Mutex)m_mutexHndTaskIII[p_strWorkGroup], false, "ExecPostBankFile");
        }

        /// <summary>
        /// Carries on the oldest available bank file of the workgroup that was not controlled (status 11), when its
        /// workflow does not let the users modify the data (MODDATAFILE) : MANAGEFILE.EndWorkFlow applies the
        /// workflow's post-control (POSTCTRL).
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        /// <param name="p_blnContinue">Set to true when a file was handled</param>
        public void ExecAutomate(string p_strWorkGroup, ref Boolean p_blnContinue)
        {
            p_blnContinue = m_EndWorkFlows(p_strWorkGroup, 11, (Mutex)m_mutexHndTaskIV[p_strWorkGroup], true, "ExecAutomate") > 0;
        }

        /// <summary>
        /// Ends the workflow of the bank files of the workgroup in status p_iStatus (all of them, or the oldest one
        /// when p_blnOneFile) whose data may not be modified and which have no anomaly; returns the number of files
        /// handled.
        /// </summary>
        private int m_EndWorkFlows(string p_strWorkGroup, int p_iStatus, Mutex p_oMutex, bool p_blnOneFile, string p_strTask)
        {
            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            bool l_bGotMutex = false;
            short l_iConnectionType = 2;
            string l_strFileId = "";
            int l_iNbFiles = 0;
            UMAPILib.UMAPIUser l_oUser = null;

            try
            {
                if (AfTasks.Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] " + p_strTask + "(1) Workgroup {" + p_strWorkGroup + "} Try to handle bank files.");
                }

                l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = AfAsyncUser;

                l_bGotMutex = p_oMutex.WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                if (((string)l_oConn.Properties["DBMS Name"].Value).StartsWith("Microsoft", true, null))
                {
                    l_iConnectionType = 1;
                }
                l_oCmd.ActiveConnection = l_oConn;

                List<string> l_lstFiles = new List<string>();
                l_oCmd.CommandText = "SELECT DTSAFBANKFILE.FILE_ID FROM DTSAFBANKFILE,DTSPAYWORKFLOW " +
                                     "WHERE DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSPAYWORKFLOW.WORKGROUP = ? AND DTSAFBANKFILE.STATUS = " + p_iStatus.ToString() + " " +
                                     "AND DTSAFBANKFILE.FILE_ID_CHILDOF IS NULL AND (DTSPAYWORKFLOW.MODDATAFILE IS NULL OR DTSPAYWORKFLOW.MODDATAFILE <> 1) " +
                                     "AND NOT EXISTS (SELECT DTSAFBANKFILECP.FILE_ID FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID AND DTSAFBANKFILECP.AFANOID <> 0) " +
                                     "ORDER BY DTSAFBANKFILE.DATECREA ASC";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup));
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                l_oCmd.Parameters.Delete("WORKGROUP");
                while (l_oRs.EOF == false)
                {
                    l_lstFiles.Add(m_Str(l_oRs.Fields["FILE_ID"].Value));
                    if (p_blnOneFile)
                    {
                        break;
                    }
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oRs = null;

                foreach (string l_strId in l_lstFiles)
                {
                    l_strFileId = l_strId;

                    ZALDALIN.MANAGEFILE l_oManageFile = new ZALDALIN.MANAGEFILE();
                    l_oManageFile.DebugMode = AfTasks.Debug;
                    l_oManageFile.DsnFiType = l_iConnectionType;
                    l_oManageFile.DsnFi = l_oUser.ActiveConnection;
                    l_oManageFile.UserName = AfAsyncUser;
                    ((ZALDALIN.ImplMANAGEFILE)l_oManageFile).HashSendFileCmd = PayTasks.HashSendFileCmd;
                    ((ZALDALIN.ImplMANAGEFILE)l_oManageFile).TransportWorkgroup = m_strTransportWorkgroup;
                    ((ZALDALIN.ImplMANAGEFILE)l_oManageFile).TransportUser = AfAsyncUser;
                    ((ZALDALIN.ImplMANAGEFILE)l_oManageFile).EndWorkFlow(l_strFileId, p_strWorkGroup, AfBkfileRoot);
                    l_iNbFiles++;

                    if (AfTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] " + p_strTask + "(2) Workgroup {" + p_strWorkGroup + "} File {" + l_strFileId + "} workflow ended.");
                    }
                }
                l_strFileId = "";

                if (AfTasks.Debug && l_iNbFiles == 0)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] " + p_strTask + "(3) Workgroup {" + p_strWorkGroup + "} There is no bank file available.");
                }
            }
            catch (Exception exc)
            {
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] " + p_strTask + "(4) error for workgroup {" + p_strWorkGroup + "} file {" + l_strFileId + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                m_WriteError(l_strError);
                // The file is put in error so that it is not taken again
                if (!String.IsNullOrEmpty(l_strFileId))
                {
                    m_LogErrorFile(l_strFileId, exc.Message, l_oUser.ActiveConnection, p_iStatus, 19);
                }
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    p_oMutex.ReleaseMutex();
                }
            }
            return l_iNbFiles;
        }
        #endregion

        #region Task5 : purge
        /// <summary>
        /// Purges the bank files of the workgroup whose workflow is over (statuses 13, 14, 15, 16, 17, 21, 24) and
        /// which were stored more than p_iDays days ago, with their link files, transactions, control rows and
        /// control jobs.
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        /// <param name="p_iDays">Number of days the files are kept</param>
        public void DeleteBankFile(string p_strWorkGroup, int p_iDays)
        {
            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            int l_iTrans = 0;
            bool l_bGotMutex = false;
            string l_strFileId = "";

            try
            {
                UMAPILib.UMAPIUser l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = AfAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndTaskV[p_strWorkGroup]).WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                List<string> l_lstFiles = new List<string>();
                l_oCmd.CommandText = "SELECT DTSAFBANKFILE.FILE_ID FROM DTSAFBANKFILE,DTSPAYWORKFLOW WHERE DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSPAYWORKFLOW.WORKGROUP = ? " +
                                     "AND DTSAFBANKFILE.FILE_ID_CHILDOF IS NULL AND DTSAFBANKFILE.STATUS IN (" + _BANKFILE_ENDED_STATUS_ + ") AND DTSAFBANKFILE.DATECREA < ?";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup));
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("DATECREA", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, DateTime.Now.AddDays(-p_iDays)));
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                m_ClearParameters(l_oCmd);
                while (l_oRs.EOF == false)
                {
                    l_lstFiles.Add(m_Str(l_oRs.Fields["FILE_ID"].Value));
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oRs = null;

                string[] l_arrDelete = new string[]
                {
                    "DELETE FROM DTSAFDATA_STATUS WHERE IDJOB IN (SELECT IDJOB FROM DTSAFPROC_EXEC_HST WHERE FILE_ID = ?)",
                    "DELETE FROM DTSAFDATA WHERE IDJOB IN (SELECT IDJOB FROM DTSAFPROC_EXEC_HST WHERE FILE_ID = ?)",
                    "DELETE FROM DTSAFJOB WHERE IDJOB IN (SELECT IDJOB FROM DTSAFPROC_EXEC_HST WHERE FILE_ID = ?)",
                    "DELETE FROM DTSAFPROC_EXEC_HST WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFPROC_EXEC WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFBANKFILECP_MODIF WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFBANKFILEREJ WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFBANKFILECP WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFBANKFILE_STATUS WHERE FILE_ID IN (SELECT FILE_ID FROM DTSAFBANKFILE WHERE FILE_ID_CHILDOF = ?)",
                    "DELETE FROM DTSAFBANKFILE_STATUS WHERE FILE_ID = ?",
                    "DELETE FROM DTSAFBANKFILE WHERE FILE_ID_CHILDOF = ?",
                    "DELETE FROM DTSAFBANKFILE WHERE FILE_ID = ?"
                };
                foreach (string l_strId in l_lstFiles)
                {
                    l_strFileId = l_strId;
                    l_iTrans = l_oConn.BeginTrans();
                    foreach (string l_strSql in l_arrDelete)
                    {
                        l_oCmd.CommandText = l_strSql;
                        l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, l_strFileId));
                        l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                        m_ClearParameters(l_oCmd);
                    }
                    l_oConn.CommitTrans();
                    l_iTrans = 0;

                    if (AfTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DeleteBankFile(1) Workgroup {" + p_strWorkGroup + "} File {" + l_strFileId + "} purged.");
                    }
                }
            }
            catch (Exception exc)
            {
                if (l_iTrans != 0)
                {
                    l_oConn.RollbackTrans();
                }
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] DeleteBankFile(2) error for workgroup {" + p_strWorkGroup + "} file {" + l_strFileId + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                m_WriteError(l_strError);
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndTaskV[p_strWorkGroup]).ReleaseMutex();
                }
            }
        }
        #endregion

        #region Task6 : notification
        /// <summary>
        /// Notifies in the anti-fraud event log the bank files of the workgroup which came since the last pass to a
        /// status awaiting a user : control in error (19), cancelled by the control (21), controlled with anomalies
        /// (20).
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        public void ExecNotification(string p_strWorkGroup)
        {
            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            bool l_bGotMutex = false;

            try
            {
                UMAPILib.UMAPIUser l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = AfAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndTaskVI[p_strWorkGroup]).WaitOne();

                // STATUS_DATE is kept in whole seconds ({fn now()}) : so are the bounds of a pass, so that a status set
                // in the second of a pass is taken by the next one.
                DateTime l_dtFrom;
                DateTime l_dtTo = DateTime.Now;
                l_dtTo = l_dtTo.AddTicks(-(l_dtTo.Ticks % TimeSpan.TicksPerSecond));
                lock (m_dicLastNotification)
                {
                    if (!m_dicLastNotification.TryGetValue(p_strWorkGroup, out l_dtFrom))
                    {
                        l_dtFrom = l_dtTo;
                    }
                }
                l_dtFrom = l_dtFrom.AddTicks(-(l_dtFrom.Ticks % TimeSpan.TicksPerSecond));

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                l_oCmd.CommandText = "SELECT DTSAFBANKFILE.FILE_ID,DTSAFBANKFILE.STATUS,DTSAFBANKFILE.STATUS_DATE,DTSAFBANKFILE.STATUS_CAUSE,DTSPAYWORKFLOW.LABEL," +
                                     "(SELECT COUNT(*) FROM DTSAFBANKFILECP WHERE DTSAFBANKFILECP.FILE_ID = DTSAFBANKFILE.FILE_ID AND DTSAFBANKFILECP.AFANOID <> 0) AS NBRANO " +
                                     "FROM DTSAFBANKFILE,DTSPAYWORKFLOW WHERE DTSAFBANKFILE.IDWF = DTSPAYWORKFLOW.IDWF AND DTSPAYWORKFLOW.WORKGROUP = ? " +
                                     "AND DTSAFBANKFILE.FILE_ID_CHILDOF IS NULL AND DTSAFBANKFILE.STATUS IN (19,20,21) AND DTSAFBANKFILE.STATUS_DATE >= ? AND DTSAFBANKFILE.STATUS_DATE < ? " +
                                     "ORDER BY DTSAFBANKFILE.STATUS_DATE ASC";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("WORKGROUP", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strWorkGroup));
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("DATEFROM", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, l_dtFrom));
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("DATETO", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, l_dtTo));
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                m_ClearParameters(l_oCmd);
                while (l_oRs.EOF == false)
                {
                    int l_iStatus = m_Int(l_oRs.Fields["STATUS"].Value);
                    int l_iNbAno = m_Int(l_oRs.Fields["NBRANO"].Value);
                    if (l_iStatus != 20 || l_iNbAno > 0)
                    {
                        string l_strMessage = "Workgroup [" + p_strWorkGroup + "] workflow [" + m_Str(l_oRs.Fields["LABEL"].Value) + "] bank file [" + m_Str(l_oRs.Fields["FILE_ID"].Value) +
                                              "] status [" + l_iStatus.ToString() + "] anomalies [" + l_iNbAno.ToString() + "] " + m_Str(l_oRs.Fields["STATUS_CAUSE"].Value);
                        if (AfTasks.Debug)
                        {
                            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecNotification(1) " + l_strMessage);
                        }
                        XRTSolutionServicesEventLogger.AfLog.WriteLogInfo(l_strMessage);
                    }
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oRs = null;

                lock (m_dicLastNotification)
                {
                    m_dicLastNotification[p_strWorkGroup] = l_dtTo;
                }
            }
            catch (Exception exc)
            {
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecNotification(2) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                m_WriteError(l_strError);
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndTaskVI[p_strWorkGroup]).ReleaseMutex();
                }
            }
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Row of DTSAFPROC_EXEC of a file (p_oIdProc null : no procedure).
        /// </summary>
        private static void m_InsertProcExec(ADODB.Command p_oCmd, string p_strFileId, object p_oIdProc, int p_iStatus, int p_iCtrlAf)
        {
            object l_oRows = Type.Missing;
            p_oCmd.CommandText = "INSERT INTO DTSAFPROC_EXEC (FILE_ID,IDPROC,STATUS,CTRLAF) VALUES (?,?," + p_iStatus.ToString() + "," + p_iCtrlAf.ToString() + ")";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("IDPROC", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, (p_oIdProc == null) ? (object)DBNull.Value : m_Int(p_oIdProc)));
            p_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            m_ClearParameters(p_oCmd);
        }

        /// <summary>
        /// Moves a file from status p_iOldStatus to p_iNewStatus.
        /// </summary>
        private static void m_SetFileStatus(ADODB.Command p_oCmd, string p_strFileId, int p_iOldStatus, int p_iNewStatus, string p_strCause)
        {
            object l_oRows = Type.Missing;
            p_oCmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " + p_iNewStatus.ToString() + ", STATUS_DATE = {fn now()}, STATUS_USER_CODE = ?, STATUS_CAUSE = ? WHERE STATUS = " + p_iOldStatus.ToString() + " AND FILE_ID = ?";
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, AfAsyncUser));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("STATUS_CAUSE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, p_strCause));
            p_oCmd.Parameters.Append(p_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId));
            p_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
            m_ClearParameters(p_oCmd);
            if (Convert.ToInt32(l_oRows) != 1)
            {
                throw new Exception("File [" + p_strFileId + "] cannot set to status " + p_iNewStatus.ToString() + " (should be " + p_iOldStatus.ToString() + ")");
            }
        }

        /// <summary>
        /// Puts a file still in status p_iOldStatus in error on its own connection, with the error as cause.
        /// </summary>
        private void m_LogErrorFile(string p_strFileId, string p_strError, string p_strConn, int p_iOldStatus, int p_iNewStatus)
        {
            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            object l_oRows = Type.Missing;
            try
            {
                string l_strCause = (p_strError ?? "");
                l_oConn.Open(p_strConn, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;
                l_oCmd.CommandText = "UPDATE DTSAFBANKFILE SET STATUS = " + p_iNewStatus.ToString() + ", STATUS_DATE = {fn now()}, STATUS_USER_CODE = ?, STATUS_CAUSE = ? WHERE STATUS = " + p_iOldStatus.ToString() + " AND FILE_ID = ?";
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS_USER_CODE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, AfAsyncUser));
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("STATUS_CAUSE", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 256, (l_strCause.Length > 256) ? l_strCause.Substring(0, 256) : l_strCause));
                l_oCmd.Parameters.Append(l_oCmd.CreateParameter("FILE_ID", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 37, p_strFileId));
                l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                m_ClearParameters(l_oCmd);
            }
            catch (Exception exc)
            {
                m_WriteError("[LogErrorFile: HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
            }
        }

        private static void m_ClearParameters(ADODB.Command p_oCmd)
        {
            for (int i = p_oCmd.Parameters.Count - 1; i >= 0; i--)
            {
                p_oCmd.Parameters.Delete(i);
            }
        }

        private static void m_SetEvent(Dictionary<string, AutoResetEvent> p_dicEvents, string p_strWorkGroup)
        {
            if (p_dicEvents != null && p_dicEvents.ContainsKey(p_strWorkGroup))
            {
                p_dicEvents[p_strWorkGroup].Set();
            }
        }

        private static void m_WriteError(string p_strError)
        {
            if (AfTasks.Debug)
            {
                Console.WriteLine(p_strError);
            }
            XRTSolutionServicesEventLogger.AfLog.WriteLogError(p_strError);
        }

        private static string m_Str(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? "" : Convert.ToString(p_oValue).TrimEnd();
        }

        private static int m_Int(object p_oValue)
        {
            return (p_oValue == null || p_oValue is DBNull) ? 0 : Convert.ToInt32(p_oValue);
        }

        #endregion
    }
}

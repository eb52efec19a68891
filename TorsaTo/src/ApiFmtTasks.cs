using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Web.Script.Serialization;

namespace TorsaTo
{
    /// <summary>
    /// Runs the works of the format engine asked through the API format operations of DTS: at once for
    /// ApifmtPostWorkSync (ExecuteWork), or later for the requests ApifmtPostWork queues in DTS_JOB (worker II
    /// fills the work with FillWorkAsync, worker I executes it with ExecuteWorkAsync).
    /// DTS_JOB.WKSTATUS : 0 queued, 1 filled (waiting for worker I), 2 executed, 3 executed in error.
    /// </summary>
    public class ApiFmtTasks
    {
        #region Statics
        /// <summary>
        /// Display the workers debug messages and keep the temporary files if true
        /// </summary>
        public static Boolean Debug = false;

        /// <summary>
        /// User under which the workers open the workgroup database
        /// </summary>
        public static string ApifmtAsyncUser = "";

        /// <summary>
        /// Mutex per workgroup of worker I (execution) and worker II (fill)
        /// </summary>
        private static Hashtable m_mutexHndWorkI = new Hashtable(50);
        private static Hashtable m_mutexHndWorkII = new Hashtable(50);

        /// <summary>
        /// Works whose outputs are one file (the others of the client's list are editions or conversions)
        /// </summary>
        private static string[] m_arrOneFileWorks = new string[] { "DelRejet", "DelSigne", "BCP_GEN_CERG", "CONV_FMT_CERG", "UPDATEFILE", "BFI_MQ" };
        #endregion

        #region Members
        private string m_strFileLocation = "";
        #endregion

        #region Properties
        /// <summary>
        /// Folder of the files of a work (inputs "&lt;idreq&gt;_file.&lt;ext&gt;", outputs named from the request id).
        /// It ends with a backslash: the callers cut the output paths at their last backslash (DTS.ApifmtWorks.cs).
        /// </summary>
        public string FileLocation
        {
            get { return m_strFileLocation; }
        }
        #endregion

        #region Constructor
        public ApiFmtTasks()
        {
            m_strFileLocation = Path.GetTempPath().TrimEnd('\\', '/') + @"\";
        }
        #endregion

        #region Workgroups
        /// <summary>
        /// Get the list of work groups.
        /// </summary>
        /// <param name="p_oWkGrp">Generic list of work groups</param>
        /// <param name="p_strApifmtWorkGrpException">Workgroups left out, as "[WG1][WG2]"</param>
        public static void GetListOfWorkGroup(ref List<string> p_oWkGrp, string p_strApifmtWorkGrpException)
        {
            try
            {
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("Start GetListOfWorkGroup For Api Format.");
                }
                remoteclient.CDComXDLO l_oRemoteLogin = new remoteclient.CDComXDLO();
                remoteclient.IXDLOCOM l_oXDLO = l_oRemoteLogin.GetRemoteXDLO();
                remoteclient.IDataLinksGroups l_oXDLG = l_oXDLO.GetDLGroups();
                // The groups collection is 1-based.
                for (int l_iCount = l_oXDLG.Count, i = 0; i < l_iCount; i++)
                {
                    if (!p_strApifmtWorkGrpException.Contains("[" + l_oXDLG[i + 1].Name + "]"))
                    {
                        if (ApiFmtTasks.Debug)
                        {
                            Console.WriteLine("-->" + l_oXDLG[i + 1].Name);
                        }
                        p_oWkGrp.Add(l_oXDLG[i + 1].Name);
                        if (!m_mutexHndWorkI.ContainsKey(l_oXDLG[i + 1].Name))
                        {
                            m_mutexHndWorkI.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAPIFMT_MUTEX_W1_" + i.ToString()));
                            m_mutexHndWorkII.Add(l_oXDLG[i + 1].Name, new Mutex(false, "DTSAPIFMT_MUTEX_W2_" + i.ToString()));
                        }
                    }
                }
                l_oXDLO.CloseSession();
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("End GetListOfWorkGroup For Api Format.");
                }
            }
            catch (Exception exc)
            {
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("GetListOfWorkGroup error : HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
                }
            }
        }
        #endregion

        #region Asynchronous works
        /// <summary>
        /// Worker II : takes one queued request (WKSTATUS 0) of the workgroup and hands it to worker I
        /// (WKSTATUS 1).
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        /// <param name="p_blnMoreWork">Set to true when a request was taken, so that the worker looks for another one</param>
        public void FillWorkAsync(string p_strWorkGroup, ref bool p_blnMoreWork)
        {
            p_blnMoreWork = false;

            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = null;
            object l_oRows = Type.Missing;
            string l_strIdJob = "";
            bool l_bGotMutex = false;

            try
            {
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] FillWorkAsync(1) Workgroup {" + p_strWorkGroup + "} Try to handle a work.");
                }

                UMAPILib.UMAPIUser l_oUser = new UMAPILib.UMAPIUser();
                l_oUser.Workgroup = p_strWorkGroup;
                l_oUser.Code = ApifmtAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndWorkII[p_strWorkGroup]).WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                l_oCmd.CommandText = "SELECT IDJOB FROM DTS_JOB WHERE WKSTATUS = 0";
                l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                if (l_oRs.EOF == false)
                {
                    l_strIdJob = ((string)l_oRs.Fields["IDJOB"].Value).TrimEnd();
                }
                l_oRs.Close();
                l_oRs = null;

                if (!String.IsNullOrEmpty(l_strIdJob))
                {
                    // The status test keeps a request taken meanwhile by another server from being taken twice.
                    l_oCmd.CommandText = "UPDATE DTS_JOB SET WKSTATUS = 1 WHERE IDJOB = ? AND WKSTATUS = 0";
                    l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strIdJob));
                    l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    l_oCmd.Parameters.Delete("IDJOB");
                    p_blnMoreWork = true;

                    if (ApiFmtTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] FillWorkAsync(2) Workgroup {" + p_strWorkGroup + "} Work {" + l_strIdJob + "} was handled.");
                    }
                }
                else if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] FillWorkAsync(3) Workgroup {" + p_strWorkGroup + "} There is no work available.");
                }
            }
            catch (Exception exc)
            {
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] FillWorkAsync(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine(l_strError);
                }
                System.Diagnostics.Trace.TraceError(l_strError);
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndWorkII[p_strWorkGroup]).ReleaseMutex();
                }
            }
        }

        /// <summary>
        /// Worker I : executes every request of the workgroup that worker II handed over (WKSTATUS 1). The
        /// outputs stay in FileLocation under the request id; the request ends in WKSTATUS 2, or 3 when the work
        /// failed.
        /// </summary>
        /// <param name="p_strWorkGroup">Work group</param>
        public void ExecuteWorkAsync(string p_strWorkGroup)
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
                l_oUser.Code = ApifmtAsyncUser;

                l_bGotMutex = ((Mutex)m_mutexHndWorkI[p_strWorkGroup]).WaitOne();

                l_oConn.Open(l_oUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;

                while (true)
                {
                    string l_strIdJob = "";
                    string l_strRequest = "";

                    l_oCmd.CommandText = "SELECT IDJOB,REQUEST FROM DTS_JOB WHERE WKSTATUS = 1";
                    l_oRs = l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adOptionUnspecified);
                    if (l_oRs.EOF == false)
                    {
                        l_strIdJob = ((string)l_oRs.Fields["IDJOB"].Value).TrimEnd();
                        l_strRequest = l_oRs.Fields["REQUEST"].Value;
                    }
                    l_oRs.Close();
                    l_oRs = null;

                    if (String.IsNullOrEmpty(l_strIdJob))
                    {
                        if (ApiFmtTasks.Debug)
                        {
                            Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteWorkAsync(1) Workgroup {" + p_strWorkGroup + "} There is no work available.");
                        }
                        break;
                    }

                    if (ApiFmtTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteWorkAsync(2) Workgroup {" + p_strWorkGroup + "} Work {" + l_strIdJob + "} was handled.");
                    }

                    string l_strTrace = "";
                    string l_strError = "";
                    string l_strFileOut = "";
                    string l_strTypeWork = "";
                    bool l_bConverted = false;
                    try
                    {
                        JavaScriptSerializer l_oJs = new JavaScriptSerializer() { MaxJsonLength = Int32.MaxValue };
                        DTS.ApifmtPostWorkReq l_oReq = l_oJs.Deserialize<DTS.ApifmtPostWorkReq>(l_strRequest);
                        ExecuteWork(l_oReq, l_strIdJob, l_oUser.ActiveConnection, p_strWorkGroup, ref l_strTrace, ref l_strError, ref l_strFileOut, ref l_strTypeWork, ref l_bConverted);
                    }
                    catch (Exception exc)
                    {
                        l_strError = exc.Message;
                    }

                    if (ApiFmtTasks.Debug)
                    {
                        Console.WriteLine("[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteWorkAsync(3) Workgroup {" + p_strWorkGroup + "} Work {" + l_strIdJob + "} type {" + l_strTypeWork + "} output {" + l_strFileOut + "} error {" + l_strError + "} trace {" + l_strTrace + "}");
                    }
                    if (!String.IsNullOrEmpty(l_strError))
                    {
                        System.Diagnostics.Trace.TraceError("ExecuteWorkAsync error for workgroup {" + p_strWorkGroup + "} work {" + l_strIdJob + "} : " + l_strError);
                    }

                    l_oCmd.CommandText = "UPDATE DTS_JOB SET WKSTATUS = " + (String.IsNullOrEmpty(l_strError) ? "2" : "3") + " WHERE IDJOB = ?";
                    l_oCmd.Parameters.Append(l_oCmd.CreateParameter("IDJOB", ADODB.DataTypeEnum.adChar, ADODB.ParameterDirectionEnum.adParamInput, 50, l_strIdJob));
                    l_oCmd.Execute(out l_oRows, null, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    l_oCmd.Parameters.Delete("IDJOB");

                    // The inputs of the request are removed, its outputs stay.
                    if (!ApiFmtTasks.Debug)
                    {
                        m_DeleteInputs(l_strIdJob);
                    }
                }
            }
            catch (Exception exc)
            {
                string l_strError = "[Thread:" + Thread.CurrentThread.ManagedThreadId.ToString() + "] ExecuteWorkAsync(4) error for workgroup {" + p_strWorkGroup + "}: HResult = [" + exc.HResult.ToString() +
                                    "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]";
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine(l_strError);
                }
                System.Diagnostics.Trace.TraceError(l_strError);
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
                if (l_bGotMutex)
                {
                    ((Mutex)m_mutexHndWorkI[p_strWorkGroup]).ReleaseMutex();
                }
            }
        }
        #endregion

        #region Execution
        /// <summary>
        /// Runs the work p_oReq.work of the project p_oReq.project of the product p_oReq.product on the files
        /// of the request.
        /// The files of the request (base64 of gzip) are written as "&lt;idreq&gt;_file.&lt;ext&gt;" (ext : in, rej,
        /// zip, h00, c00, c01, b00, tot, b01); the other values of the request are handed to the work under the
        /// switches of the apifmt client (/NOW: /CLV: /RPV: /UFP: ...), the SQL as it is and the free arguments with their
        /// $INPUTFILE$ / $OUTPUTFILE$ replaced.
        /// p_strTypeWork tells the caller which outputs to collect :
        /// - IsAPrepa : the prepared file FileLocation&lt;idreq&gt; with its .BP, .CP (.CP2) and .ERR parts,
        /// - IsAConversion : FileLocation&lt;idreq&gt;_file.in.out and its .ERR (p_blnConverted once written),
        /// - IsAView : the printed edition FileLocation&lt;idreq&gt;_file.pdf,
        /// - IsAFile : the one output file FileLocation&lt;idreq&gt;_file.out.
        /// </summary>
        public void ExecuteWork(DTS.ApifmtPostWorkSyncReq p_oReq, string p_strIdReq, string p_strConn, string p_strWorkGroup,
                                ref string p_strTrace, ref string p_strError, ref string p_strFileOut, ref string p_strTypeWork, ref bool p_blnConverted)
        {
            ADODB.Connection l_oConn = new ADODB.Connection();
            CFFMTMODLib.CFFmtRun l_oFmtRun = new CFFMTMODLib.CFFmtRun();
            p_blnConverted = false;

            try
            {
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("ExecuteWork Workgroup {" + p_strWorkGroup + "} Request {" + p_strIdReq + "} Work {" + p_oReq.product + "/" + p_oReq.project + "/" + p_oReq.work + "}");
                }

                // Inputs
                string l_strFileIn = m_WriteInput(p_oReq.file, p_strIdReq, "in");
                string l_strFileRej = m_WriteInput(p_oReq.rej, p_strIdReq, "rej");
                string l_strFileZip = m_WriteInput(p_oReq.zip, p_strIdReq, "zip");
                string l_strFileH00 = m_WriteInput(p_oReq.h00, p_strIdReq, "h00");
                string l_strFileC00 = m_WriteInput(p_oReq.c00, p_strIdReq, "c00");
                string l_strFileC01 = m_WriteInput(p_oReq.c01, p_strIdReq, "c01");
                string l_strFileB00 = m_WriteInput(p_oReq.b00, p_strIdReq, "b00");
                string l_strFileTot = m_WriteInput(p_oReq.tot, p_strIdReq, "tot");
                string l_strFileB01 = m_WriteInput(p_oReq.b01, p_strIdReq, "b01");

                // Kind of work
                string l_strWork = p_oReq.work ?? "";
                if (String.Compare(l_strWork, "Prepa", true) == 0)
                {
                    p_strTypeWork = "IsAPrepa";
                }
                else if (l_strWork.IndexOf("VISU", StringComparison.OrdinalIgnoreCase) != -1
                         || String.Compare(l_strWork, "REMITTANCESLIP", true) == 0 || String.Compare(l_strWork, "BORDEREAU", true) == 0
                         || l_strFileIn == "")
                {
                    p_strTypeWork = "IsAView";
                }
                else if (Array.Exists(m_arrOneFileWorks, w => String.Compare(w, l_strWork, true) == 0) || l_strFileRej != ""
                         || String.Compare(p_oReq.product, "U2", true) == 0 || !String.IsNullOrWhiteSpace(p_oReq.arg))
                {
                    p_strTypeWork = "IsAFile";
                }
                else
                {
                    p_strTypeWork = "IsAConversion";
                }

                // Command line : inputs, outputs, values
                string l_strCmd = "";
                foreach (string l_strInput in new string[] { l_strFileIn, l_strFileRej, l_strFileZip, l_strFileH00, l_strFileC00, l_strFileC01, l_strFileB00, l_strFileTot, l_strFileB01 })
                {
                    if (l_strInput != "")
                    {
                        l_strCmd += " \"" + l_strInput + "\"";
                    }
                }

                string l_strCheckFile = "";
                if (p_strTypeWork == "IsAPrepa")
                {
                    p_strFileOut = FileLocation + p_strIdReq;
                    l_strCmd += " \"" + p_strFileOut + "\" \"" + p_strFileOut + ".BP\" \"" + p_strFileOut + ".CP\" \"" + p_strFileOut + ".ERR\"";
                    l_strCheckFile = p_strFileOut;
                }
                else if (p_strTypeWork == "IsAConversion")
                {
                    p_strFileOut = FileLocation + p_strIdReq + "_file.in.out";
                    l_strCmd += " \"" + p_strFileOut + "\" \"" + FileLocation + p_strIdReq + "_file.in.ERR\"";
                    l_strCheckFile = p_strFileOut;
                }
                else if (p_strTypeWork == "IsAView")
                {
                    p_strFileOut = FileLocation + p_strIdReq + "_file.pdf";
                    l_strCmd += " \"" + p_strFileOut + "\" P";
                    l_strCheckFile = p_strFileOut;
                }
                else
                {
                    p_strFileOut = FileLocation + p_strIdReq + "_file.out";
                    l_strCmd += " \"" + p_strFileOut + "\"";
                    l_strCheckFile = p_strFileOut;
                }

                l_strCmd += m_Switch("NOW", p_oReq.now) + m_Switch("CLV", p_oReq.clversion) + m_Switch("RPV", p_oReq.rpversion)
                          + m_Switch("UFP", p_oReq.ufp) + m_Switch("UFT", p_oReq.uft) + m_Switch("UFS", p_oReq.ufs) + m_Switch("UFC", p_oReq.ufc)
                          + m_Switch("QUE", p_oReq.que) + m_Switch("BNK", p_oReq.bnk) + m_Switch("EBP", p_oReq.ebp)
                          + m_Switch("RPT", p_oReq.rpt) + m_Switch("LAN", p_oReq.lan) + m_Switch("PAR", p_oReq.par)
                          + m_Switch("SBS", p_oReq.sbs) + m_Switch("SBF", p_oReq.sbf) + m_Switch("FPT", p_oReq.fpt) + m_Switch("FPR", p_oReq.fpr)
                          + m_Switch("RBB", p_oReq.rbb);
                if (!String.IsNullOrWhiteSpace(p_oReq.sql))
                {
                    l_strCmd += " \"" + p_oReq.sql.Replace("\"", "\\\"") + "\"";
                }
                if (!String.IsNullOrWhiteSpace(p_oReq.arg))
                {
                    // $INPUTFILE$ and $OUTPUTFILE$ of the client's /ARG: stand for the input and output files of the request
                    l_strCmd += " " + p_oReq.arg.Replace("$INPUTFILE$", "\"" + l_strFileIn + "\"").Replace("$OUTPUTFILE$", "\"" + p_strFileOut + "\"");
                }
                l_strCmd += " -transcoconnection:\"" + p_strConn + "\"";

                // Execution
                l_oConn.Open(p_strConn, "", "", -1);
                l_oFmtRun.ActiveConnection = l_oConn;
                int l_iFmtCon = l_oFmtRun.FMTConnect(p_oReq.product);

                int l_iRetCode = l_oFmtRun.FMTWorkExecute(p_oReq.product, p_oReq.project, l_strWork, l_strCmd, "", false, 10, 0);
                if (l_iRetCode != 0)
                {
                    string l_strFmtError;
                    int l_iFmtError;
                    l_oFmtRun.FMTGetErrorString(out l_strFmtError, out l_iFmtError);
                    p_strError = l_strFmtError;
                    if (String.IsNullOrEmpty(p_strError))
                    {
                        p_strError = "Work [" + p_oReq.product + "/" + p_oReq.project + "/" + l_strWork + "] ended with code [" + l_iRetCode.ToString() + "]";
                    }
                }
                p_strTrace = l_oFmtRun.FMTReadTraceEx();
                l_oFmtRun.FMTDisconnect(l_iFmtCon);

                if (String.IsNullOrEmpty(p_strError))
                {
                    if (!File.Exists(l_strCheckFile) && !Directory.Exists(l_strCheckFile))
                    {
                        p_strError = "[Output file was not created.]";
                    }
                    else if (p_strTypeWork == "IsAConversion")
                    {
                        p_blnConverted = true;
                    }
                }

                l_oConn.Close();
            }
            catch (Exception exc)
            {
                p_strError = exc.Message;
                if (ApiFmtTasks.Debug)
                {
                    Console.WriteLine("ExecuteWork error : HResult = [" + exc.HResult.ToString() + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
                }
            }
            finally
            {
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    l_oConn.Close();
                }
            }
        }

        /// <summary>
        /// Writes a file of the request (base64 of gzip) as "&lt;idreq&gt;_file.&lt;ext&gt;"; "" when the request has none.
        /// </summary>
        private string m_WriteInput(string p_strBase64, string p_strIdReq, string p_strExt)
        {
            if (String.IsNullOrWhiteSpace(p_strBase64))
            {
                return "";
            }
            return JsonHelpers.UnzipInFile(Convert.FromBase64String(p_strBase64), p_strIdReq, p_strExt);
        }

        /// <summary>
        /// A value of the request under its switch of the apifmt client : ' /TAG:"value"', "" when empty.
        /// </summary>
        private static string m_Switch(string p_strTag, string p_strValue)
        {
            if (String.IsNullOrWhiteSpace(p_strValue))
            {
                return "";
            }
            return " /" + p_strTag + ":\"" + p_strValue.Replace("\"", "\\\"") + "\"";
        }

        /// <summary>
        /// Removes the input files of a request.
        /// </summary>
        private void m_DeleteInputs(string p_strIdReq)
        {
            foreach (string l_strExt in new string[] { "in", "rej", "zip", "h00", "c00", "c01", "b00", "tot", "b01" })
            {
                string l_strFile = Path.GetTempPath() + p_strIdReq + "_file." + l_strExt;
                if (File.Exists(l_strFile))
                {
                    File.Delete(l_strFile);
                }
            }
        }
        #endregion
    }
}

/*
 * Runs as a Windows service, or as a console program when started interactively with a first
 * argument of noservice, and hosts a set of CORS-enabled WCF services next to many background
 * worker threads. OnStart reads the ApplicationSettings section, hands settings to static members
 * of the task and service classes, and starts per-workgroup worker threads for the payment, API
 * format, statement and AF pipelines. It then opens one host per service type on an HTTPS base
 * address and an optional HTTP one. Each worker is a static endless loop that runs one task
 * method, then blocks on an AutoResetEvent found by workgroup in a static dictionary, or sleeps,
 * or waits with a timeout. Several workers set the event of a later stage, and some dictionaries
 * are handed to other classes, so one stage can wake another. OnStop closes the hosts and aborts
 * the threads held in the thread fields.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Net;
using System.ServiceProcess;
using System.Threading;

namespace TorsaTo.Service
{
    /// <summary>
    /// SCS
    /// </summary>
    public class SCSWindowsService : ServiceBase
    {
        /// <summary>
        /// Each host is null until OnStart builds it and is reset to null by OnStop, so both
        /// methods test for null before calling Close, and a second OnStart or OnStop does not
        /// close a host twice.
        /// </summary>
        public System.ServiceModel.ServiceHost serviceHostDTS = null;
        public System.ServiceModel.ServiceHost serviceHostPAY = null;
        public System.ServiceModel.ServiceHost serviceHostAF = null;
        public System.ServiceModel.ServiceHost serviceHostTHDPART = null;
        public System.ServiceModel.ServiceHost serviceHostBKSTMT = null;
        public System.ServiceModel.ServiceHost serviceHostTRANSPORT = null;
        public System.ServiceModel.ServiceHost serviceHostAPIBANK = null;
        public System.ServiceModel.ServiceHost serviceHostHome = null;
        /// <summary>
        /// Built only when the swaggerhost setting is non-empty, so this host can stay null after a
        /// start that succeeds.
        /// </summary>
        public System.ServiceModel.ServiceHost serviceHostSwagger = null;
        /// <summary>
        /// Holds the ApiFmtAsyncTasksI thread most recently started by CreateApifmtTasks, so OnStop
        /// can abort it.
        /// </summary>
        private Thread ApiFmtWorkerThreadI = null;
        /// <summary>
        /// Each array has 100 slots and is indexed by l_iItem, the thread number within one
        /// workgroup, so a per-workgroup count must stay below 100 to remain in range.
        /// </summary>
        private Thread[] AfJobThreadI = new Thread[100];
        private Thread[] AfJobThreadII = new Thread[100];
        private Thread[] AfJobThreadIII = new Thread[100];
        private Thread[] AfJobThreadIV = new Thread[100];
        private Thread[] AfJobThreadV = new Thread[100];
        private Thread[] AfJobThreadVI = new Thread[100];
        private Thread[] StmtJobThreadI = new Thread[100];
        private Thread[] StmtJobThreadII = new Thread[100];
        private Thread[] StmtJobThreadIII = new Thread[100];
        private Thread[] StmtJobThreadIV = new Thread[100];
        private Thread[] StmtJobThreadV = new Thread[100];
        private Thread[] StmtIntradayThread = new Thread[100];
        private Thread[] PayJobThreadI = new Thread[100];
        private Thread[] PayJobThreadII = new Thread[100];
        private Thread[] PayJobThreadIII = new Thread[100];
        /// <summary>
        /// Holds the ApiFmtAsyncTasksII thread most recently started by CreateApifmtTasks, for
        /// OnStop to abort.
        /// </summary>
        private Thread ApiFmtWorkerThreadII = null;

        /// <summary>
        /// Maps a workgroup name to the AutoResetEvent that the worker threads of one task wait on.
        /// A key is added only if it is missing, before that workgroup's threads start, so all
        /// threads of one task and workgroup share one event and a single Set releases only one of
        /// them. The dictionaries are static because the thread procedures that read them are
        /// static.
        /// </summary>
        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask1 =
                     new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask2 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask3 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask4 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask5 =
                    new Dictionary<string, AutoResetEvent>();

        private static Dictionary<string, AutoResetEvent> shutdownAfEventTask6 =
                    new Dictionary<string, AutoResetEvent>();

        /// <summary>
        /// Work1 wakes ApiFmtAsyncTasksI and is set by ApiFmtAsyncTasksII after its fill passes.
        /// Work2 wakes ApiFmtAsyncTasksII and is handed to DTS.
        /// </summary>
        private static Dictionary<string, AutoResetEvent> shutdownApiFmtEventWork1 =
                     new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownApiFmtEventWork2 =
                    new Dictionary<string, AutoResetEvent>();

        /// <summary>
        /// Task1 wakes PayAsyncTasksI and is handed to PAY. Task2 wakes PayAsyncTasksII and is set
        /// by PayAsyncTasksI. Task3 wakes PayAsyncTasksIII and is handed to both PAY and AfTasks.
        /// </summary>
        private static Dictionary<string, AutoResetEvent> shutdownPayEventTask1 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownPayEventTask2 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownPayEventTask3 =
                        new Dictionary<string, AutoResetEvent>();

        /// <summary>
        /// Task1 wakes StmtAsyncTasksI, task2 wakes StmtAsyncTasksII and is set by
        /// StmtAsyncTasksIII, task3 is the timed wait of StmtAsyncTasksIII, and task4 wakes
        /// StmtAsyncTasksIV and is set by StmtAsyncTasksI.
        /// </summary>
        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask1 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask2 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask3 =
                    new Dictionary<string, AutoResetEvent>();

        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask4 =
                    new Dictionary<string, AutoResetEvent>();

        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask5 =
                    new Dictionary<string, AutoResetEvent>();

        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTask6 =
                    new Dictionary<string, AutoResetEvent>();
        private static Dictionary<string, AutoResetEvent> shutdownStmtEventTaskIntraday =
                    new Dictionary<string, AutoResetEvent>();

        private static TimeSpan waitApiFmtForWorkI;
        /// <summary>
        /// The pause ApiFmtAsyncTasksII takes after a pass that reports more work. It is half of
        /// apifmtasyncfrequency seconds by integer division, so 3600 gives 1800 seconds and 1 gives
        /// zero.
        /// </summary>
        private static TimeSpan waitApiFmtForWorkII;

        private int m_iAfAsyncThreadTasksI = 0;
        private int m_iAfAsyncThreadTasksII = 0;
        private int m_iAfAsyncThreadTasksIII = 0;
        private int m_iAfAsyncThreadTasksIV = 0;
        private int m_iAfAsyncThreadTasksV = 0;
        private int m_iAfAsyncThreadTasksVI = 0;
        /// <summary>
        /// Intervals read from afasyncfrequency, or afdeletefrequency for V, in seconds. I, II and
        /// IV are the sleep after a pass that reports more work. III, V and VI are WaitOne
        /// timeouts, so those workers run at least once per interval even when nothing signals
        /// them.
        /// </summary>
        private static TimeSpan waitAfForJobTaskI;
        private static TimeSpan waitAfForJobTaskII;
        private static TimeSpan waitAfForJobTaskIII;
        private static TimeSpan waitAfForJobTaskIV;
        private static TimeSpan waitAfForJobTaskV;
        private static TimeSpan waitAfForJobTaskVI;
        /// <summary>
        /// Static so that AfAsyncTasksV can pass it to DeleteBankFile. The task V threads start
        /// only when this value is above 0.
        /// </summary>
        private static int m_iAfBkFileDeleteDays = 0;
        private int m_iStmtAsyncThreadTasksI = 0;
        private int m_iStmtAsyncThreadTasksII = 0;
        private int m_iStmtAsyncThreadTasksIII = 0;
        private int m_iStmtAsyncThreadTasksIV = 0;
        private int m_iStmtAsyncThreadTasksV = 0;
        private int m_iStmtIntradayThread = 0;
        /// <summary>
        /// I, II and IV are the sleep after a pass that reports more work, and III and V are
        /// WaitOne timeouts, all in seconds. waitStmtForIntraday is counted in hours and is the
        /// pause between intraday passes.
        /// </summary>
        private static TimeSpan waitStmtForJobTaskI;
        private static TimeSpan waitStmtForJobTaskII;
        private static TimeSpan waitStmtForJobTaskIII;
        private static TimeSpan waitStmtForJobTaskIV;
        private static TimeSpan waitStmtForJobTaskV;
        private static TimeSpan waitStmtForIntraday;
        /// <summary>
        /// Retention values passed together to DeleteStmtAndRpt on every pass. Any one of the four
        /// above 0 is enough to start the statement deletion threads.
        /// </summary>
        private static int m_iStmtDeleteDays = 0;
        private static int m_iRptDeleteDays = 0;
        private static int m_iNtfDeleteDays = 0;
        private static int m_iStsDeleteDays = 0;

        //Pay Related
        private int m_iPayAsyncThreadTasksI = 0;
        private int m_iPayAsyncThreadTasksII = 0;
        private int m_iPayAsyncThreadTasksIII = 0;
        /// <summary>
        /// Each is built from payasyncfrequency seconds. Task II's value is doubled, so 3600 gives
        /// a pause of 7200 seconds after a pass that reports more work.
        /// </summary>
        private static TimeSpan waitPayForJobTaskI;
        private static TimeSpan waitPayForJobTaskII;
        private static TimeSpan waitPayForJobTaskIII;

        /// <summary>
        /// Constructor
        /// </summary>
        public SCSWindowsService()
        {
            // The name the service control manager knows this service by. It has to match the
            // installed service name for Run to be accepted.
            this.ServiceName = "SCDTSServer";
        }

        /// <summary>
        /// Main entry point of  program
        /// </summary>
        /// <param name="args"></param>
        public static void Main(string[] args)
        {
            // Both modes use this one instance: console mode calls OnStart and OnStop on it
            // directly, and service mode hands it to Run.
            SCSWindowsService l_oSCSService = new SCSWindowsService();
            // Stays empty when there are no arguments, so the comparison with noservice below
            // fails and the service path is taken.
            string l_strEnableService = "";
            // If run in Console mode
            if (args.Length >= 1)
                l_strEnableService = args[0];
            // Console mode needs an interactive session and a first argument equal to noservice,
            // compared case-insensitively. For example, the arguments noservice /debug start in
            // console mode, and OnStart then reads /debug from the second slot.
            if (Environment.UserInteractive && string.Compare(l_strEnableService, "noservice", true) == 0)
            {

                //Start Service in Console, not as Windows Service
                l_oSCSService.OnStart(args);
                Console.WriteLine("Your are starting SCDTS Service ...");
                Console.WriteLine("Press any key to stop program");
                // Console.Read blocks until input arrives. Meanwhile the hosts keep serving
                // requests and the background threads keep running.
                Console.Read();

                // With no service manager present, OnStop is called here so the hosts are closed
                // and the worker threads aborted before Main returns.
                l_oSCSService.OnStop();
                return;
            }
            else
            {
                //If run by SCM, start SCDTS Windows service
                System.Diagnostics.Trace.TraceInformation("Your are starting SCDTS Service.");
                // Run blocks while the service manager starts and stops the service, so the trace
                // below is written only after Run returns.
                Run(l_oSCSService);
                System.Diagnostics.Trace.TraceInformation("SCDTS service started.");
                System.Diagnostics.Trace.Flush();
            }

        }

        #region AF async tasks
        /// <summary>
        /// Reads the AF settings, hands the async user and file root to AfTasks, PAY and PayTasks,
        /// and starts the AF worker threads for every workgroup that AfTasks.GetListOfWorkGroup
        /// returns, passing it the exception folder setting. A missing key makes ToString throw and
        /// a non-numeric count or frequency makes int.Parse throw. Either way the method stops with
        /// only the earlier tasks started, and the exception reaches the handlers in OnStart.
        /// </summary>
        private void CreateAfTasks(NameValueCollection p_oAppSet)
        {
            // Every value is read before defaults are applied, so each key must be present in the
            // section even when a blank value is allowed.
            var p_strAsyncUser = p_oAppSet["afasyncuser"].ToString();
            var p_strThreadTask = p_oAppSet["afasyncfrequency"].ToString();
            var p_strExceptionFolder = p_oAppSet["afasyncexception"].ToString();
            m_iAfBkFileDeleteDays = int.Parse(p_oAppSet["afbkfiledeletedays"].ToString());
            var p_strDeleteThreadTask = p_oAppSet["afdeletefrequency"].ToString();
            var p_strAfFilesRoot = p_oAppSet["afbkfileroot"].ToString();

            m_iAfAsyncThreadTasksI = int.Parse(p_oAppSet["afasyncthreadtaskI"]);
            m_iAfAsyncThreadTasksII = int.Parse(p_oAppSet["afasyncthreadtaskII"]);
            // Tasks III and V always get one thread per workgroup, whatever the settings contain.
            m_iAfAsyncThreadTasksIII = 1;
            m_iAfAsyncThreadTasksIV = int.Parse(p_oAppSet["afasyncthreadtaskIV"]);
            m_iAfAsyncThreadTasksV = 1;
            // afnotification is the thread count for task VI. Values above 1 are lowered to 1, and
            // 0 or a negative value starts no notification threads.
            m_iAfAsyncThreadTasksVI = int.Parse(p_oAppSet["afnotification"]);
            //we don't support thread for notification temporarily
            if(m_iAfAsyncThreadTasksVI>1)
                m_iAfAsyncThreadTasksVI = 1;

            // A blank user falls back to XRT, a blank frequency to 3600 seconds, and a blank file
            // root to the default folder below.
            if (string.IsNullOrWhiteSpace(p_strAsyncUser))
                p_strAsyncUser = "XRT";

            if (string.IsNullOrWhiteSpace(p_strThreadTask))
                p_strThreadTask = "3600";

            if (string.IsNullOrWhiteSpace(p_strAfFilesRoot))
                p_strAfFilesRoot = @"C:\ProgramData\XRT";

            AfTasks.AfAsyncUser = p_strAsyncUser;
            AfTasks.AfBkfileRoot = p_strAfFilesRoot;
            PAY.AfBkfileRoot = p_strAfFilesRoot;
            PayTasks.AfBkfileRoot = p_strAfFilesRoot;

            // Filled by reference from GetListOfWorkGroup. An empty list starts no AF threads and
            // adds no events, while the interval fields are still set.
            List<String> l_oWkGrpList = new List<String>();
            //Get workgroup and processfolder
            AfTasks.GetListOfWorkGroup(ref l_oWkGrpList, p_strExceptionFolder);

            //Task1

            waitAfForJobTaskI = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // The interval built just above is the frequency in seconds for pass I. The cap keeps
            // l_iItem below the array length, so a setting of 150 starts 99 threads per workgroup.
            if (m_iAfAsyncThreadTasksI > 99)
                m_iAfAsyncThreadTasksI = 99;

            // Each foreach pass has its own l_strWkGrp, so every lambda hands its own workgroup to
            // its thread. A count of 0 for a workgroup adds neither an event nor a thread for it.
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksI; l_iItem++)

                {
                    // The key is added only on the first thread of a workgroup, since
                    // Dictionary.Add throws on a duplicate key and later threads must share that
                    // event.
                    if (!shutdownAfEventTask1.ContainsKey(l_strWkGrp))
                        shutdownAfEventTask1.Add(l_strWkGrp, new AutoResetEvent(false));
                    AfJobThreadI[l_iItem] = new Thread(() => AfAsyncTasksI(l_strWkGrp));
                    // Background threads do not keep the process alive, so the process can end
                    // after Main returns in console mode even while these loops are still running.
                    AfJobThreadI[l_iItem].IsBackground = true;
                    AfJobThreadI[l_iItem].Start();
                }
            }
            AF.ShutdownAfEventTask1 = shutdownAfEventTask1; //for workgroup
            AfTasks.ShutdownAfEventTask1 = shutdownAfEventTask1;

            //Task2

            waitAfForJobTaskII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            if (m_iAfAsyncThreadTasksII > 99)
                m_iAfAsyncThreadTasksII = 99;

            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                // Task II uses the same interval and cap rules as task I, and its events are
                // handed to AfTasks after the loop.
                for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksII; l_iItem++)
                {
                    if (!shutdownAfEventTask2.ContainsKey(l_strWkGrp))
                        shutdownAfEventTask2.Add(l_strWkGrp, new AutoResetEvent(false));
                    AfJobThreadII[l_iItem] = new Thread(() => AfAsyncTasksII(l_strWkGrp));
                    AfJobThreadII[l_iItem].IsBackground = true;
                    AfJobThreadII[l_iItem].Start();
                }
            }
            AfTasks.ShutdownAfEventTask2 = shutdownAfEventTask2;

            //Task3

            waitAfForJobTaskIII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);

            // Task III needs no cap because its count is fixed at 1. This file hands its event
            // dictionary to no other class, so its workers are paced by the WaitOne timeout.
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksIII; l_iItem++)
                {

                    if (!shutdownAfEventTask3.ContainsKey(l_strWkGrp))
                        shutdownAfEventTask3.Add(l_strWkGrp, new AutoResetEvent(false));
                    AfJobThreadIII[l_iItem] = new Thread(() => AfAsyncTasksIII(l_strWkGrp));
                    AfJobThreadIII[l_iItem].IsBackground = true;
                    AfJobThreadIII[l_iItem].Start();

                }
            }

            //Task4

            waitAfForJobTaskIV = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);

            // Task IV's count comes from afasyncthreadtaskIV, and its events are handed to AfTasks
            // after the loop.
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksIV; l_iItem++)
                {
                    //for workgroup
                    if (!shutdownAfEventTask4.ContainsKey(l_strWkGrp))
                        shutdownAfEventTask4.Add(l_strWkGrp, new AutoResetEvent(false));
                    AfJobThreadIV[l_iItem] = new Thread(() => AfAsyncTasksIV(l_strWkGrp));
                    AfJobThreadIV[l_iItem].IsBackground = true;
                    AfJobThreadIV[l_iItem].Start();
                }
            }
            //for workgroup
            AfTasks.ShutdownAfEventTask4 = shutdownAfEventTask4;

            //Task5

            if (m_iAfBkFileDeleteDays > 0)
            {
                // afdeletefrequency is parsed only when deletion is enabled, so it may be blank
                // while afbkfiledeletedays is 0 or less.
                waitAfForJobTaskV = new TimeSpan(0, 0, 0, int.Parse(p_strDeleteThreadTask), 0);
                foreach (String l_strWkGrp in l_oWkGrpList)
                {
                    for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksV; l_iItem++)
                    {
                        if (!shutdownAfEventTask5.ContainsKey(l_strWkGrp))
                            shutdownAfEventTask5.Add(l_strWkGrp, new AutoResetEvent(false));
                        AfJobThreadV[l_iItem] = new Thread(() => AfAsyncTasksV(l_strWkGrp));
                        AfJobThreadV[l_iItem].IsBackground = true;
                        AfJobThreadV[l_iItem].Start();

                    }
                }
            }

            //Task6
            waitAfForJobTaskVI = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // Runs only when afnotification was 1 or more, giving exactly one thread per workgroup
            // after the lowering above.
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksVI; l_iItem++)
                {
                    if (!shutdownAfEventTask6.ContainsKey(l_strWkGrp))
                        shutdownAfEventTask6.Add(l_strWkGrp, new AutoResetEvent(false));
                    AfJobThreadVI[l_iItem] = new Thread(() => AfAsyncTasksVI(l_strWkGrp));
                    AfJobThreadVI[l_iItem].IsBackground = true;
                    AfJobThreadVI[l_iItem].Start();

                }
            }
        }
        #endregion

        #region PAY async tasks
        /// <summary>
        /// Reads the payment settings, fills the per-workgroup trust-pair, bearer-token and
        /// post-generation command tables on PAY and PayTasks, and starts payment threads for each
        /// workgroup that PayTasks.GetListOfWorkGroup returns. Task II threads start first, then
        /// task I, then task III. The post-generation tables are filled only after the threads are
        /// already running.
        /// </summary>
        private void CreatePayTasks(NameValueCollection p_oAppSet)
        {
            var p_strAsyncUser = p_oAppSet["payasyncuser"].ToString();
            var p_strPayFlowMode = p_oAppSet["payflowmode"].ToString();
            var p_strPayFindingMode = p_oAppSet["payfindingmode"].ToString();

            var p_strThreadTask = p_oAppSet["payasyncfrequency"].ToString();

            m_iPayAsyncThreadTasksI = int.Parse(p_oAppSet["payasyncthreadtaskI"]);
            m_iPayAsyncThreadTasksII = int.Parse(p_oAppSet["payasyncthreadtaskII"]);
            m_iPayAsyncThreadTasksIII = int.Parse(p_oAppSet["payasyncthreadtaskIII"]);

            var p_strExceptionFolder = p_oAppSet["payasyncexception"].ToString();
            //After file genereate command
            var p_strFollowFileCmdString = p_oAppSet["payfollowfilepostgen"].ToString();
            var p_strSendFileCmdString = p_oAppSet["paysendfilepostgen"].ToString();
            //XPORT Trust pair mode for each workgroup
            var p_strTrustPairMode = p_oAppSet["trustpairmode"].ToString();
            var p_strTrustPairBearerToken = p_oAppSet["trustpairbearertoken"].ToString();
            // A blank user falls back to XRT, a blank frequency to 3600 seconds, a blank flow mode
            // to NONE, and a blank finding mode to AUTOMATIC.
            if (string.IsNullOrWhiteSpace(p_strAsyncUser))
                p_strAsyncUser = "XRT";

            if (string.IsNullOrWhiteSpace(p_strThreadTask))
                p_strThreadTask = "3600";

            if (string.IsNullOrWhiteSpace(p_strPayFlowMode))
                p_strPayFlowMode = "NONE";

            if (string.IsNullOrWhiteSpace(p_strPayFindingMode))
                p_strPayFindingMode = "AUTOMATIC";

            if (!string.IsNullOrWhiteSpace(p_strTrustPairMode))
            {
                // The setting is a comma-separated list. In each entry the first and last
                // characters are dropped, and the text is split at its first colon into workgroup
                // and mode. Split does not trim, so a space after a comma becomes the dropped
                // first character.
                string[] l_oMode = p_strTrustPairMode.Split(',');
                string l_strWkGrp = "";
                string l_strMode = "";

                for (int i = 0; i < l_oMode.Length; i++)
                {
                    int l_iIndex = l_oMode[i].IndexOf(':');
                    if (l_iIndex != -1)
                    {
                        // Traced for the entry [WG1:ON]: the colon is at index 4, the workgroup is
                        // Substring(1, 3), giving WG1, and the mode is Substring(5, 8 - 4 - 2),
                        // giving ON. An entry of one character before the colon gives an empty
                        // workgroup.
                        l_strWkGrp = l_oMode[i].Substring(1, l_iIndex - 1);
                        l_strMode= l_oMode[i].Substring(l_iIndex + 1, l_oMode[i].Length - l_iIndex - 2);

                        // Only the first entry for a workgroup is kept and later duplicates are
                        // ignored. An entry without a colon is skipped.
                        if (!PAY.HashTrustpairMode.ContainsKey(l_strWkGrp))
                            PAY.HashTrustpairMode.Add(l_strWkGrp, l_strMode);
                        if (!PayTasks.HashTrustpairMode.ContainsKey(l_strWkGrp))
                            PayTasks.HashTrustpairMode.Add(l_strWkGrp, l_strMode);
                    }

                }
            }

            if (!string.IsNullOrWhiteSpace(p_strTrustPairBearerToken))
            {
                // Parsed in the same format as the trust-pair modes, and stored in both PAY and
                // PayTasks under the same first-entry-wins rule.
                string[] l_oTokens = p_strTrustPairBearerToken.Split(',');
                string l_strWkGrp = "";
                string l_strToken = "";

                for (int i = 0; i < l_oTokens.Length; i++)
                {
                    int l_iIndex = l_oTokens[i].IndexOf(':');
                    if (l_iIndex != -1)
                    {
                        l_strWkGrp = l_oTokens[i].Substring(1, l_iIndex - 1);
                        l_strToken = l_oTokens[i].Substring(l_iIndex + 1, l_oTokens[i].Length - l_iIndex - 2);

                        if (!PAY.HashTrustpairBearerToken.ContainsKey(l_strWkGrp))
                            PAY.HashTrustpairBearerToken.Add(l_strWkGrp, l_strToken);
                        if (!PayTasks.HashTrustpairBearerToken.ContainsKey(l_strWkGrp))
                            PayTasks.HashTrustpairBearerToken.Add(l_strWkGrp, l_strToken);
                    }

                }
            }

            PayTasks.PayAsyncUser = p_strAsyncUser;
            PayTasks.PayFlowMode = p_strPayFlowMode;
            PAY.PayFlowMode = p_strPayFlowMode;
            PAY.PayFindingMode = p_strPayFindingMode;

            // Filled by reference from GetListOfWorkGroup using the payasyncexception folder
            // setting.
            List<String> l_oWkGrpList = new List<String>();
            //Get workgroup and processfolder
            PayTasks.GetListOfWorkGroup(ref l_oWkGrpList, p_strExceptionFolder);

            // Task II threads are created before task I, so their events are already in the
            // dictionary by the time PayAsyncTasksI starts setting task2 events.
            waitPayForJobTaskII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask) * 2, 0);
            if (m_iPayAsyncThreadTasksII > 99)
                m_iPayAsyncThreadTasksII = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iPayAsyncThreadTasksII; l_iItem++)

                {
                    if (!shutdownPayEventTask2.ContainsKey(l_strWkGrp))
                        shutdownPayEventTask2.Add(l_strWkGrp, new AutoResetEvent(false));
                    PayJobThreadII[l_iItem] = new Thread(() => PayAsyncTasksII(l_strWkGrp));
                    PayJobThreadII[l_iItem].IsBackground = true;
                    PayJobThreadII[l_iItem].Start();
                }
            }

            //Task1

            waitPayForJobTaskI = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            if (m_iPayAsyncThreadTasksI > 99)
                m_iPayAsyncThreadTasksI = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iPayAsyncThreadTasksI; l_iItem++)

                {
                    if (!shutdownPayEventTask1.ContainsKey(l_strWkGrp))
                        shutdownPayEventTask1.Add(l_strWkGrp, new AutoResetEvent(false));
                    PayJobThreadI[l_iItem] = new Thread(() => PayAsyncTasksI(l_strWkGrp));
                    PayJobThreadI[l_iItem].IsBackground = true;
                    PayJobThreadI[l_iItem].Start();
                }
            }
            PAY.ShutdownPayEventTask1 = shutdownPayEventTask1;

            //Task3

            waitPayForJobTaskIII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            if (m_iPayAsyncThreadTasksIII > 99)
                m_iPayAsyncThreadTasksIII = 99;
            // Task III workers block on their event before their first pass, so the dictionary is
            // handed to PAY here and to AfTasks in OnStart as a way to start them.
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iPayAsyncThreadTasksIII; l_iItem++)

                {
                    if (!shutdownPayEventTask3.ContainsKey(l_strWkGrp))
                        shutdownPayEventTask3.Add(l_strWkGrp, new AutoResetEvent(false));
                    PayJobThreadIII[l_iItem] = new Thread(() => PayAsyncTasksIII(l_strWkGrp));
                    PayJobThreadIII[l_iItem].IsBackground = true;
                    PayJobThreadIII[l_iItem].Start();
                }
            }
            PAY.ShutdownPayEventTask3 = shutdownPayEventTask3;

            // Follow-file commands use the same entry format as the trust-pair modes and go only
            // to PAY. Send-file commands go to both PayTasks and PAY, and the first entry per
            // workgroup wins in each table.
            if (!string.IsNullOrWhiteSpace(p_strFollowFileCmdString))
            {
                string[] l_oCmds = p_strFollowFileCmdString.Split(',');
                string l_strWkGrp = "";
                string l_strCmd = "";

                for (int i = 0; i < l_oCmds.Length; i++)
                {
                    int l_iIndex = l_oCmds[i].IndexOf(':');
                    if (l_iIndex != -1)
                    {
                        l_strWkGrp = l_oCmds[i].Substring(1, l_iIndex - 1);
                        l_strCmd = l_oCmds[i].Substring(l_iIndex + 1, l_oCmds[i].Length - l_iIndex - 2);

                        if (!PAY.HashFollowFileCmd.ContainsKey(l_strWkGrp))
                            PAY.HashFollowFileCmd.Add(l_strWkGrp, l_strCmd);
                    }

                }
            }

            if (!string.IsNullOrWhiteSpace(p_strSendFileCmdString))
            {
                string[] l_oCmds = p_strSendFileCmdString.Split(',');
                string l_strWkGrp = "";
                string l_strCmd = "";

                for (int i = 0; i < l_oCmds.Length; i++)
                {
                    int l_iIndex = l_oCmds[i].IndexOf(':');
                    if (l_iIndex != -1)
                    {
                        l_strWkGrp = l_oCmds[i].Substring(1, l_iIndex - 1);
                        l_strCmd = l_oCmds[i].Substring(l_iIndex + 1, l_oCmds[i].Length - l_iIndex - 2);

                        if (!PayTasks.HashSendFileCmd.ContainsKey(l_strWkGrp))
                            PayTasks.HashSendFileCmd.Add(l_strWkGrp, l_strCmd);
                        if (!PAY.HashSendFileCmd.ContainsKey(l_strWkGrp))
                            PAY.HashSendFileCmd.Add(l_strWkGrp, l_strCmd);
                    }

                }
            }
        }

        #endregion

        #region API FORMAT async tasks
        /// <summary>
        /// Starts one pair of API format threads per workgroup from ApiFmtTasks.GetListOfWorkGroup,
        /// with no thread-count setting. The fill worker (II) starts before the execute worker (I),
        /// and only the work2 dictionary is handed to DTS.
        /// </summary>
        private void CreateApifmtTasks(NameValueCollection p_oAppSet)
        {

            var p_strAsyncUser = p_oAppSet["apifmtasyncuser"].ToString();
            var p_strThreadTask = p_oAppSet["apifmtasyncfrequency"].ToString();
            var p_strExceptionFolder = p_oAppSet["apifmtasyncexception"].ToString();

            if (string.IsNullOrWhiteSpace(p_strAsyncUser))
                p_strAsyncUser = "XRT";

            if (string.IsNullOrWhiteSpace(p_strThreadTask))
                p_strThreadTask = "3600";

            ApiFmtTasks.ApifmtAsyncUser = p_strAsyncUser;

            List<String> l_oWkGrpList = new List<String>();
            //Get workgroup and processfolder
            ApiFmtTasks.GetListOfWorkGroup(ref l_oWkGrpList, p_strExceptionFolder);

            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                //Task1

                if (!shutdownApiFmtEventWork2.ContainsKey(l_strWkGrp))
                    shutdownApiFmtEventWork2.Add(l_strWkGrp, new AutoResetEvent(false));
                // Recomputed on every pass but always to the same value: half the frequency in
                // seconds, so the default 3600 gives 1800.
                waitApiFmtForWorkII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask) / 2, 0);
                // Each new thread replaces the one held in the field, so after the loop the field
                // holds the last workgroup's thread.
                ApiFmtWorkerThreadII = new Thread(() => ApiFmtAsyncTasksII(l_strWkGrp));
                ApiFmtWorkerThreadII.IsBackground = true;
                ApiFmtWorkerThreadII.Start();

                if (!shutdownApiFmtEventWork1.ContainsKey(l_strWkGrp))
                    shutdownApiFmtEventWork1.Add(l_strWkGrp, new AutoResetEvent(false));
                waitApiFmtForWorkI = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
                ApiFmtWorkerThreadI = new Thread(() => ApiFmtAsyncTasksI(l_strWkGrp));
                ApiFmtWorkerThreadI.IsBackground = true;
                ApiFmtWorkerThreadI.Start();

            }
            // Handed over after the loop, when the dictionary holds an event for every workgroup.
            DTS.ShutdownApiFmtEventWork2 = shutdownApiFmtEventWork2;


        }
        #endregion

        #region STMT async tasks
        /// <summary>
        /// Reads the statement settings and starts statement threads per workgroup from
        /// StmtTasks.GetListOfWorkGroup. The order is deletion (V), import report (IV), intraday,
        /// import (I), report creation (III) and then report execution (II). This order means the
        /// task4 events exist before the import workers set them. The task2 events are added after
        /// the task III workers start, and until then their signals are skipped by the ContainsKey
        /// checks.
        /// </summary>
        private void CreateStmtTasks(NameValueCollection p_oAppSet)
        {
            var p_strAsyncUser = p_oAppSet["stmtasyncuser"].ToString();
            var p_strThreadTask = p_oAppSet["stmtasyncfrequency"].ToString();
            var p_strIntradayThreadTask = p_oAppSet["stmtintradayfrequency"].ToString();

            m_iStmtAsyncThreadTasksI = int.Parse(p_oAppSet["stmtasyncthreadtaskI"]);
            m_iStmtAsyncThreadTasksII = int.Parse(p_oAppSet["stmtasyncthreadtaskII"]);
            m_iStmtAsyncThreadTasksIII = int.Parse(p_oAppSet["stmtasyncthreadtaskIII"]);
            m_iStmtAsyncThreadTasksIV = int.Parse(p_oAppSet["stmtasyncthreadtaskIV"]);
            m_iStmtIntradayThread = 1;

            var p_strExceptionFolder = p_oAppSet["stmtasyncexception"].ToString();
            // All four retention values are parsed whether or not deletion is enabled, so each key
            // must hold an integer.
            m_iStmtDeleteDays = int.Parse(p_oAppSet["stmtdeletedays"].ToString());
            m_iRptDeleteDays = int.Parse(p_oAppSet["rptdeletedays"].ToString());
            m_iNtfDeleteDays = int.Parse(p_oAppSet["ntfdeletedays"].ToString());
            m_iStsDeleteDays = int.Parse(p_oAppSet["stsdeletedays"].ToString());
            var p_strDeleteThreadTask = p_oAppSet["stmtdeletefrequency"].ToString();
            m_iStmtAsyncThreadTasksV = 1;

            // A blank user falls back to XRT and a blank frequency to 3600 seconds.
            // stmtintradayfrequency has no such fallback, so a blank value makes int.Parse throw.
            if (string.IsNullOrWhiteSpace(p_strAsyncUser))
                p_strAsyncUser = "XRT";

            if (string.IsNullOrWhiteSpace(p_strThreadTask))
                p_strThreadTask = "3600";

            List<String> l_oWkGrpList = new List<String>();
            //Get workgroup and processfolder
            StmtTasks.GetListOfWorkGroup(ref l_oWkGrpList, p_strExceptionFolder);

            StmtTasks.StmtAsyncUser = p_strAsyncUser;

            //Task5 just for DeleteStmt temporarily
            //statment,notification & status
            if (m_iStmtDeleteDays > 0 || m_iRptDeleteDays > 0 || m_iNtfDeleteDays > 0 || m_iStsDeleteDays > 0)
            {
                // Enabled when any of the statement, report, notification or status retention
                // values is above 0. stmtdeletefrequency is parsed only in that case.
                waitStmtForJobTaskV = new TimeSpan(0, 0, 0, int.Parse(p_strDeleteThreadTask), 0);
                foreach (String l_strWkGrp in l_oWkGrpList)
                {
                    for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksV; l_iItem++)
                    {
                        if (!shutdownStmtEventTask5.ContainsKey(l_strWkGrp))
                            shutdownStmtEventTask5.Add(l_strWkGrp, new AutoResetEvent(false));
                        StmtJobThreadV[l_iItem] = new Thread(() => StmtAsyncTasksV(l_strWkGrp));
                        StmtJobThreadV[l_iItem].IsBackground = true;
                        StmtJobThreadV[l_iItem].Start();
                    }
                }
            }

            //Task4 - In new backup fromat
            waitStmtForJobTaskIV = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // Task IV uses the frequency in seconds as its sleep after a pass that reports more
            // work.
            if (m_iStmtAsyncThreadTasksIV > 99)
                m_iStmtAsyncThreadTasksIV = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksIV; l_iItem++)
                {
                    if (!shutdownStmtEventTask4.ContainsKey(l_strWkGrp))
                        shutdownStmtEventTask4.Add(l_strWkGrp, new AutoResetEvent(false));
                    StmtJobThreadIV[l_iItem] = new Thread(() => StmtAsyncTasksIV(l_strWkGrp));
                    StmtJobThreadIV[l_iItem].IsBackground = true;
                    StmtJobThreadIV[l_iItem].Start();
                }
            }

            //Intraday statment process

            waitStmtForIntraday = new TimeSpan(0, int.Parse(p_strIntradayThreadTask), 0, 0, 0);
            // The TimeSpan built above puts stmtintradayfrequency in the hours argument, so a
            // value of 2 pauses each intraday worker for two hours between passes.
            if (m_iStmtIntradayThread > 99)
                m_iStmtIntradayThread = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtIntradayThread; l_iItem++)
                {
                    if (!shutdownStmtEventTaskIntraday.ContainsKey(l_strWkGrp))
                        shutdownStmtEventTaskIntraday.Add(l_strWkGrp, new AutoResetEvent(false));
                    StmtIntradayThread[l_iItem] = new Thread(() => StmtIntradayTasks(l_strWkGrp));
                    StmtIntradayThread[l_iItem].IsBackground = true;
                    StmtIntradayThread[l_iItem].Start();
                }
            }

            //Task1


            waitStmtForJobTaskI = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // Task I's events are handed to both BKSTMT and StmtTasks after the loop, once every
            // workgroup has one.
            if (m_iStmtAsyncThreadTasksI > 99)
                m_iStmtAsyncThreadTasksI = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksI; l_iItem++)

                {
                    if (!shutdownStmtEventTask1.ContainsKey(l_strWkGrp))
                        shutdownStmtEventTask1.Add(l_strWkGrp, new AutoResetEvent(false));
                    StmtJobThreadI[l_iItem] = new Thread(() => StmtAsyncTasksI(l_strWkGrp));
                    StmtJobThreadI[l_iItem].IsBackground = true;
                    StmtJobThreadI[l_iItem].Start();
                }
            }
            BKSTMT.ShutdownStmtEventTask1 = shutdownStmtEventTask1;
            StmtTasks.ShutdownStmtEventTask1 = shutdownStmtEventTask1;


            //Task3
            waitStmtForJobTaskIII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // Task III's value is the WaitOne timeout, and its events are handed to BKSTMT, so
            // report creation runs once per interval or earlier when signalled.
            if (m_iStmtAsyncThreadTasksIII > 99)
                m_iStmtAsyncThreadTasksIII = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksIII; l_iItem++)

                {
                    if (!shutdownStmtEventTask3.ContainsKey(l_strWkGrp))
                        shutdownStmtEventTask3.Add(l_strWkGrp, new AutoResetEvent(false));
                    StmtJobThreadIII[l_iItem] = new Thread(() => StmtAsyncTasksIII(l_strWkGrp));
                    StmtJobThreadIII[l_iItem].IsBackground = true;
                    StmtJobThreadIII[l_iItem].Start();
                }
            }
            BKSTMT.ShutdownStmtEventTask3 = shutdownStmtEventTask3;

            //Task2



            waitStmtForJobTaskII = new TimeSpan(0, 0, 0, int.Parse(p_strThreadTask), 0);
            // Report execution threads start last. Their events are set by StmtAsyncTasksIII
            // whenever it reports a created job.
            if (m_iStmtAsyncThreadTasksII > 99)
                m_iStmtAsyncThreadTasksII = 99;
            foreach (String l_strWkGrp in l_oWkGrpList)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksII; l_iItem++)

                {
                    if (!shutdownStmtEventTask2.ContainsKey(l_strWkGrp))
                        shutdownStmtEventTask2.Add(l_strWkGrp, new AutoResetEvent(false));
                    StmtJobThreadII[l_iItem] = new Thread(() => StmtAsyncTasksII(l_strWkGrp));
                    StmtJobThreadII[l_iItem].IsBackground = true;
                    StmtJobThreadII[l_iItem].Start();
                }
            }

        }
        #endregion


        /// <summary>
        /// Manually start service on console
        /// </summary>
        /// <param name="args"></param>
        protected override void OnStart(string[] args)
        {
            // Calls DTS.SetForceFormatACE and DTS.CheckXDLO, applies the debug flag, and closes
            // any hosts left open. It then runs the Create methods, hands widget-model and
            // transport settings to the service classes, and builds and opens the hosts. Worker
            // threads start before any host opens, so a failure while building or opening the
            // hosts leaves those threads running.
            try
            {
                DTS.SetForceFormatACE();

                DTS.CheckXDLO();

                //Get command line parameter
                string l_strDebugOption = "";
                // The debug flag is taken only from the second argument, compared
                // case-insensitively. In console mode that is the word after noservice, and under
                // the service manager it comes from the start parameters.
                if (args.Length == 2)
                    l_strDebugOption = args[1];
                if (string.Compare(l_strDebugOption, "/debug", true) == 0)
                {
                    // The same flag is set on all ten classes. Nothing here resets them to false,
                    // so debug stays on until the process ends.
                    DTS.Debug = true;
                    PAY.Debug = true;
                    ApiFmtTasks.Debug = true;
                    PayTasks.Debug = true;
                    StmtTasks.Debug = true;
                    AfTasks.Debug = true;
                    AF.Debug = true;
                    BKSTMT.Debug  = true;
                    TRANSPORT.Debug  = true;
                    APIBANK.Debug = true;

                }
                // Close existing Service Host
                if (serviceHostDTS != null)
                    serviceHostDTS.Close();
                if (serviceHostPAY != null)
                    serviceHostPAY.Close();
                if (serviceHostAF != null)
                    serviceHostAF.Close();
                if (serviceHostTHDPART != null)
                    serviceHostTHDPART.Close();
                if (serviceHostBKSTMT != null)
                    serviceHostBKSTMT.Close();
                if (serviceHostTRANSPORT != null)
                    serviceHostTRANSPORT.Close();
                if (serviceHostAPIBANK != null)
                    serviceHostAPIBANK.Close();
                if (serviceHostHome != null)
                    serviceHostHome.Close();

                //Read from App.config
                NameValueCollection appSettings =
                   (NameValueCollection)System.Configuration.ConfigurationManager.GetSection("ApplicationSettings");

                // Mono's registry loses a key's values when another thread closes the same key at
                // that moment: the install path the payment and statement workers read once is read
                // here, before their threads start together.
                new PayTasks();
                new StmtTasks();

                // Creation order matters. Payment threads and events come first, so the task3
                // dictionary is filled before it is handed to AfTasks. The statement widget model
                // is set before CreateStmtTasks, and AF threads start last.
                CreatePayTasks(appSettings);

                CreateApifmtTasks(appSettings);

                // The statement workers pick their workgroups with the widget model, so it is set
                // before they are created.
                if (!string.IsNullOrWhiteSpace(appSettings["defaultwidgetmodel"].ToString()))
                    StmtTasks.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + appSettings["defaultwidgetmodel"].ToString() + "}";

                CreateStmtTasks(appSettings);

                // Handed over before CreateAfTasks starts any AF thread.
                AfTasks.ShutdownPayEventTask3 = shutdownPayEventTask3;
                CreateAfTasks(appSettings);

                // A blank transport service user falls back to XRT.
                var p_strTrsPrtSrvcUser = appSettings["trsprtsrvcuser"].ToString();
                if (string.IsNullOrWhiteSpace(p_strTrsPrtSrvcUser))
                    p_strTrsPrtSrvcUser = "XRT";
                TRANSPORT.TrsPrtSrvcUser = p_strTrsPrtSrvcUser;
                //WidgetModel

                var p_strWidgetModel = appSettings["defaultwidgetmodel"].ToString();
                // The raw setting is placed unquoted into a JSON object, so a value of [1,2]
                // becomes {"defaultwidgetmodel":[1,2]}. The setting must therefore already be
                // valid JSON, and a plain string needs its own quotes. A blank setting gives empty
                // strings here, while StmtTasks is left unset.
                if (string.IsNullOrWhiteSpace(p_strWidgetModel))
                {
                    BKSTMT.DefaultWidgetModel = "";
                    TRANSPORT.DefaultWidgetModel = "";
                    AF.DefaultWidgetModel = "";
                    THDPART.DefaultWidgetModel = "";
                    AfTasks.DefaultWidgetModel = "";
                    PAY.DefaultWidgetModel = "";
                    APIBANK.DefaultWidgetModel = "";
                }
                else
                {
                    BKSTMT.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    TRANSPORT.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    AF.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    THDPART.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    AfTasks.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    PAY.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                    APIBANK.DefaultWidgetModel = "{\"defaultwidgetmodel\":" + p_strWidgetModel + "}";
                }

                var p_strKeepTmpFile = appSettings["keeptmpfile"].ToString();
                // YES in any case turns KeepTmpFile on and any other non-blank value turns it off.
                // A blank value leaves PAY.KeepTmpFile as it was.
                if (!string.IsNullOrWhiteSpace(p_strKeepTmpFile))
                {
                    if (string.Compare(p_strKeepTmpFile, "YES", true) == 0)
                        PAY.KeepTmpFile = true;
                    else
                        PAY.KeepTmpFile = false;
                }

                //HTTP endpoints
                var p_strHttpEndPoint = appSettings["httpservicehost"].ToString();
                //HTTPS endpoints
                var l_strHttpsEndPoint = appSettings["httpsservicehost"].ToString();
                //Discover "some" of its addresses and use those for base addresses.
                Uri[] httpBaseAddressDTS = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                // Slot 0 always holds the HTTPS address. Slot 1 exists only when httpservicehost
                // is non-blank and is filled further down.
                Uri[] httpBaseAddressPAY = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressAF = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressTHDPART = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressBKSTMT = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressTRANSPORT = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressAPIBANK = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];
                Uri[] httpBaseAddressHome = new Uri[String.IsNullOrWhiteSpace(p_strHttpEndPoint) ? 1 : 2];


                // Create a URI to serve as the base address.
                string l_strHostName = Dns.GetHostName();
                // Each * in the HTTPS setting is replaced with Dns.GetHostName() before the
                // service suffix, such as /DTSPAY, is appended. The setting must form an absolute
                // URI, otherwise the Uri constructor throws and start fails in the generic
                // handler.
                if (l_strHttpsEndPoint.Contains("*"))
                {
                    httpBaseAddressDTS[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTS");
                    httpBaseAddressPAY[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSPAY");
                    httpBaseAddressAF[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSAF");
                    httpBaseAddressTHDPART[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSTHDPART");
                    httpBaseAddressBKSTMT[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSBKSTMT");
                    httpBaseAddressTRANSPORT[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSTRANSPORT");
                    httpBaseAddressAPIBANK[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/CYVOVO");
                    httpBaseAddressHome[0] = new Uri(l_strHttpsEndPoint.Replace("*", l_strHostName) + "/DTSHome");
                }
                else
                {
                    httpBaseAddressDTS[0] = new Uri(l_strHttpsEndPoint + "/DTS");
                    httpBaseAddressPAY[0] = new Uri(l_strHttpsEndPoint + "/DTSPAY");
                    httpBaseAddressAF[0] = new Uri(l_strHttpsEndPoint + "/DTSAF");
                    httpBaseAddressTHDPART[0] = new Uri(l_strHttpsEndPoint + "/DTSTHDPART");
                    httpBaseAddressBKSTMT[0] = new Uri(l_strHttpsEndPoint + "/DTSBKSTMT");
                    httpBaseAddressTRANSPORT[0] = new Uri(l_strHttpsEndPoint + "/DTSTRANSPORT");
                    httpBaseAddressAPIBANK[0] = new Uri(l_strHttpsEndPoint + "/CYVOVO");
                    httpBaseAddressHome[0] = new Uri(l_strHttpsEndPoint + "/DTSHome");
                }

                // Every slot-0 address is written to both the console and Trace, except THDPART,
                // whose HTTPS address is not logged.
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressDTS[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressDTS[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressPAY[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressPAY[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressAF[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressAF[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressBKSTMT[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressBKSTMT[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressTRANSPORT[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressTRANSPORT[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressAPIBANK[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressAPIBANK[0].ToString());
                Console.WriteLine("SCDTS End Point :" + httpBaseAddressHome[0].ToString());
                System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressHome[0].ToString());

                System.Diagnostics.Trace.Flush();

                // Without an HTTP setting the arrays keep one slot and the hosts listen on HTTPS
                // only.
                if (String.IsNullOrWhiteSpace(p_strHttpEndPoint))
                {
                    Console.WriteLine("SCDTS End Point : no http binding");
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point : no http binding");
                    System.Diagnostics.Trace.Flush();
                }

                else
                {
                    // The HTTP setting gets the same * substitution and the same suffixes, so both
                    // schemes expose each service under the same path.
                    if (p_strHttpEndPoint.Contains("*"))
                    {
                        httpBaseAddressDTS[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTS");
                        httpBaseAddressPAY[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSPAY");
                        httpBaseAddressAF[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSAF");
                        httpBaseAddressTHDPART[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSTHDPART");
                        httpBaseAddressBKSTMT[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSBKSTMT");
                        httpBaseAddressTRANSPORT[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSTRANSPORT");
                        httpBaseAddressAPIBANK[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/CYVOVO");
                        httpBaseAddressHome[1] = new Uri(p_strHttpEndPoint.Replace("*", l_strHostName) + "/DTSHome");
                    }
                    else
                    {
                        httpBaseAddressDTS[1] = new Uri(p_strHttpEndPoint + "/DTS");
                        httpBaseAddressPAY[1] = new Uri(p_strHttpEndPoint + "/DTSPAY");
                        httpBaseAddressAF[1] = new Uri(p_strHttpEndPoint + "/DTSAF");
                        httpBaseAddressTHDPART[1] = new Uri(p_strHttpEndPoint + "/DTSTHDPART");
                        httpBaseAddressBKSTMT[1] = new Uri(p_strHttpEndPoint + "/DTSBKSTMT");
                        httpBaseAddressTRANSPORT[1] = new Uri(p_strHttpEndPoint + "/DTSTRANSPORT");
                        httpBaseAddressAPIBANK[1] = new Uri(p_strHttpEndPoint + "/CYVOVO");
                        httpBaseAddressHome[1] = new Uri(p_strHttpEndPoint + "/DTSHome");
                    }
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressDTS[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressDTS[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressPAY[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressPAY[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressAF[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressAF[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressTHDPART[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressTHDPART[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressBKSTMT[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressBKSTMT[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressTRANSPORT[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressTRANSPORT[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressAPIBANK[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressAPIBANK[1].ToString());
                    Console.WriteLine("SCDTS End Point :" + httpBaseAddressHome[1].ToString());
                    System.Diagnostics.Trace.TraceInformation("SCDTS End Point :" + httpBaseAddressHome[1].ToString());
                    System.Diagnostics.Trace.Flush();
                }
                // One host per service type, each given its one or two base addresses. APIBANK is
                // served under /CYVOVO and every other type under a path that contains its name.
                serviceHostDTS = new CorsEnabledService.CorsEnabledServiceHost(typeof(DTS), httpBaseAddressDTS);
                serviceHostPAY = new CorsEnabledService.CorsEnabledServiceHost(typeof(PAY), httpBaseAddressPAY);
                serviceHostAF = new CorsEnabledService.CorsEnabledServiceHost(typeof(AF), httpBaseAddressAF);
                serviceHostTHDPART = new CorsEnabledService.CorsEnabledServiceHost(typeof(THDPART), httpBaseAddressTHDPART);
                serviceHostBKSTMT = new CorsEnabledService.CorsEnabledServiceHost(typeof(BKSTMT), httpBaseAddressBKSTMT);
                serviceHostTRANSPORT = new CorsEnabledService.CorsEnabledServiceHost(typeof(TRANSPORT), httpBaseAddressTRANSPORT);
                serviceHostAPIBANK = new CorsEnabledService.CorsEnabledServiceHost(typeof(APIBANK), httpBaseAddressAPIBANK);
                serviceHostHome = new CorsEnabledService.CorsEnabledServiceHost(typeof(Home), httpBaseAddressHome);

                // Open Service Host
                serviceHostDTS.Open();
                // Hosts open in this order. If one Open throws, the hosts already opened stay open
                // and the exception goes to the handlers below.
                serviceHostPAY.Open();
                serviceHostAF.Open();
                serviceHostTHDPART.Open();
                serviceHostBKSTMT.Open();
                serviceHostTRANSPORT.Open();
                serviceHostAPIBANK.Open();
                serviceHostHome.Open();


                // Closes a Swagger host left from an earlier start, whether or not a new one is
                // built.
                if (serviceHostSwagger != null)
                    serviceHostSwagger.Close();

                var p_strSwaggerHost = appSettings["swaggerhost"].ToString();
                // Only a null or empty swaggerhost skips the Swagger host. Otherwise it is served
                // at swaggerhost followed by /api-docs.
                if (!string.IsNullOrEmpty(p_strSwaggerHost))
                {
                    //URI for Swagger WCF self service
                    System.Uri[] httpBaseAddressSwagger = { new Uri(p_strSwaggerHost + "/api-docs") };
                    serviceHostSwagger = new CorsEnabledService.CorsEnabledServiceHost(typeof(SwaggerWcf.SwaggerWcfEndpoint),
                                        httpBaseAddressSwagger);
                    serviceHostSwagger.Open();
                }
            }
            catch (System.TimeoutException timeProblem)
            {
                // All start failures are caught and traced. Under the service manager they are
                // rethrown so the start fails. In console mode OnStart returns normally, the worker
                // threads already started keep running, and ReadLine blocks until input.
                Console.WriteLine(timeProblem.Message);
                System.Diagnostics.Trace.TraceError(timeProblem.Message);
                System.Diagnostics.Trace.Flush();
                if (!Environment.UserInteractive)
                    throw;
                Console.ReadLine();
            }
            catch (System.ServiceModel.CommunicationException commProblem)
            {
                Console.WriteLine(commProblem.Message);
                System.Diagnostics.Trace.TraceError(commProblem.Message);
                System.Diagnostics.Trace.Flush();
                if (!Environment.UserInteractive)
                    throw;
                Console.ReadLine();
            }
            catch (Exception ex)
            {
                // The generic handler logs the HResult, message and stack trace to the console
                // and to Trace.
                Console.WriteLine("OnStart error : HResult = [" + ex.HResult.ToString()
                                + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                System.Diagnostics.Trace.TraceError("OnStart error : HResult = [" + ex.HResult.ToString()
                                + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                System.Diagnostics.Trace.Flush();
                if (!Environment.UserInteractive)
                    throw;
                Console.ReadLine();
            }

        }


        /// <summary>
        /// Dispose any object when stop
        /// </summary>
        protected override void OnStop()
        {
            // Calls DTS.ExitXDLO first, then closes each host that exists and sets it to null. It
            // then aborts the worker threads held in the thread fields, bounded by the counts read
            // at start. Setting each reference to null makes a repeated OnStop skip it.
            DTS.ExitXDLO();

            if (serviceHostDTS != null)
            {
                serviceHostDTS.Close();
                serviceHostDTS = null;
            }
            if (serviceHostPAY != null)
            {
                serviceHostPAY.Close();
                serviceHostPAY = null;
            }
            if (serviceHostAF != null)
            {
                serviceHostAF.Close();
                serviceHostAF = null;
            }
            if (serviceHostTHDPART != null)
            {
                serviceHostTHDPART.Close();
                serviceHostTHDPART = null;
            }
            if (serviceHostBKSTMT != null)
            {
                serviceHostBKSTMT.Close();
                serviceHostBKSTMT = null;
            }
            if (serviceHostTRANSPORT != null)
            {
                serviceHostTRANSPORT.Close();
                serviceHostTRANSPORT = null;
            }
            if (serviceHostAPIBANK != null)
            {
                serviceHostAPIBANK.Close();
                serviceHostAPIBANK = null;
            }
            if (serviceHostHome != null)
            {
                serviceHostHome.Close();
                serviceHostHome = null;
            }
            if (serviceHostSwagger != null)
            {
                serviceHostSwagger.Close();
                serviceHostSwagger = null;
            }

            // Thread.Abort raises ThreadAbortException inside the worker, which ends its endless
            // loop.
            if (ApiFmtWorkerThreadI != null)
            {
                ApiFmtWorkerThreadI.Abort();
                ApiFmtWorkerThreadI = null;
            }
            if (ApiFmtWorkerThreadII != null)
            {
                ApiFmtWorkerThreadII.Abort();
                ApiFmtWorkerThreadII = null;
            }
            // Loops are bounded by the counts read at start. If a Create method threw before
            // setting a count, that count is still 0 and the loop does nothing.
            for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksI; l_iItem++)
            {
                if (AfJobThreadI[l_iItem] != null)
                {
                    AfJobThreadI[l_iItem].Abort();
                    AfJobThreadI[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksII; l_iItem++)
            {
                if (AfJobThreadII[l_iItem] != null)
                {
                    AfJobThreadII[l_iItem].Abort();
                    AfJobThreadII[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iAfAsyncThreadTasksV; l_iItem++)
            {
                if (AfJobThreadV[l_iItem] != null)
                {
                    AfJobThreadV[l_iItem].Abort();
                    AfJobThreadV[l_iItem] = null;
                }
            }

            //If exiting, also Abort PAY related tasks
            for (int l_iItem = 0; l_iItem < m_iPayAsyncThreadTasksI; l_iItem++)
            {
                if (PayJobThreadI[l_iItem] != null)
                {
                    PayJobThreadI[l_iItem].Abort();
                    PayJobThreadI[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iPayAsyncThreadTasksII; l_iItem++)
            {
                if (PayJobThreadII[l_iItem] != null)
                {
                    PayJobThreadII[l_iItem].Abort();
                    PayJobThreadII[l_iItem] = null;
                }
            }
            //If exiting, also Abort STMT related tasks
            for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksI; l_iItem++)
            {
                if (StmtJobThreadI[l_iItem] != null)
                {
                    StmtJobThreadI[l_iItem].Abort();
                    StmtJobThreadI[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksII; l_iItem++)
            {
                if (StmtJobThreadII[l_iItem] != null)
                {
                    StmtJobThreadII[l_iItem].Abort();
                    StmtJobThreadII[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksIII; l_iItem++)
            {
                if (StmtJobThreadIII[l_iItem] != null)
                {
                    StmtJobThreadIII[l_iItem].Abort();
                    StmtJobThreadIII[l_iItem] = null;
                }
            }
            for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksIV; l_iItem++)
            {
                if (StmtJobThreadIV[l_iItem] != null)
                {
                    StmtJobThreadIV[l_iItem].Abort();
                    StmtJobThreadIV[l_iItem] = null;
                }
            }
            // The statement deletion threads exist only when some retention value was positive,
            // and each slot is still checked for null.
            if (m_iStmtDeleteDays > 0 || m_iRptDeleteDays > 0)
            {
                for (int l_iItem = 0; l_iItem < m_iStmtAsyncThreadTasksV; l_iItem++)
                {
                    if (StmtJobThreadV[l_iItem] != null)
                    {
                        StmtJobThreadV[l_iItem].Abort();
                        StmtJobThreadV[l_iItem] = null;
                    }
                }
            }


        }
        #region Thread procedures - can be run in separate thread

        /// <summary>
        /// Runs ExecuteWorkAsync for one workgroup. The first pass runs at once, and every later
        /// pass waits on the work1 event with no timeout, so it runs again only when that event is
        /// set, here by ApiFmtAsyncTasksII after a fill pass. One ApiFmtTasks instance is reused
        /// for every pass of this thread. An exception escaping the loop is unhandled on this
        /// thread and ends the process.
        /// </summary>
        public static void ApiFmtAsyncTasksI(string p_strWorkGroup)
        {
            ApiFmtTasks APIFmtTasks = new ApiFmtTasks();
            bool l_bImport = true;
            while (true)
            {
                if (!l_bImport)
                    shutdownApiFmtEventWork1[p_strWorkGroup].WaitOne();
                else
                    l_bImport = false;
                APIFmtTasks.ExecuteWorkAsync(p_strWorkGroup);

            }
        }
        /// <summary>
        /// Runs FillWorkAsync and then wakes the execute worker. The first pass neither waits nor
        /// sets work1 unless more work is reported. From then on every pass sets work1. When more
        /// work is reported, it also sets work1, sleeps half the frequency, and skips the next
        /// wait. Otherwise it blocks on work2, which DTS can set.
        /// </summary>
        public static void ApiFmtAsyncTasksII(string p_strWorkGroup)
        {
            ApiFmtTasks APIFmtTasks = new ApiFmtTasks();
            bool l_bExport = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bExport && !l_bMoreWork)
                    shutdownApiFmtEventWork2[p_strWorkGroup].WaitOne();
                APIFmtTasks.FillWorkAsync(p_strWorkGroup, ref l_bMoreWork);
                if (!l_bExport)
                    shutdownApiFmtEventWork1[p_strWorkGroup].Set();
                else
                    l_bExport = false;
                if (l_bMoreWork)
                {
                    shutdownApiFmtEventWork1[p_strWorkGroup].Set();
                    Thread.Sleep(waitApiFmtForWorkII);
                }


            }
        }

        /// <summary>
        /// Runs ExecDematBankFile for one workgroup. Trace: pass 1 skips the wait. If it reports
        /// more work, the thread sets its own event and sleeps. Pass 2 skips the wait again because
        /// of more work. If pass 2 reports none, pass 3's WaitOne consumes the event set in pass 1
        /// and runs once more. After that the thread blocks until AF or AfTasks sets the event.
        /// </summary>
        public static void AfAsyncTasksI(string p_strWorkGroup)
        {
            AfTasks l_oAfTasks = new AfTasks();
            bool l_bImport = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bImport && !l_bMoreWork)
                    shutdownAfEventTask1[p_strWorkGroup].WaitOne();
                l_oAfTasks.ExecDematBankFile(p_strWorkGroup, ref l_bMoreWork);
                if (l_bImport)
                    l_bImport = false;
                if (l_bMoreWork)
                {
                    shutdownAfEventTask1[p_strWorkGroup].Set();
                    Thread.Sleep(waitAfForJobTaskI);
                }
            }
        }

        /// <summary>
        /// Runs AssosBankFileAndProc with the same first-pass, more-work and self-signal pattern as
        /// task I. AfTasks holds this dictionary and can wake the thread.
        /// </summary>
        public static void AfAsyncTasksII(string p_strWorkGroup)
        {
            AfTasks l_oAfTasks = new AfTasks();
            bool l_bTran2OmsImport = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bTran2OmsImport && !l_bMoreWork)
                    shutdownAfEventTask2[p_strWorkGroup].WaitOne();
                l_oAfTasks.AssosBankFileAndProc(p_strWorkGroup, ref l_bMoreWork);
                if (l_bTran2OmsImport)
                    l_bTran2OmsImport = false;
                if (l_bMoreWork)
                {
                    shutdownAfEventTask2[p_strWorkGroup].Set();
                    Thread.Sleep(waitAfForJobTaskII);
                }
            }
        }

        /// <summary>
        /// Runs ExecPostBankFile whenever the task3 event is set or the AF frequency passes,
        /// whichever comes first, with no first-pass shortcut.
        /// </summary>
        public static void AfAsyncTasksIII(string p_strWorkGroup)
        {

            AfTasks l_oAfTasks = new AfTasks();
            while (true)
            {
                shutdownAfEventTask3[p_strWorkGroup].WaitOne(waitAfForJobTaskIII);
                l_oAfTasks.ExecPostBankFile(p_strWorkGroup);
            }
        }

        /// <summary>
        /// Runs ExecAutomate with the same pattern as task I. Its event dictionary is handed to
        /// AfTasks.
        /// </summary>
        public static void AfAsyncTasksIV(string p_strWorkGroup)
        {
            AfTasks l_oAfTasks = new AfTasks();
            bool l_bAutomate = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bAutomate && !l_bMoreWork)
                    shutdownAfEventTask4[p_strWorkGroup].WaitOne();
                l_oAfTasks.ExecAutomate(p_strWorkGroup, ref l_bMoreWork);
                if (l_bAutomate)
                    l_bAutomate = false;
                if (l_bMoreWork)
                {
                    shutdownAfEventTask4[p_strWorkGroup].Set();
                    Thread.Sleep(waitAfForJobTaskIV);
                }
            }
        }

        /// <summary>
        /// Deletes bank files older than afbkfiledeletedays once per afdeletefrequency interval.
        /// The first deletion happens only after the first timeout or signal.
        /// </summary>
        public static void AfAsyncTasksV(string p_strWorkGroup)
        {
            AfTasks l_oAfTasks = new AfTasks();

            while (true)
            {
                shutdownAfEventTask5[p_strWorkGroup].WaitOne(waitAfForJobTaskV);
                l_oAfTasks.DeleteBankFile(p_strWorkGroup, m_iAfBkFileDeleteDays);
            }

        }
        /// <summary>
        /// Runs ExecNotification once per AF frequency interval or earlier on a signal. At most one
        /// thread per workgroup exists.
        /// </summary>
        public static void AfAsyncTasksVI(string p_strWorkGroup)
        {
            AfTasks l_oAfTasks = new AfTasks();

            while (true)
            {
                shutdownAfEventTask6[p_strWorkGroup].WaitOne(waitAfForJobTaskVI);
                l_oAfTasks.ExecNotification(p_strWorkGroup);
            }
        }

        /// <summary>
        /// Runs CreatePayBatch. After the first pass, every pass sets the workgroup's task2 event,
        /// if one exists, to wake PayAsyncTasksII for execution. More work makes it set its own
        /// event and sleep the payment frequency.
        /// </summary>
        public static void PayAsyncTasksI(string p_strWorkGroup)
        {
            PayTasks l_oPayTasks = new PayTasks();
            bool l_bAssembly = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bAssembly && !l_bMoreWork)
                    shutdownPayEventTask1[p_strWorkGroup].WaitOne();
                l_oPayTasks.CreatePayBatch(p_strWorkGroup, ref l_bMoreWork);
                if (!l_bAssembly)
                    { if (shutdownPayEventTask2.ContainsKey(p_strWorkGroup)) shutdownPayEventTask2[p_strWorkGroup].Set(); }
                else
                    l_bAssembly = false;
                if (l_bMoreWork)
                {
                    shutdownPayEventTask1[p_strWorkGroup].Set();
                    Thread.Sleep(waitPayForJobTaskI);
                }
            }
        }
        /// <summary>
        /// Unlike the other workers it starts by waiting, so ExecuteValidPay first runs when PAY,
        /// AfTasks or this loop sets the task3 event. A true l_bValidation makes it set its own
        /// event, sleep, and then run again without waiting.
        /// </summary>
        public static void PayAsyncTasksIII(string p_strWorkGroup)
        {
            PayTasks l_oPayTasks = new PayTasks();
            bool l_bValidation = false;
            while (true)
            {
                if (!l_bValidation)
                    shutdownPayEventTask3[p_strWorkGroup].WaitOne();
                l_oPayTasks.ExecuteValidPay(p_strWorkGroup, ref l_bValidation);
                if (l_bValidation)
                {
                    shutdownPayEventTask3[p_strWorkGroup].Set();
                    Thread.Sleep(waitPayForJobTaskIII);
                }
            }
        }
        /// <summary>
        /// Runs ExecutePayBatch right away, then only when PayAsyncTasksI or this loop sets the
        /// task2 event. After more work it sleeps twice the payment frequency.
        /// </summary>
        public static void PayAsyncTasksII(string p_strWorkGroup)
        {
            PayTasks l_oPayTasks = new PayTasks();
            bool l_bExecution = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bExecution && !l_bMoreWork)
                    shutdownPayEventTask2[p_strWorkGroup].WaitOne();
                else
                    l_bExecution = false;
                l_oPayTasks.ExecutePayBatch(p_strWorkGroup, ref l_bMoreWork);
                if (l_bMoreWork)
                {
                    shutdownPayEventTask2[p_strWorkGroup].Set();
                    Thread.Sleep(waitPayForJobTaskII);
                }
            }
        }

        /// <summary>
        /// Runs ImportStmt. Every pass after the first sets the workgroup's task4 event, if one
        /// exists, waking StmtAsyncTasksIV. More work makes it set its own event and sleep the
        /// statement frequency. BKSTMT and StmtTasks also hold this dictionary.
        /// </summary>
        public static void StmtAsyncTasksI(string p_strWorkGroup)
        {
            StmtTasks l_oStmtTasks = new StmtTasks();
            bool l_bImport = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bImport && !l_bMoreWork)
                    shutdownStmtEventTask1[p_strWorkGroup].WaitOne();
                l_oStmtTasks.ImportStmt(p_strWorkGroup, ref l_bMoreWork);
                if (!l_bImport)
                    { if (shutdownStmtEventTask4.ContainsKey(p_strWorkGroup)) shutdownStmtEventTask4[p_strWorkGroup].Set(); }
                else
                    l_bImport = false;

                if (l_bMoreWork)
                {
                    shutdownStmtEventTask1[p_strWorkGroup].Set();
                    Thread.Sleep(waitStmtForJobTaskI);
                }
            }
        }
        /// <summary>
        /// Runs ExecRptJobStmt right away, then only when StmtAsyncTasksIII or this loop sets the
        /// task2 event. More work leads to a sleep of the statement frequency.
        /// </summary>
        public static void StmtAsyncTasksII(string p_strWorkGroup)
        {
            StmtTasks l_oStmtTasks = new StmtTasks();
            bool l_bStmtRpt = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bStmtRpt && !l_bMoreWork)
                    shutdownStmtEventTask2[p_strWorkGroup].WaitOne();
                else
                    l_bStmtRpt = false;
                l_oStmtTasks.ExecRptJobStmt(p_strWorkGroup, ref l_bMoreWork);
                if (l_bMoreWork)
                {
                    shutdownStmtEventTask2[p_strWorkGroup].Set();
                    Thread.Sleep(waitStmtForJobTaskII);
                }
            }
        }
        /// <summary>
        /// Runs CreateRptJobStmt once per statement interval, or earlier when BKSTMT sets the task3
        /// event. Whenever the call leaves l_bJobStmt true, it wakes the report-execution worker of
        /// the same workgroup.
        /// </summary>
        public static void StmtAsyncTasksIII(string p_strWorkGroup)
        {
            StmtTasks l_oStmtTasks = new StmtTasks();
            bool l_bJobStmt = false;
            while (true)
            {
                shutdownStmtEventTask3[p_strWorkGroup].WaitOne(waitStmtForJobTaskIII);
                l_oStmtTasks.CreateRptJobStmt(p_strWorkGroup, ref l_bJobStmt);
                if (l_bJobStmt)
                    if (shutdownStmtEventTask2.ContainsKey(p_strWorkGroup)) shutdownStmtEventTask2[p_strWorkGroup].Set();
            }
        }
        /// <summary>
        /// Runs DematImpReportStmt right away, then when StmtAsyncTasksI or this loop sets the
        /// task4 event, sleeping the statement frequency after more work.
        /// </summary>
        public static void StmtAsyncTasksIV(string p_strWorkGroup)
        {
            StmtTasks l_oStmtTasks = new StmtTasks();
            bool l_bStmtUpload = true;
            bool l_bMoreWork = false;
            while (true)
            {
                if (!l_bStmtUpload && !l_bMoreWork)
                    shutdownStmtEventTask4[p_strWorkGroup].WaitOne();
                else
                    l_bStmtUpload = false;
                l_oStmtTasks.DematImpReportStmt(p_strWorkGroup, ref l_bMoreWork);
                if (l_bMoreWork)
                {
                    shutdownStmtEventTask4[p_strWorkGroup].Set();
                    Thread.Sleep(waitStmtForJobTaskIV);
                }
            }
        }

        /// <summary>
        /// Needs no event: it runs ImpIntradayStmt at once and then every stmtintradayfrequency
        /// hours, so a signal cannot shorten the pause.
        /// </summary>
        public static void StmtIntradayTasks(string p_strWorkGroup)
        {
            StmtTasks  l_oStmtTasks = new StmtTasks();
            while (true)
            {
                l_oStmtTasks.ImpIntradayStmt(p_strWorkGroup);
                Thread.Sleep(waitStmtForIntraday);
            }
        }


        /// <summary>
        /// Passes all four retention values to DeleteStmtAndRpt once per stmtdeletefrequency
        /// interval, after the first timeout or signal.
        /// </summary>
        public static void StmtAsyncTasksV(string p_strWorkGroup)
        {
            StmtTasks l_oStmtTasks = new StmtTasks();
            while (true)
            {
                shutdownStmtEventTask5[p_strWorkGroup].WaitOne(waitStmtForJobTaskV);
                l_oStmtTasks.DeleteStmtAndRpt(p_strWorkGroup, m_iStmtDeleteDays, m_iRptDeleteDays, m_iNtfDeleteDays, m_iStsDeleteDays);
            }
        }


        #endregion
    }
}

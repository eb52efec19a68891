/*
 * Hosts a set of WCF services (Rights, Transco, Environment, Traces, Home, Security, XDLO and an
 * optional Swagger endpoint) in one Windows service process, which can also run as a console
 * program. OnStart opens a COM server and shares it with XDLO, then reads the ApplicationSettings
 * section and builds one https and an optional http base address per service, replacing "*" with
 * the machine's host name. It then opens the hosts and starts two background loops that share one
 * shutdown event. When started without arguments, it also starts the companion SCASServer service.
 * OnStop reverses this: it ends XDLO, stops SCASServer, closes the COM server and the hosts, and
 * signals the loops; FcsInstaller registers the service under a given user or LocalSystem.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.ServiceProcess;
using System.Configuration;
using System.Collections.Specialized;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.Data.SqlClient;
using System.Diagnostics;
using System.ComponentModel;
using System.Configuration.Install;
using System.Runtime.InteropServices;
using SwaggerWcf;

using Sage.SCPSServer;

namespace Sage.SCPSServer.Service
{
    /// <summary>
    /// The service hosts, worker threads and COM server live in fields so that OnStop can release
    /// what OnStart created.
    /// </summary>
    public class SCSWindowsService : ServiceBase
    {
        /// <summary>
        /// Each host stays null until OnStart creates it, and OnStop sets it back to null after
        /// closing it.
        /// </summary>
        public ServiceHost serviceHostRights = null;
        public ServiceHost serviceHostTransco = null;
        public ServiceHost serviceHostEnvironment = null;
        public ServiceHost serviceHostTraces = null;
        public ServiceHost serviceHostHome = null;
        
        public ServiceHost serviceHostSecurity = null;
        public ServiceHost serviceHostXDLO = null;
        public ServiceHost serviceHostSwagger = null;
        /// <summary>
        /// Both threads are background threads, so they never keep the process alive on their own.
        /// </summary>
        Thread SyncProfileSiteWorkerThread = null;
        Thread XDLORemoveClientSessionThread = null;
        /// <summary>
        /// Both intervals are in seconds from configuration: waitForWork from
        /// syncprofilesitefrequency and waitForXDLO from xdloclientsessiontimeout. They are static
        /// because the static loop methods read them.
        /// </summary>
        static TimeSpan waitForWork;      // Maximum wait time for work to do
        static TimeSpan waitForXDLO;      
        /// <summary>
        /// Shared by both loops; setting it wakes them from their timed wait and makes each return.
        /// Nothing here resets it.
        /// </summary>
        static ManualResetEventSlim shutdownEvent = new ManualResetEventSlim(false);

        /// <summary>
        /// Opened in OnStart, also stored in XDLO.m_oComServer for use by the XDLO service, and
        /// closed in OnStop.
        /// </summary>
        public XDLO_COM_SERVER.CXDLOCOMSERVER m_oComServer;
        public SCSWindowsService()
        {
            // Must match the name FcsInstaller registers, "SCPSServer", so the service control
            // manager can drive this instance.
            this.ServiceName = "SCPSServer";
           
        }

        /// <summary>
        /// String.Equals is an ordinal, case-sensitive comparison, so the name must match the
        /// installed service name exactly.
        /// </summary>
        private static bool IsService(string p_strServiceName)
        {
            try
            {
                return ServiceController.GetServices().Any(serviceController => serviceController.ServiceName.Equals(p_strServiceName));
            }
            catch (NotImplementedException)
            {
                // No service list on this platform (Mono): no companion service to drive.
                return false;
            }
        }

        /// <summary>
        /// Starts the named service only if it is installed and currently stopped, then waits up to
        /// three minutes for Running. Every failure is written to the Application event log and
        /// swallowed, so the caller always continues.
        /// </summary>
        private static void StartService(string p_strServiceName)
        {
            try
            {
                if (IsService(p_strServiceName))
                {
                    var svcController = new ServiceController(p_strServiceName);
                    if (svcController.Status == ServiceControllerStatus.Stopped)
                    {
                        svcController.Start();

                        // If Running is not reached in time, WaitForStatus throws
                        // System.ServiceProcess.TimeoutException, which the general catch below
                        // logs.
                        svcController.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 3, 0));
                    }

                    svcController.Close();
                    svcController.Dispose();
                }
            }
            catch (InvalidOperationException exp)
            {

                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = "Application";
                    eventLog.WriteEntry("Error Starting Service [" + p_strServiceName + "] : [" + exp.Message + "]", EventLogEntryType.Error);
                }
            }
            catch (Exception exp)
            {
                using (EventLog eventLog = new EventLog("Application"))
                {
                    eventLog.Source = "Application";
                    eventLog.WriteEntry("Error Starting Service [" + p_strServiceName + "] : [" + exp.Message + "]", EventLogEntryType.Error);
                }
            }
        }

        /// <summary>
        /// Runs as a console program only when the session is interactive and the first argument is
        /// "noservice" (any case); otherwise it hands the instance to the service control manager.
        /// </summary>
        public static void Main(string[] args)
        {
            SCSWindowsService service = new SCSWindowsService();
            string param = "";
            if (args.Length >= 1)
            {
                param = args[0];
            }
            if (System.Environment.UserInteractive &&
                String.Compare(param, "noservice", true) == 0)
            {
                // All arguments, including "noservice", reach OnStart, so args.Length is at least
                // 1 and OnStart does not start SCASServer in console mode.
                service.OnStart(args);
                Console.WriteLine("Your are starting SCPS Service ...");
                Console.WriteLine("Press any key to stop program");
                // Blocks until input is read from the console, then shuts down through the same
                // OnStop path the service uses.
                Console.Read();
                service.OnStop();
            }
            else
            {
                ServiceBase.Run(service);
            }
        }

        /// <summary>
        /// The order matters: the COM server comes first because XDLO uses it. The hosts open
        /// before the background threads start, and SCASServer is started last.
        /// </summary>
        protected override void OnStart(string[] args)
        {
            // The COM server is created before anything else, with new: creating it from its
            // CLSID aborts the runtime under Mono.
            m_oComServer = new XDLO_COM_SERVER.CXDLOCOMSERVER();

            // A failure in Open is ignored; startup continues and XDLO still receives the
            // instance.
            try
            {
                m_oComServer.Open();
            }
            catch (Exception )
            {
                
            }

            XDLO.m_oComServer = m_oComServer;

            // Flags are matched case-insensitively and other arguments are ignored. "/debug" turns
            // on Debug for all eight classes, and "/verbose" only for XDLO.
            for (int i = 0; i < args.Length; i++)
            {
                if (String.Compare(args[i], "/debug", true) == 0)
                {
                    Rights.Debug = true;
                    Transco.Debug = true;
                    Environment.Debug = true;
                    Traces.Debug = true;
                    Home.Debug = true;
                    Security.Debug = true;
                    XDLO.Debug = true;
                    Tasks.Debug = true;
                }
                if (String.Compare(args[i], "/verbose", true) == 0)
                {
                    XDLO.Verbose = true;
                }
            }
            // Closes any hosts left from an earlier start in this process before replacing them;
            // the Swagger host is handled further down.
            if (serviceHostRights!=null)serviceHostRights.Close();
            if (serviceHostTransco!=null)serviceHostTransco.Close();
            if (serviceHostEnvironment!=null)serviceHostEnvironment.Close();
            if (serviceHostTraces!=null)serviceHostTraces.Close();
            if (serviceHostHome!=null)serviceHostHome.Close();
            if (serviceHostSecurity != null) serviceHostSecurity.Close();
            if (serviceHostXDLO != null) serviceHostXDLO.Close();

            // Every key read in this method must be present in the section, because ToString() is
            // called on each value.
            NameValueCollection appSettings = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
            // Only the exact uppercase value "YES" enables friendly messages.
            Home.ShowFriendlyMessage = (appSettings["showfriendlymessage"].ToString() == "YES");
            string httpserviceHost = appSettings["httpservicehost"].ToString();
            string httpsserviceHost = appSettings["httpsservicehost"].ToString();

            // Each array has a slot for the https address at index 0. A second slot for the http
            // address is added only when httpservicehost is not blank.
            Uri[] baseRightsAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseTranscoAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseEnvironmentAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseTracesAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseHomeAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseSecurityAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];
            Uri[] baseXDLOAddress = new Uri[(String.IsNullOrWhiteSpace(httpserviceHost) ? 1 : 2)];

            String hostname = System.Net.Dns.GetHostName();
            if (httpsserviceHost.Contains("*"))
            {
                baseRightsAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/Rights");
                baseTranscoAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/Transco");
                baseEnvironmentAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/Environment");
                baseTracesAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/Traces");
                baseHomeAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/SCPSHome");
                baseSecurityAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/Security");
                baseXDLOAddress[0] = new Uri(httpsserviceHost.Replace("*", hostname) + "/XDLO");
            }
            else
            {
                baseRightsAddress[0] = new Uri(httpsserviceHost + "/Rights");
                baseTranscoAddress[0] = new Uri(httpsserviceHost + "/Transco");
                baseEnvironmentAddress[0] = new Uri(httpsserviceHost + "/Environment");
                baseTracesAddress[0] = new Uri(httpsserviceHost + "/Traces");
                baseHomeAddress[0] = new Uri(httpsserviceHost + "/SCPSHome");
                baseSecurityAddress[0] = new Uri(httpsserviceHost + "/Security");
                baseXDLOAddress[0] = new Uri(httpsserviceHost + "/XDLO");
            }
            // Each endpoint is written to both the console and the trace listeners, and the trace
            // is flushed, so the addresses show up in either run mode.
            Console.WriteLine("SCPS End Point :" + baseRightsAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseRightsAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseTranscoAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseTranscoAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseEnvironmentAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseEnvironmentAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseTracesAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseTracesAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseHomeAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseHomeAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseSecurityAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseSecurityAddress[0]);
            Console.WriteLine("SCPS End Point :" + baseXDLOAddress[0]);
            System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseXDLOAddress[0]);
            System.Diagnostics.Trace.Flush();

            // A blank http setting leaves only the https addresses, which matches the one-slot
            // arrays allocated above.
            if (String.IsNullOrWhiteSpace(httpserviceHost))
            {
                Console.WriteLine("SCPS End Point : no http binding");
                System.Diagnostics.Trace.TraceInformation("SCPS End Point : no http binding");
                System.Diagnostics.Trace.Flush();
            }
            else 
            {
                if (httpserviceHost.Contains("*"))
                {
                    baseRightsAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/Rights");
                    baseTranscoAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/Transco");
                    baseEnvironmentAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/Environment");
                    baseTracesAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/Traces");
                    baseHomeAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/SCPSHome");
                    baseSecurityAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/Security");
                    baseXDLOAddress[1] = new Uri(httpserviceHost.Replace("*", hostname) + "/XDLO");
                }
                else
                {
                    baseRightsAddress[1] = new Uri(httpserviceHost + "/Rights");
                    baseTranscoAddress[1] = new Uri(httpserviceHost + "/Transco");
                    baseEnvironmentAddress[1] = new Uri(httpserviceHost + "/Environment");
                    baseTracesAddress[1] = new Uri(httpserviceHost + "/Traces");
                    baseHomeAddress[1] = new Uri(httpserviceHost + "/SCPSHome");
                    baseSecurityAddress[1] = new Uri(httpserviceHost + "/Security");
                    baseXDLOAddress[1] = new Uri(httpserviceHost + "/XDLO");
                }
                Console.WriteLine("SCPS End Point :" + baseRightsAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseRightsAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseTranscoAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseTranscoAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseEnvironmentAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseEnvironmentAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseTracesAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseTracesAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseHomeAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseHomeAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseSecurityAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseSecurityAddress[1]);
                Console.WriteLine("SCPS End Point :" + baseXDLOAddress[1]);
                System.Diagnostics.Trace.TraceInformation("SCPS End Point :" + baseXDLOAddress[1]);
                System.Diagnostics.Trace.Flush();
            }

            // Blank values fall back to "XRT" for the user and "3600" seconds for the frequency.
            // The exception setting has no default and is passed on as read.
            string syncProfileSiteUser = appSettings["syncprofilesiteuser"].ToString();
            string syncProfileFrequency = appSettings["syncprofilesitefrequency"].ToString();
            string syncProfileSiteException = appSettings["syncprofilesiteexception"].ToString();
            if (String.IsNullOrWhiteSpace(syncProfileSiteUser))
            {
                syncProfileSiteUser = "XRT";
            }
            if (String.IsNullOrWhiteSpace(syncProfileFrequency))
            {
                syncProfileFrequency = "3600";
            }

            string xdlOClientSessionTimeout = appSettings["xdloclientsessiontimeout"].ToString();
            if (String.IsNullOrWhiteSpace(xdlOClientSessionTimeout))
            {
                xdlOClientSessionTimeout = "60";
            }
            // The value must be a whole number of seconds; int.Parse throws on anything else, and
            // OnStart fails there.
            XDLO.ClientSessionTimeout = int.Parse(xdlOClientSessionTimeout);

            // Each host serves one service type on every base address built above, one or two
            // depending on the http setting.
            serviceHostRights = new CorsEnabledService.CorsEnabledServiceHost(typeof(Rights),baseRightsAddress);
            serviceHostTransco = new CorsEnabledService.CorsEnabledServiceHost(typeof(Transco), baseTranscoAddress);
            serviceHostEnvironment = new CorsEnabledService.CorsEnabledServiceHost(typeof(Environment), baseEnvironmentAddress);
            serviceHostTraces = new CorsEnabledService.CorsEnabledServiceHost(typeof(Traces), baseTracesAddress);
            serviceHostHome = new CorsEnabledService.CorsEnabledServiceHost(typeof(Home), baseHomeAddress);
            serviceHostSecurity = new CorsEnabledService.CorsEnabledServiceHost(typeof(Security), baseSecurityAddress);
            serviceHostXDLO = new CorsEnabledService.CorsEnabledServiceHost(typeof(XDLO),baseXDLOAddress);

            // Hosts open in this order; if one throws, the rest stay unopened and OnStart ends
            // with that exception.
            serviceHostRights.Open();
            serviceHostTransco.Open();
            serviceHostEnvironment.Open();
            serviceHostTraces.Open();
            serviceHostHome.Open();
            serviceHostSecurity.Open();
            serviceHostXDLO.Open();


            // The frequency is read as seconds, so "3600" gives a one-hour wait between
            // synchronisation runs.
            waitForWork = new TimeSpan(0, 0, 0, int.Parse(syncProfileFrequency), 0);

            //60 = 1 Minute,
            //300 = 5 Minutes,
            //3600 = 1 Hour
            //43200 = 12 Hours,
            //86400 = 24 Hours
            //604800 = 7 Days,
            //2592000 = 30 Days

            // Start Synchro thread
            Tasks.SyncProfileSiteUser = syncProfileSiteUser;
            // Tasks settings are stored before the thread starts, so its first run already sees
            // them.
            Tasks.SyncProfileSiteException = syncProfileSiteException;
            SyncProfileSiteWorkerThread = new Thread(() => SyncProfileAndSite());
            SyncProfileSiteWorkerThread.IsBackground = true;
            SyncProfileSiteWorkerThread.Start();

            // Start XDLO Timeout thread

            waitForXDLO = new TimeSpan(0, 0, 0, int.Parse(xdlOClientSessionTimeout), 0);
            // With the default "60", the session cleanup runs about once a minute.
            XDLORemoveClientSessionThread = new Thread(() => XDLORemoveClientSession());
            XDLORemoveClientSessionThread.IsBackground = true;
            XDLORemoveClientSessionThread.Start();

            // The Swagger host is optional: it is created only when swaggerhost is not empty, and
            // it serves documentation at swaggerhost + "/api-docs".
            if (serviceHostSwagger != null) serviceHostSwagger.Close();
            string swaggerHost = appSettings["swaggerhost"].ToString();
            if (!String.IsNullOrEmpty(swaggerHost))
            {
                Uri[] baseSwaggerAddress = new Uri[] { new Uri(swaggerHost + "/api-docs")};
                serviceHostSwagger = new CorsEnabledService.CorsEnabledServiceHost(typeof(SwaggerWcfEndpoint), baseSwaggerAddress);
                serviceHostSwagger.Open();
            }
            XDLO.CheckXDLO();

			// Only a start without parameters starts SCASServer, so console mode ("noservice") and
			// a start with "/debug" or "/verbose" leave it alone.
			if (args.Length == 0)
            {
                StartService("SCASServer");
            }
        }

        /// <summary>
        /// Ends XDLO and stops SCASServer before closing the COM server and the hosts. It signals
        /// the shared event last, which releases both background loops.
        /// </summary>
        protected override void OnStop()
        {
            XDLO.ExitXDLO();

            // SCASServer is stopped only if it is installed and running, and the wait for Stopped
            // has no time limit.
            if (IsService("SCASServer"))
            {
                var svcController = new ServiceController("SCASServer");
                if (svcController.Status == ServiceControllerStatus.Running)
                {
                    svcController.Stop();
                    svcController.WaitForStatus(ServiceControllerStatus.Stopped);

                    svcController.Close();
                    svcController.Dispose();
                }
            }

            if (m_oComServer != null)
                m_oComServer.Close();

            if (serviceHostRights != null)
            {
                serviceHostRights.Close();
                serviceHostRights = null;
            }
            if (serviceHostTransco != null)
            {
                serviceHostTransco.Close();
                serviceHostTransco = null;
            }
            if (serviceHostEnvironment != null)
            {
                serviceHostEnvironment.Close();
                serviceHostEnvironment = null;
            }
            if (serviceHostTraces != null)
            {
                serviceHostTraces.Close();
                serviceHostTraces = null;
            }
            if (serviceHostHome != null)
            {
                serviceHostHome.Close();
                serviceHostHome = null;
            }
            if (serviceHostSecurity != null)
            {
                serviceHostSecurity.Close();
                serviceHostSecurity = null;
            }
            if (serviceHostXDLO!= null)
            {
                serviceHostXDLO.Close();
                serviceHostXDLO= null;
            }
            if (serviceHostSwagger != null)
            {
                serviceHostSwagger.Close();
                serviceHostSwagger = null;
            }

            // Setting the event wakes both loops so they return. Only the synchronisation thread
            // is also aborted and cleared, while the session-cleanup thread ends by itself when it
            // sees the event.
            if (SyncProfileSiteWorkerThread != null)
            {
                shutdownEvent.Set();
                SyncProfileSiteWorkerThread.Abort();
                SyncProfileSiteWorkerThread = null;
            }
        }

        /// <summary>
        /// The loop waits a full interval before each run, so the first synchronisation happens one
        /// interval after startup. It returns as soon as the shutdown event is set, and one Tasks
        /// instance is reused for every run.
        /// </summary>
        public static void SyncProfileAndSite()
        {
            Tasks task = new Tasks();
            while (true)
            {
                shutdownEvent.Wait(waitForWork);
                if (shutdownEvent.IsSet)
                {
                    return;
                }
                task.SyncProfileAndSite();
            }
        }

        /// <summary>
        /// Follows the same wait-then-work pattern as SyncProfileAndSite, calling
        /// XDLO.RemoveClientSession once per waitForXDLO interval until shutdown is signalled.
        /// </summary>
        public static void XDLORemoveClientSession()
        {
            while (true)
            {
                shutdownEvent.Wait(waitForXDLO);
                if (shutdownEvent.IsSet)
                {
                    return;
                }
                XDLO.RemoveClientSession();
            }
        }

    }
    /// <summary>
    /// RunInstaller(true) lets installer tools find this class. The service is registered under the
    /// same name the service sets at run time and starts automatically.
    /// </summary>
    [RunInstaller(true)]
    public class FcsInstaller : Installer
    {
        private ServiceProcessInstaller process;
        private ServiceInstaller service;

        public FcsInstaller()
        {
            process = new ServiceProcessInstaller();
            // User is the default account; OnBeforeInstall switches to LocalSystem when no user is
            // passed.
            process.Account = ServiceAccount.User;
            
            service = new ServiceInstaller();
            service.ServiceName = "SCPSServer";
            service.StartType = ServiceStartMode.Automatic;
            service.Description = "Sage XRT Administration Service";

            Installers.Add(process);
            Installers.Add(service);
        }

        /// <summary>
        /// Returns "" when the key was not supplied, because the null value makes ToString() throw
        /// and the catch turns that into "".
        /// </summary>
        public string GetContextParameter(string key)
        {
            string sValue = "";
            try
            {
                sValue = this.Context.Parameters[key].ToString();
            }
            catch
            {
                sValue = "";
            }
            return sValue;
        }

        /// <summary>
        /// Reads "user" and "password" from the install parameters and trims them. A non-empty user
        /// and password are applied to the process installer, and a blank user selects the
        /// LocalSystem account.
        /// </summary>
        protected override void OnBeforeInstall(System.Collections.IDictionary savedState)
        {
            base.OnBeforeInstall(savedState);
            string user = GetContextParameter("user").Trim();
            string password = GetContextParameter("password").Trim();

            if (user != "")
            {
                this.process.Username = user;

            }
            if (password != "")
            {
                this.process.Password = password;
            }

            if (user == "")
            {
                this.process.Account = ServiceAccount.LocalSystem;
            }
        }
    }
}

/*
 * Runs the authentication WCF services either as a Windows service or, when started interactively
 * with "noservice" as the first argument, as a console program that stops on a key press. OnStart
 * reads the ApplicationSettings section, copies its values into static members of Auth, builds the
 * Auth and AuthNT endpoint addresses, and opens CORS-enabled hosts for them plus an optional
 * Swagger host. OnStop closes and clears each host. The installer registers the service under the
 * same name to run as LocalSystem.
 */
namespace Sage.SCPSSServer.Service
{
    using System;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Configuration;
    using System.Configuration.Install;
    using System.ServiceModel;
    using System.ServiceProcess;
    using System.Diagnostics;
    using System.Net;
    using Sage.SCASServer;

    public class SCSWindowsService : ServiceBase
    {

        public ServiceHost serviceHostAuth = null;
        public ServiceHost serviceHostAuthNT = null;
        public ServiceHost serviceHostSwagger = null;

        public SCSWindowsService()
        {
            // Must match the ServiceName set in FcsInstaller, or the installed service entry will
            // not correspond to this class.
            ServiceName = "SCASServer";
        }

        public static void Main(string[] args)
        {
            SCSWindowsService service = new SCSWindowsService();
            String serviceCommand = "";
            if (args.Length >= 1)
            {
                serviceCommand = args[0];
            }
            // The "noservice" comparison ignores case, and the full args array is passed to
            // OnStart, so "noservice /debug" also turns on debug mode.
            if (Environment.UserInteractive && String.Compare(serviceCommand, "noservice", true) == 0)
            {
                service.OnStart(args);
                Console.WriteLine("Your are starting SCAS Service ...");
                Console.WriteLine("Press any key to stop program");
                Console.Read();
                service.OnStop();
                return;
            }
            // Log
            Trace.TraceInformation("Your are starting SCAS Service.");
            // ServiceBase.Run blocks until the service is stopped, so the trace lines after it are
            // written at shutdown.
            Run(service);
            // Log
            Trace.TraceInformation("SCAS service started.");
            Trace.Flush();
        }

        protected override void OnStart(string[] args)
        {
            String debugArg = "";
            // The debug flag is read only when there are exactly two arguments, with the second
            // compared to "/debug" ignoring case.
            if (args.Length == 2)
            {
                debugArg = args[1];
            }
            if (String.Compare(debugArg, "/debug", true) == 0)
            {
                Auth.Debug = true;
            }
            // Closing any existing hosts lets OnStart run again without leaving the previous
            // listeners open.
            if (serviceHostAuth != null)
            {
                serviceHostAuth.Close();
            }
            if (serviceHostAuthNT != null)
            {
                serviceHostAuthNT.Close();
            }
            // Read cfg Info
            NameValueCollection section = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
            // Each key must exist in the section, because a missing key gives null and ToString
            // then throws, aborting the start. Only an exact, case-sensitive "YES" enables
            // friendly messages, and whitelist entries are split on commas without trimming.
            Auth.SerialNumber = section["serialnumberforpwdcrypt"].ToString();
            Auth.ShowFriendlyMessage = section["showfriendlymessage"].ToString() == "YES";
            Auth.RedirectWhitelistHost = section["redirectwhitelisthost"].ToString().Split(',');
            //Session Duration : 0 to 10
            int sessionDuration = int.Parse(section["sessionduration"].ToString());
            if (sessionDuration < 0)
            {
                sessionDuration = 0;
            }
            else if (sessionDuration > 10)
            {
                sessionDuration = 10;
            }
            Auth.SessionDuration = sessionDuration;
            string httpServiceHost = section["httpservicehost"].ToString();
            string httpsServiceHost = section["httpsservicehost"].ToString();
            // Index 0 always holds the HTTPS address and index 1 the HTTP one; both arrays have
            // only one slot when the HTTP host is blank.
            Uri[] serviceAddress = new Uri[string.IsNullOrWhiteSpace(httpServiceHost) ? 1 : 2];
            Uri[] serviceAddressNT = new Uri[string.IsNullOrWhiteSpace(httpServiceHost) ? 1 : 2];

            string HostName = Dns.GetHostName();

            // A "*" in the configured address is replaced with this machine's host name.
            if (httpsServiceHost.Contains("*"))
            {
                serviceAddress[0] = new Uri(httpsServiceHost.Replace("*", HostName));
            }
            else
            {
                serviceAddress[0] = new Uri(httpsServiceHost);
            }
            Console.WriteLine("SCAS End Point :" + serviceAddress[0]);
            Trace.TraceInformation("SCAS End Point :" + serviceAddress[0]);
            // The AuthNT address is derived by replacing every case-sensitive "Auth" in the URI
            // with "AuthNT", so a path ending in "/Auth" becomes "/AuthNT".
            serviceAddressNT[0] = new Uri(serviceAddress[0].AbsoluteUri.Replace("Auth", "AuthNT"));
            Console.WriteLine("SCAS End Point :" + serviceAddressNT[0]);
            Trace.TraceInformation("SCAS End Point :" + serviceAddressNT[0]);
            Trace.Flush();

            if (string.IsNullOrWhiteSpace(httpServiceHost))
            {
                Console.WriteLine("SCAS End Point : no http binding");
                Trace.TraceInformation("SCAS End Point : no http binding");
                Trace.Flush();
            }
            else
            {
                if (httpServiceHost.Contains("*"))
                {
                    serviceAddress[1] = new Uri(httpServiceHost.Replace("*", HostName));
                }
                else
                {
                    serviceAddress[1] = new Uri(httpServiceHost);
                }
                Console.WriteLine("SCAS End Point :" + serviceAddress[1]);
                Trace.TraceInformation("SCAS End Point :" + serviceAddress[1]);
                serviceAddressNT[1] = new Uri(serviceAddress[1].AbsoluteUri.Replace("Auth", "AuthNT"));
                Console.WriteLine("SCAS End Point :" + serviceAddressNT[1]);
                Trace.TraceInformation("SCAS End Point :" + serviceAddressNT[1]);
                Trace.Flush();
            }


            // A blank service user falls back to "XRT".
            string srvcUser = section["srvcuser"].ToString();
            if (string.IsNullOrWhiteSpace(srvcUser))
            {
                srvcUser = "XRT";
            }
            Auth.SrvcUser = srvcUser;


            serviceHostAuth = new CorsEnabledService.CorsEnabledServiceHost(typeof(Auth), serviceAddress);
            serviceHostAuthNT = new CorsEnabledService.CorsEnabledServiceHost(typeof(AuthNT), serviceAddressNT);

            // Auth is opened before AuthNT; if either Open throws, the start fails and the Swagger
            // host is not created.
            serviceHostAuth.Open();
            serviceHostAuthNT.Open();
            if (serviceHostSwagger != null)
            {
                serviceHostSwagger.Close();
            }
            string swaggerhost = section["swaggerhost"].ToString();
            // Only an empty or missing-value swaggerhost skips the Swagger host; otherwise
            // "/api-docs" is appended to form its single address.
            if (!String.IsNullOrEmpty(swaggerhost))
            {
                Uri[] serviceAddress1 = { new Uri(swaggerhost + "/api-docs") };
                serviceHostSwagger = new CorsEnabledService.CorsEnabledServiceHost(typeof(SwaggerWcf.SwaggerWcfEndpoint), serviceAddress1);
                serviceHostSwagger.Open();
            }
           
            // Runs last, after every host has been opened.
            Sage.SCASServer.Auth.CheckXDLO();
        }

        protected override void OnStop()
        {
            // Each host is set to null after closing, so a second OnStop or a later OnStart does
            // not close it again.
            if (serviceHostAuth != null)
            {
                serviceHostAuth.Close();
                serviceHostAuth = null;
            }
            if (serviceHostAuthNT != null)
            {
                serviceHostAuthNT.Close();
                serviceHostAuthNT = null;
            }
            if (serviceHostSwagger != null)
            {
                serviceHostSwagger.Close();
                serviceHostSwagger = null;
            }
        }
    }

    /// <summary>
    /// RunInstaller(true) lets installer tools discover this class and register the service process
    /// and service entry it adds.
    /// </summary>
    [RunInstaller(true)]
    public class FcsInstaller : Installer
    {
        private ServiceProcessInstaller process;
        private ServiceInstaller service;

        public FcsInstaller()
        {
            process = new ServiceProcessInstaller();
            process.Account = ServiceAccount.LocalSystem;
            service = new ServiceInstaller();
            service.ServiceName = "SCASServer";
            service.Description = "Sage XRT Authentication Service";

            Installers.Add(process);
            Installers.Add(service);
        }
    }
}

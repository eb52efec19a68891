/*
 * Runs the authentication web services as a Windows service, or as a console program when started
 * interactively with "noservice" as the first argument. OnStart reads the ApplicationSettings
 * section into static settings on Auth, builds the base addresses for the Auth and AuthNT hosts
 * and an optional Swagger host, and opens them. When it gets no start arguments, it also starts a
 * set of companion Windows services. OnStop closes the hosts and stops those companions, killing
 * the SCDTSServer process by name if that service does not stop within ten seconds. The installer
 * registers the service under the same name and picks its run account from the install parameters.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.ServiceProcess;
using System.ServiceModel;
using System.Configuration.Install;
using System.Collections.Specialized;
using System.Collections;
using System.Configuration;
using System.Diagnostics;
using System.Collections.Generic;
using CorsEnabledService;
using Sage.SCASServer;

namespace Sage.SCASSServer.Service
{
	public class SCSWindowsService : ServiceBase
	{
		/// <summary>
		/// Kept as fields so OnStop can close them, and so a repeated OnStart closes any host still
		/// open.
		/// </summary>
		public ServiceHost serviceHostAuth;
		public ServiceHost serviceHostAuthNT;
		public ServiceHost serviceHostSwagger;
		public SCSWindowsService()
		{
			// Name the Windows Service
			ServiceName = "SCASServer";
		}

		// Return true if a service is Exist
		private static bool IsService(string p_strServiceName)
		{
			try
			{
				// Compares the short service name with a case-sensitive ordinal match; display
				// names are not checked.
				return ServiceController.GetServices().Any(serviceController => serviceController.ServiceName.Equals(p_strServiceName));
			}
			catch (NotImplementedException)
			{
				// No service list on this platform (Mono): no companion service to drive.
				return false;
			}
		}

		// Return array of services name starting with PrefixService
		private static string[] ContainService(string p_strServiceName)
		{
			ServiceController[] services;
			try
			{
				services = ServiceController.GetServices();
			}
			catch (NotImplementedException)
			{
				// With no service list, the prefix search below returns an empty array and nothing
				// is started or stopped.
				services = new ServiceController[0];
			}
			List<string> list = new List<string>();
			for (int i = 0; i < services.Length; i++)
			{
				// Case-sensitive prefix match: "Sage.Next.BatchTasks.Import" matches the prefix
				// "Sage.Next.BatchTasks".
				if (services[i].ServiceName.StartsWith(p_strServiceName))
				{
					list.Add(services[i].ServiceName);
				}
			}
			return list.ToArray();
		}

		private static void StartService(string p_strServiceName)
		{
			try
			{
				// A service that is not installed is skipped silently.
				if (IsService(p_strServiceName))
				{
					ServiceController sc = new ServiceController(p_strServiceName);
					// Only a stopped service is started; one that is already running or pending is
					// left alone. A start that has not reached Running within three minutes throws
					// a timeout, which the catch below logs.
					if (sc.Status == ServiceControllerStatus.Stopped)
					{
						sc.Start();
						sc.WaitForStatus(ServiceControllerStatus.Running, new TimeSpan(0, 3, 0));
					}
					sc.Close();
					sc.Dispose();
				}
			}
			catch (System.InvalidOperationException err)
			{
				// Both handlers write the same entry to the Application event log, so a failure
				// never stops OnStart from going on to the next service.
				using (EventLog appLog = new EventLog("Application"))
				{
					appLog.Source = "Application";
					appLog.WriteEntry("Error Starting Service [" + p_strServiceName + "] : [" + err.Message + "]", EventLogEntryType.Error);
				}
			}
			catch (Exception err)
			{
				using (EventLog appLog = new EventLog("Application"))
				{
					appLog.Source = "Application";
					appLog.WriteEntry("Error Starting Service [" + p_strServiceName + "] : [" + err.Message + "]", EventLogEntryType.Error);
				}
			}
		}

		public static void Main(string[] args)
		{
			SCSWindowsService xws = new SCSWindowsService();
			String strarg = "";
			if (args.Length >= 1)
				strarg = args[0];

			// Check to see if we're running in interactive mode.
			if (Environment.UserInteractive && (string.Compare(strarg, "noservice", true) == 0))
			{
				// The full args array is passed on, so args.Length is at least 1 and OnStart skips
				// starting the companion services. Running "noservice /debug" turns on Auth.Debug.
				xws.OnStart(args);
				System.Console.WriteLine("Your are starting SCAS Service ...");
				System.Console.WriteLine("Press any key to stop program");
				System.Console.Read();
				xws.OnStop();
			}
			else
			{
				Trace.TraceInformation("Your are starting SCAS Service.");
				// Run blocks until the service stops, so the trace line after it is written at
				// shutdown.
				ServiceBase.Run(xws);
				Trace.TraceInformation("SCAS service started.");
				Trace.Flush();
			}
		}

		protected override void OnStart(string[] args)
		{
			// DEBUG
			string strArg = "";
			// Debug mode needs exactly two arguments, with the second one equal to "/debug" in any
			// case.
			if (args.Length == 2)
				strArg = args[1];
			if (string.Compare(strArg, "/debug", true) == 0)
			{
				Auth.Debug = true;
			}
			if (serviceHostAuth != null)
			{
				serviceHostAuth.Close();
			}
			if (serviceHostAuthNT != null)
			{
				serviceHostAuthNT.Close();
			}
			// Every key read below with ToString is required: a missing key returns null, the call
			// throws, and the start fails.
			NameValueCollection myParams = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
			if (!string.IsNullOrWhiteSpace((myParams["websitehostdefault"])))
			{
				string[] tabWHD = myParams["websitehostdefault"].Split(',');
				string phost = "";
				string pdefaulthost = "";

				for (int i = 0; i < tabWHD.Length; i++)
				{
					int indexDP = tabWHD[i].IndexOf(':');
					if (indexDP != -1)
					{
						phost = tabWHD[i].Substring(0, indexDP);
						pdefaulthost = tabWHD[i].Substring(indexDP + 1, tabWHD[i].Length - indexDP - 1);
						if (!Auth.HashWebsitehostdefault.ContainsKey(phost.ToUpper()))
						{
							Auth.HashWebsitehostdefault.Add(phost, pdefaulthost);
						}
					}

				}
			}
			Auth.SerialNumber = myParams["serialnumberforpwdcrypt"].ToString();
			// Only the exact upper-case value "YES" turns on friendly messages.
			Auth.ShowFriendlyMessage = myParams["showfriendlymessage"].ToString() == "YES";
			Auth.RedirectWhitelistHost = myParams["redirectwhitelisthost"].ToString().Split(',');
			Auth.CacheGenerateTokenDuration = Int32.Parse(myParams["generatetokencache"].ToString());

			var strFSCASS = myParams["friendlyscasserver"].ToString();
			// A comma list gives several servers, a single value gives one, and an empty value
			// gives an empty array.
			if (strFSCASS.Contains(","))
			{
				Auth.FriendlySCASServer = strFSCASS.Split(',');
			}
			else if (!string.IsNullOrEmpty(strFSCASS))
			{
				Auth.FriendlySCASServer = new string[] { strFSCASS };
			}
			else
			{
				Auth.FriendlySCASServer = new string[] { };
			}

			var SessionDuration = Int32.Parse(myParams["sessionduration"].ToString());
			// The value is clamped to the range 0 to 10: 25 becomes 10 and -3 becomes 0.
			if (SessionDuration < 0)
				SessionDuration = 0;
			else if (SessionDuration > 10)
				SessionDuration = 10;

			Auth.SessionDuration = SessionDuration;

			var strHttpServiceHost = myParams["httpservicehost"].ToString();
			var strServiceHost = myParams["httpsservicehost"].ToString();

			// Index 0 always holds the https address. A second slot for the http address exists
			// only when httpservicehost is set.
			Uri[] baseAddress = new Uri[string.IsNullOrWhiteSpace(strHttpServiceHost) ? 1 : 2];
			Uri[] baseAddressNT = new Uri[string.IsNullOrWhiteSpace(strHttpServiceHost) ? 1 : 2];

			string hostName = System.Net.Dns.GetHostName();
			if (strServiceHost.Contains("*"))
			{
				baseAddress[0] = new Uri(strServiceHost.Replace("*", hostName));
			}
			else
			{
				baseAddress[0] = new Uri(strServiceHost);
			}

			Console.WriteLine("SCAS End Point :" + baseAddress[0]?.ToString());
			Trace.TraceInformation("SCAS End Point :" + baseAddress[0]?.ToString());
			// Every "Auth" in the URI is replaced, with case-sensitive matching, so ".../Auth"
			// becomes ".../AuthNT".
			baseAddressNT[0] = new Uri(baseAddress[0].AbsoluteUri.Replace("Auth", "AuthNT"));
			Console.WriteLine("SCAS End Point :" + baseAddressNT[0]?.ToString());
			Trace.TraceInformation("SCAS End Point :" + baseAddressNT[0]?.ToString());
			Trace.Flush();

			if (string.IsNullOrWhiteSpace(strHttpServiceHost))
			{
				Console.WriteLine("SCAS End Point : no http binding");
				Trace.TraceInformation("SCAS End Point : no http binding");
				Trace.Flush();
			}
			else
			{
				if (strHttpServiceHost.Contains("*"))
				{
					baseAddress[1] = new Uri(strHttpServiceHost.Replace("*", hostName));
				}
				else
				{
					baseAddress[1] = new Uri(strHttpServiceHost);
				}
				Console.WriteLine("SCAS End Point :" + baseAddress[1]?.ToString());
				Trace.TraceInformation("SCAS End Point :" + baseAddress[1]?.ToString());
				baseAddressNT[1] = new Uri(baseAddress[1].AbsoluteUri.Replace("Auth", "AuthNT"));
				Console.WriteLine("SCAS End Point :" + baseAddressNT[1]?.ToString());
				Trace.TraceInformation("SCAS End Point :" + baseAddressNT[1]?.ToString());
				Trace.Flush();
			}
			var srvcuser = myParams["srvcuser"].ToString();
			if (string.IsNullOrWhiteSpace(srvcuser))
				srvcuser = "XRT";
			Auth.SrvcUser = srvcuser;
			// Both hosts are built here but opened only after the SAML token table is loaded.
			serviceHostAuth = new CorsEnabledServiceHost(typeof(Auth), baseAddress);
			serviceHostAuthNT = new CorsEnabledServiceHost(typeof(AuthNT), baseAddressNT);
			var urlsamltoken = myParams["urlsamltoken"].ToString();
			if (string.IsNullOrWhiteSpace(urlsamltoken))
			{
				// An empty setting replaces the table; otherwise entries are added to the existing
				// Auth.UrlSamlToken.
				Auth.UrlSamlToken = new Hashtable(10);
			}
			else
			{
				string[] tabReplaceSamlToken = urlsamltoken.Split(',');
				for (int i = 0; i < tabReplaceSamlToken.Length; i++)
				{
					// One wrapping character is stripped from each end of an entry, and the rest
					// must split on ';' into three fields. "[a;b;c]" stores the key "ab" with the
					// value "c". Any other field count throws and the start fails, as does a
					// duplicate key on Add.
					string[] details = tabReplaceSamlToken[i].Substring(1, tabReplaceSamlToken[i].Length - 2).Split(';');
					if (details.Length == 3)
					{
						Auth.UrlSamlToken.Add(details[0] + details[1], details[2]);
					}
					else
					{
						throw new Exception("urlsamltoken not well formatted");
					}
				}
			}
			serviceHostAuth.Open();
			serviceHostAuthNT.Open();
			if (serviceHostSwagger != null)
			{
				serviceHostSwagger.Close();
			}
			var swaggerHost = myParams["swaggerhost"].ToString();
			if (!string.IsNullOrEmpty(swaggerHost))
			{
				// Swagger is served at swaggerhost followed by "/api-docs", and only when
				// swaggerhost is set.
				Uri[] baseAddresses = { new Uri(swaggerHost + "/api-docs") };
				serviceHostSwagger = new CorsEnabledServiceHost(typeof(SwaggerWcf.SwaggerWcfEndpoint), baseAddresses);
				serviceHostSwagger.Open();
			}
			Auth.CheckXDLO();

			// Companion services are started only when the service is started with no arguments.
			// They go in this order, then every service whose name begins with the batch-task
			// prefix.
			if (args.Length == 0)
			{
				StartService("SCDTSServer");
				StartService("XRT LAD Server");
				StartService("XRT Communication Monitor");
				StartService("XRT Signature Monitor");
				StartService("Sage.Eb.ComSign.Api");
				StartService("Redis");
				string[] listServices = ContainService("Sage.Next.BatchTasks");
				if (listServices.Length > 0)
				{
					for (int i = 0; i < listServices.Length; i++)
					{
						StartService(listServices[i]);
					}
				}
			}
		}

		protected override void OnStop()
		{
			// The hosts are set to null after closing so that a later OnStart does not close them
			// again.
			Auth.ExitXDLO();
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

			// SCDTSServer gets ten seconds to stop. On timeout, or on any other failure while
			// stopping, every process named "Sage.SCDTSServer.Service" is killed.
			if (IsService("SCDTSServer"))
			{
				using (ServiceController sc = new ServiceController("SCDTSServer"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						try
						{
							sc.Stop();
							sc.WaitForStatus(ServiceControllerStatus.Stopped, new TimeSpan(0,0, 10));
							if (sc.Status != ServiceControllerStatus.Stopped)
							{
								throw new Exception("Kill Process Sage.SCDTSServer.Service");
							}
						}
						catch (Exception)
						{
							Process[] process = Process.GetProcessesByName("Sage.SCDTSServer.Service");
							if (process.Length > 0)
							{
								foreach (Process p in process)
									p.Kill();
							}
						}
						sc.Close();
						sc.Dispose();
					}
				}
			}

			if (IsService("Sage.Eb.ComSign.Api"))
			{
				using (ServiceController sc = new ServiceController("Sage.Eb.ComSign.Api"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						sc.Stop();
						// With no timeout, WaitForStatus polls until the service reports Stopped,
						// so OnStop waits for as long as that takes.
						sc.WaitForStatus(ServiceControllerStatus.Stopped);
						sc.Close();
						sc.Dispose();
					}
				}
			}

			if (IsService("XRT Communication Monitor"))
			{
				using (ServiceController sc = new ServiceController("XRT Communication Monitor"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						sc.Stop();
						sc.WaitForStatus(ServiceControllerStatus.Stopped);
						sc.Close();
						sc.Dispose();
					}
				}
			}

			if (IsService("XRT Signature Monitor"))
			{
				using (ServiceController sc = new ServiceController("XRT Signature Monitor"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						sc.Stop();
						sc.WaitForStatus(ServiceControllerStatus.Stopped);
						sc.Close();
						sc.Dispose();
					}
				}
			}

			if (IsService("XRT LAD Server"))
			{
				using (ServiceController sc = new ServiceController("XRT LAD Server"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						sc.Stop();
						sc.WaitForStatus(ServiceControllerStatus.Stopped);
						sc.Close();
						sc.Dispose();
					}
				}
			}
			// The batch-task services are found by the same prefix match used at start.
			string[] listServices = ContainService("Sage.Next.BatchTasks");
			if (listServices.Length > 0)
			{
				for (int i = 0; i < listServices.Length; i++)
				{
					using (ServiceController sc = new ServiceController(listServices[i]))
					{
						if (sc.Status == ServiceControllerStatus.Running)
						{
							sc.Stop();
							sc.WaitForStatus(ServiceControllerStatus.Stopped);
							sc.Close();
							sc.Dispose();
						}
					}
				}
			}
			if (IsService("Redis"))
			{
				using (ServiceController sc = new ServiceController("Redis"))
				{
					if (sc.Status == ServiceControllerStatus.Running)
					{
						sc.Stop();
						sc.WaitForStatus(ServiceControllerStatus.Stopped);
						sc.Close();
						sc.Dispose();
					}
				}
			}
		}

	}

	// Create the service installer class
	[RunInstaller(true)]
	public class FcsInstaller : Installer
	{
		private ServiceProcessInstaller process;
		private ServiceInstaller service;

		public FcsInstaller()
		{
			// Create instances of the ServiceProcessInstaller and ServiceInstaller objects
			process = new ServiceProcessInstaller();
			// User is the default account; OnBeforeInstall may replace it with LocalSystem.
			process.Account = ServiceAccount.User;
			service = new ServiceInstaller();

			service.ServiceName = "SCASServer";
			service.Description = "Sage XRT Authentication Service";

			// Add the installable component
			Installers.Add(process);
			Installers.Add(service);

		}

		public string GetContextParameter(string key)
		{
			string sValue = "";
			try
			{
				// A key that is absent from the install parameters gives null, and the exception
				// from ToString is turned into an empty string.
				sValue = this.Context.Parameters[key].ToString();
			}
			catch
			{
				sValue = "";
			}
			return sValue;
		}

		protected override void OnBeforeInstall(IDictionary savedState)
		{

			base.OnBeforeInstall(savedState);
			// Both values are trimmed, so a value of only spaces counts as not given.
			string user = this.GetContextParameter("user").Trim();
			string password = this.GetContextParameter("password").Trim();

			//From User Interface
			if (user != "")
			{
				process.Username = user;
			}


			if (password != "")
			{
				process.Password = password;
			}

			//From Command Line
			if (user == "")
			{
				// With no user supplied, the service is installed to run as LocalSystem, and any
				// password given is not used for that account.
				this.process.Account = ServiceAccount.LocalSystem;
			}

		}

	}
}

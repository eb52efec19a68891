using System.ComponentModel;
using System.Configuration.Install;

namespace TorsaTo.Service
{
	/// <summary>
	/// Installer for the DTS server Windows service.
	/// </summary>
	[RunInstaller(true)]
	public class DtsInstaller : Installer
	{
		private System.ServiceProcess.ServiceProcessInstaller process;
		private System.ServiceProcess.ServiceInstaller service;
		
		/// <summary>
		/// Constructor
		/// </summary>
		public DtsInstaller()
		{
			this.process = new System.ServiceProcess.ServiceProcessInstaller();
			// User is only the default; OnBeforeInstall switches to LocalSystem when no "user"
			// parameter is passed.
			process.Account = System.ServiceProcess.ServiceAccount.User;

			// make the service installer
			this.service = new System.ServiceProcess.ServiceInstaller();
			// The name registered with the service control manager; uninstall finds the service by
			// this same name.
			service.ServiceName =  "SCDTSServer";
			service.Description  =  "Sage XRT Solution Services";

			// add installers to collection

			this.Installers.Add(process);
			this.Installers.Add(service);
		}

		/// <summary>
		/// Method of reading a key from the Process Parameters.
		/// </summary>
		/// <param name="key">The parameter key</param>
		/// <returns><c>string</c> representing the parameter value.</returns>
		public string GetContextParameter(string key) 
		{
			string sRet = "";

			try
			{
				// A missing key makes the indexer yield null and ToString throw, so an absent
				// parameter comes back as an empty string, never null.
				sRet = this.Context.Parameters[key].ToString();
			}
			catch 
			{
				sRet = "";
			}
			return sRet;
		}

		/// <summary>
		/// Method called to setup the installer's state.
		/// </summary>
		/// <param name="savedState">
		/// The state of the machine before the installation process.
		/// </param>
		protected override void OnBeforeInstall(System.Collections.IDictionary savedState)
		{
			base.OnBeforeInstall(savedState);

			// get the account and password from the install parameters
			string sAccount = GetContextParameter("user").Trim();
			string sPasswd = GetContextParameter("password").Trim();
			
			// An empty value leaves Username or Password unset, so an account given without a
			// password keeps the password unset.
			if (sAccount != "")
				this.process.Username = sAccount;
			if (sPasswd != "")
				this.process.Password = sPasswd;

			// Select LocalSystem Account if the account name is blank
			if (sAccount == "")
				process.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
		}
	}
}

/*
 * Exposes a per-call WCF payment service whose constructor authenticates every request except GET
 * and OPTIONS from three headers and answers 403 on failure. It then lazily fills shared settings:
 * the install path, the public website host, a per-workgroup widget profile table and the widget
 * profile XML. It also resolves a federated user. IntFileToPayFile unzips an uploaded file and
 * runs the external clint4.exe twice, first to choose a conversion script from the file's regime
 * code and then to convert. It returns the zipped result and charges one usage credit through
 * Histo. PayPostTrn checks a right, screens the JSON payload with regex counts and stores a
 * DTSPAYJOB row.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.ServiceModel.Activation;
using System.Web.Script.Serialization;
using System.Data.OleDb;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Text;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Xml.XPath;
using UMAPILib;
using System.Net;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using ADODB;
using remoteclient;
using DevTrends.WCFDataAnnotations;
using System.Diagnostics;


namespace TorsaTo
{
	[ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
	[ValidateDataAnnotationsBehavior]
	[SwaggerWcf.Attributes.SwaggerWcfAttribute("/DTSPAY")]
	public partial class PAY : IPAY
	{
		/// <summary>
		/// These three header values stay empty on OPTIONS and GET calls; the empty workgroup is
		/// what makes the constructor skip the widget and federated-user setup.
		/// </summary>
		private string m_strWebUser = "";
		private string m_strWebWorkgroup = "";
		private string m_strWebsession = "";
		/// <summary>
		/// Stays null on OPTIONS and GET calls; PayPostTrn calls IsAllowedTo on it, so that
		/// operation relies on a POST-style request having passed the session check.
		/// </summary>
		private UMAPIUser m_oLoggedUser = null;
		/// <summary>
		/// Set to the logged user when the transport workgroup equals the request workgroup.
		/// Otherwise it is a user named "&lt;workgroup&gt;_&lt;user&gt;" opened in the transport
		/// workgroup, and null when that lookup fails or no transport workgroup is configured.
		/// </summary>
		private UMAPIUser m_oFederatedUser = null;
		/// <summary>
		/// Loaded only when PayFlowMode is "CLOUDPARTNER", from dtspay_exitspostgen.xml under the
		/// install path; otherwise both fields stay null.
		/// </summary>
		private XPathDocument m_objDocXmlModeConfigFile = null;
		private XPathNavigator m_objNavXmlModeConfigFile = null;

		/// <summary>
		/// GetShortPathName returns the number of characters copied, or the required buffer size
		/// when the buffer is too small, or 0 on failure.
		/// </summary>
		[DllImport("kernel32.dll", CharSet = CharSet.Auto)]
		public static extern int GetShortPathName(
			[MarshalAs(UnmanagedType.LPTStr)]
			string path,
			[MarshalAs(UnmanagedType.LPTStr)]
			StringBuilder shortPath,
			int shortPathLength);
		/// <summary>
		/// A result at or above the capacity means the 512-character buffer was too small, e.g. a
		/// result of 600 grows the capacity to 601 and calls again. A failing call leaves the
		/// buffer empty, so "" is returned.
		/// </summary>
		private string m_ConvertLongPathToShort(string longPathName)
		{
			StringBuilder shortNameBuffer = new StringBuilder(512);
			int result;
			result = GetShortPathName(longPathName, shortNameBuffer,
				shortNameBuffer.Capacity);
			if (result >= shortNameBuffer.Capacity)
			{
				shortNameBuffer.Capacity = result + 1;
				GetShortPathName(longPathName, shortNameBuffer,
				shortNameBuffer.Capacity);
			}
			return shortNameBuffer.ToString();
		}

		/// <summary>
		/// Runs for every call because of PerCall instancing; throwing here with status 403 rejects
		/// the request before any operation method executes.
		/// </summary>
		public PAY()
		{

			// OPTIONS and GET skip the session check, so preflight requests and the bank redirects
			// work without Sage headers; without a workgroup they skip the workgroup code below.
			if (String.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0 &&
				String.Compare(WebOperationContext.Current.IncomingRequest.Method, "GET", true) != 0)
			{


				m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
				m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
				m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");

				// Only missing headers are rejected here; headers present with empty values pass
				// on to session verification.
				if (m_strWebUser == null || m_strWebWorkgroup == null || m_strWebsession == null)
				{
					if (Debug)
					{
						Console.WriteLine("Http header is wrong.");
					}
					WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
					throw new ApplicationException("Forbidden access is denied");
				}

				try
				{
					// Only the user code is URL-decoded; workgroup and session token are passed to
					// verification as received.
					m_strWebUser = WebUtility.UrlDecode(m_strWebUser);
					m_oLoggedUser = new UMAPIUser();
					m_oLoggedUser.Code = m_strWebUser;
					m_oLoggedUser.Workgroup = m_strWebWorkgroup;
					// Any exception from verification becomes a 403 whose HResult header carries
					// the original error code.
					m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");
				}
				catch (Exception hEx)
				{
					if (Debug)
					{
						Console.WriteLine("Session Error");
						Console.WriteLine("HResult : " + hEx.HResult.ToString());
						Console.WriteLine("Message :" + hEx.Message);
						Console.WriteLine("Stack Trace :" + hEx.StackTrace);
					}
					WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
					WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", hEx.HResult.ToString());
					throw new ApplicationException("Forbidden access is denied");
				}
			}

            // Read once while still null; a trailing backslash is added so file names can be
            // appended directly, e.g. an INSTALLPATH ending in "XRT" becomes one ending in "XRT\".
            if (m_strInstallPath == null)
            {
                string strInstallPath = "";
                RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
                if (objRegKey != null)
                {
                    strInstallPath = (string)objRegKey.GetValue("INSTALLPATH");
                    objRegKey.Close();
                }

                if (String.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), @"\") != 0)
                {
                    strInstallPath += @"\";
                }
                m_strInstallPath = strInstallPath;
            }

			if (m_strWebsitehost == null)
			{
				NameValueCollection liste_source = (NameValueCollection)System.Configuration.ConfigurationManager.GetSection("ApplicationSettings");
				if (liste_source["websitehost"].ToString().Contains("*"))
				{
					WebHeaderCollection coll = WebOperationContext.Current.IncomingRequest.Headers;
					if (coll.AllKeys.Contains("Referer") && !String.IsNullOrWhiteSpace(coll["Referer"]))
					{
						Uri url_comp = new Uri(coll["Referer"]);
						m_strWebsitehost = url_comp.Scheme + "://" + url_comp.Host + ((url_comp.Port == 80) ? "" : ":" + url_comp.Port.ToString());
					}
					else
					{
						// Without a usable Referer, and whenever websitehost has no "*", the
						// configured websitehostdefault is used.
						m_strWebsitehost = liste_source["websitehostdefault"].ToString();
					}
				}
				else
				{
					m_strWebsitehost = liste_source["websitehostdefault"].ToString();
				}
			}


			if (PayFlowMode == "CLOUDPARTNER")
			{
				m_objDocXmlModeConfigFile = new XPathDocument(m_strInstallPath + "dtspay_exitspostgen.xml");
				m_objNavXmlModeConfigFile = m_objDocXmlModeConfigFile.CreateNavigator();
			}


			// The lock makes the check and the Add one step, so concurrent first calls for the
			// same workgroup build its entry once; it covers only the following if statement.
			lock (m_dicWidgetInfo)
			if (m_strWebWorkgroup != "" && !m_dicWidgetInfo.ContainsKey(m_strWebWorkgroup))
			{
				string strInitCatalog = "";
				string strProfile = "SELFWORKING";
				CDComXDLO objXDLOFactory = new CDComXDLO();
				IXDLOCOM objXDLO = objXDLOFactory.GetRemoteXDLO();
				IDataLinks c_objDataLinks = objXDLO.GetDLGroups().Find(m_strWebWorkgroup).GetDataLinks();

				// With one link or more than two, the profile and catalog come from the
				// DefaultWidgetModel JSON entry whose tenant equals the workgroup. Zero links, or
				// no matching entry, keep "SELFWORKING" and an empty catalog.
				if (c_objDataLinks.Count > 2 || c_objDataLinks.Count == 1)
				{
					if (!String.IsNullOrWhiteSpace(DefaultWidgetModel))
					{
						var SerialJson = new JavaScriptSerializer();
                        var dm = SerialJson.Deserialize<WidgetDefaultModelList>(DefaultWidgetModel).defaultwidgetmodel.Find(s => { return s.tenant == m_strWebWorkgroup; });
						if (dm != null)
						{
							strInitCatalog = dm.initcatalog;
							strProfile = dm.model;
						}
					}
				}
				else if (c_objDataLinks.Count == 2)
				{
					// With exactly two links, the first link found in the order P5, NEXT, BCP,
					// PDS, U2, NFS, DWH with a non-empty Guid decides the profile. For example, a
					// BCP link on a non-Oracle provider with catalog X gives "[X].dbo" and profile
					// "FRPCOM".
					Dictionary<string, string> dicDM = new Dictionary<string, string>();
					dicDM.Add("P5", "SXBE");
					dicDM.Add("NEXT", "SXA");
					dicDM.Add("BCP", "FRPCOM");
					dicDM.Add("PDS", "FRPSIGN");
					dicDM.Add("U2", "FRPTREASURY");
					dicDM.Add("NFS", "NFS");
					dicDM.Add("DWH", "DWH");

					// This array fixes the search priority; the dictionary only maps the chosen
					// key to its profile.
					string[] strtabDM = new string[] { "P5", "NEXT", "BCP", "PDS", "U2", "NFS", "DWH" };
					IDataLink objDataLink;
					for (int i = 0; i < strtabDM.Length; i++)
					{
						objDataLink = c_objDataLinks.Find(strtabDM[i]);
						if (objDataLink != null && objDataLink.Guid != "")
						{
							// Providers containing "ORA" in any case get a double-quoted catalog,
							// and the others get a bracketed name with the dbo schema.
							if (objDataLink.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
							{
								strInitCatalog = "\"" + objDataLink.InitCatalog + "\"";
							}
							else
							{
								strInitCatalog = "[" + objDataLink.InitCatalog + "].dbo";
							}
							strProfile = dicDM[strtabDM[i]].ToString();
							break;
						}
					}
				}

				// The transport workgroup stays empty when the registry key or value is absent,
				// and an empty value disables the federated-user lookup below.
				string subkey = @"SOFTWARE\XRT\BCP\Setting";
				string strTransportWorkgroup = "";
				RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey(subkey, false);
				if (objRegKey != null)
				{
					Object oTransportWorkGroup = objRegKey.GetValue("Workgroup");
					if (oTransportWorkGroup != null)
					{
						strTransportWorkgroup = oTransportWorkGroup.ToString();
					}
					objRegKey.Close();
					objRegKey.Dispose();
				}

				// Every widget name gets the same profile and catalog; Add throws if
				// m_arrListWidget holds a name twice.
				Dictionary<string, WidgetInfos> dicoWidgetInfos = new Dictionary<string, WidgetInfos>();
				for (int i = 0; i < m_arrListWidget.Length; i++)
				{
					WidgetInfos objWidgetInfo = new WidgetInfos();
					objWidgetInfo.Profile = strProfile;
					objWidgetInfo.InitCatalog = strInitCatalog;
					dicoWidgetInfos.Add(m_arrListWidget[i], objWidgetInfo);
				}
				WidgetInfo objWg = new WidgetInfo();
				objWg.DicoWidgetInfos = dicoWidgetInfos;
				objWg.TransportWorkgroup = strTransportWorkgroup;
				m_dicWidgetInfo.Add(m_strWebWorkgroup, objWg);
				// The remote XDLO session is closed once the workgroup entry is stored.
				objXDLO.CloseSession();
			}

			// The widget profile XML is loaded once and re-reads INSTALLPATH itself instead of
			// using m_strInstallPath.
			if (m_objNavXmlWidget == null)
			{
				string strInstallPath = "";
				RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
				if (objRegKey != null)
				{
					strInstallPath = objRegKey.GetValue("INSTALLPATH").ToString();
					objRegKey.Close();
				}
				if (String.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), @"\") != 0)
				{
					strInstallPath += @"\";
				}
				XPathDocument objDocXmlWidget = new XPathDocument(strInstallPath + @"\dts_profilswidget.xml");
				m_objNavXmlWidget = objDocXmlWidget.CreateNavigator();
			}


			// The dictionary lookup cannot miss here, because the block above adds an entry for
			// every non-empty workgroup.
			if (m_strWebWorkgroup != "" && m_dicWidgetInfo[m_strWebWorkgroup].TransportWorkgroup != "")
			{
				if (m_dicWidgetInfo[m_strWebWorkgroup].TransportWorkgroup != m_strWebWorkgroup)
				{
					// A failure to open the federated user does not reject the request; it is
					// traced and leaves m_oFederatedUser null.
					try
					{
						m_oFederatedUser = new UMAPIUser();
						m_oFederatedUser.Code = m_strWebWorkgroup + "_" + m_strWebUser;
						m_oFederatedUser.Workgroup = m_dicWidgetInfo[m_strWebWorkgroup].TransportWorkgroup;
						UMAPIUsers objUsers = new UMAPIUsers();
						objUsers.CopyWorkgroupInfos(m_oFederatedUser);
						// The user is loaded into the collection by its federated name, and its
						// first element replaces the placeholder object.
						objUsers.OpenSingleUser(m_oFederatedUser.Database, m_oFederatedUser, m_strWebWorkgroup + "_" + m_strWebUser);
						m_oFederatedUser = (UMAPIUser)objUsers[0];
						m_oFederatedUser.CopyWorkgroupInfos(objUsers);
					}
					catch (Exception exFederated)
					{
						if (Debug)
						{
							Console.WriteLine("The federated user [" + m_strWebWorkgroup + "_" + m_strWebUser + "] cannot connect. [" + exFederated.Message + "]");
						}
						Trace.TraceInformation("The federated user [" + m_strWebWorkgroup + "_" + m_strWebUser + "] cannot connect.");
						m_oFederatedUser = null;
					}

				}
				else
				{
					m_oFederatedUser = m_oLoggedUser;
				}
			}
		}

		/// <summary>
		/// Charges one usage credit for the caller. An empty sageid uses the shared "default"
		/// account, looked up in the workgroup named by the WebServerWorkGroup registry value. With
		/// CPTCOUR 3, it writes a history row holding the serialized request and stores 2. At 0 it
		/// throws "Access expired" with current and initial counts, and an unknown user throws
		/// "Access denied".
		/// </summary>
		private void Histo(DataPayIntFile p_oDPIF)
		{
			OleDbConnection myConnection = null;
			OleDbDataReader myReader = null;

			try
			{
				string strLogin = (p_oDPIF.sageid.Length == 0) ? "default" : p_oDPIF.sageid;
				string strWorkgroup = (string)Registry.LocalMachine.OpenSubKey(@"Software\XRT\DTS").GetValue("WebServerWorkGroup");
				XRTLogin.Login objLogin = new XRTLogin.Login();
				myConnection = new OleDbConnection(objLogin.getWorkgroupXCSConnString(strWorkgroup));
				myConnection.Open();
				OleDbCommand myCommand = new OleDbCommand(string.Format("SELECT CPTDEB, CPTCOUR FROM DTS_ACCESS WHERE USERID = ?"), myConnection);
				myCommand.Parameters.Add("@p1", OleDbType.WChar).Value = strLogin;
				myReader = myCommand.ExecuteReader();
				if (myReader.Read())
				{
					decimal iCptDeb = myReader.GetDecimal(0);
					decimal iCptCour = myReader.GetDecimal(1);
					if (iCptCour > 0)
					{
						OleDbCommand myCommand2 = new OleDbCommand(@"INSERT INTO DTS_HISTO(DATEHST,SESSIONID,WEBROUTE,DATA,USERID) VALUES (?,?,?,?,?)", myConnection);
						myCommand2.Parameters.Add("@p1", OleDbType.Date).Value = System.DateTime.Now;
						myCommand2.Parameters.Add("@p2", OleDbType.WChar).Value = System.Guid.NewGuid().ToString();
						myCommand2.Parameters.Add("@p3", OleDbType.WChar).Value = "payfile";
						myCommand2.Parameters.Add("@p4", OleDbType.LongVarWChar).Value = (new JavaScriptSerializer()).Serialize(p_oDPIF);
						myCommand2.Parameters.Add("@p5", OleDbType.WChar).Value = strLogin;
						// The open reader is closed before each new command because an OleDb
						// connection allows one active reader at a time; ExecuteReader is used
						// even for the insert and update.
						myReader.Close();
						myReader = myCommand2.ExecuteReader();

						OleDbCommand myCommand3 = new OleDbCommand(@"UPDATE DTS_ACCESS SET CPTCOUR = ? WHERE USERID = ?", myConnection);
						// The pre-decrement makes the stored value one less than the value read.
						myCommand3.Parameters.Add("@p1", OleDbType.Decimal).Value = (--iCptCour);
						myCommand3.Parameters.Add("@p2", OleDbType.WChar).Value = strLogin;
						myReader.Close();
						myReader = myCommand3.ExecuteReader();
					}
					else
						throw new ApplicationException(string.Format("Access expired for {0} : {1}/{2}", strLogin, iCptCour, iCptDeb));
				}
				else
					throw new ApplicationException(string.Format("Access denied for {0}", strLogin));
			}
			catch (Exception e)
			{
				// Rewrapping keeps only the message, so callers see the text but not the original
				// exception type or stack.
				throw new ApplicationException(e.Message);
			}
			finally
			{
				if (myReader != null) myReader.Close();
				if (myConnection != null) myConnection.Close();
			}

		}

		/// <summary>
		/// Standard output is redirected and read to the end before WaitForExit, so a full output
		/// pipe cannot stall the child; the text itself is discarded.
		/// </summary>
		private void m_GetClintPay(string p_strClintExe, string p_strArgs)
		{
			Process oProcess = new Process();
			oProcess.StartInfo.FileName = p_strClintExe;
			oProcess.StartInfo.Arguments = p_strArgs;
			oProcess.StartInfo.UseShellExecute = false;
			oProcess.StartInfo.RedirectStandardOutput = true;
			oProcess.Start();
			oProcess.StandardOutput.ReadToEnd();
			oProcess.WaitForExit();
			oProcess.Close();
		}

		/// <summary>
		/// Returns the child's trimmed standard output, which m_ClintExecutePay uses as the name of
		/// the conversion script.
		/// </summary>
		private string m_GetClintName(string p_strClintExe, string p_strArgs)
		{
			Process oProcess = new Process();
			oProcess.StartInfo.FileName = p_strClintExe;
			oProcess.StartInfo.Arguments = p_strArgs;
			oProcess.StartInfo.UseShellExecute = false;
			oProcess.StartInfo.RedirectStandardOutput = true;
			oProcess.Start();
			string strProcessResult = oProcess.StandardOutput.ReadToEnd();

			if (!String.IsNullOrEmpty(strProcessResult))
			{
				strProcessResult = strProcessResult.Trim();
			}
			oProcess.WaitForExit();
			oProcess.Close();
			return strProcessResult;
		}

		/// <summary>
		/// Both result paths share one GUID in the temp folder with ".fin" and ".lin" extensions.
		/// The link path is set only when a link file name was supplied; otherwise the ref value is
		/// kept, and the caller passes null.
		/// </summary>
		private void m_ClintExecutePay(string p_strCset, string p_strEncode, string p_strFile, string p_strLinkFileName, string p_strCodeRegime, ref string p_strResFinalFileName, ref string p_strResLinkFileName)
		{
			System.Guid FileName = System.Guid.NewGuid();
			p_strResFinalFileName = System.IO.Path.GetTempPath() + FileName.ToString() + ".fin";
			if (!String.IsNullOrEmpty(p_strLinkFileName))
				p_strResLinkFileName = System.IO.Path.GetTempPath() + FileName.ToString() + ".lin";

			// For UTF8 the output file is created beforehand holding only the UTF-8 byte order
			// mark; for other encodings no file exists before clint runs.
			if (String.Compare(p_strEncode, "UTF8", true) == 0)
			{
				byte[] preamble = new System.Text.UTF8Encoding(true).GetPreamble();
				using (FileStream stream = System.IO.File.Create(p_strResFinalFileName))
				{
					if (stream != null)
					{
						stream.Write(preamble, 0, preamble.Length);
						stream.Close();
					}
				}
			}

			string strClintPath;
			string strClintExe;
			string strClintArgs;

			// CLINT4_PATH is concatenated directly with "clint4.exe", so the registry value must
			// end with a path separator.
			RegistryKey regkey = Registry.LocalMachine.OpenSubKey(@"Software\XRT\CLINT\Setting");
			strClintPath = (string)regkey.GetValue("CLINT4_PATH");
			strClintExe = strClintPath + "clint4.exe";
			string strClintScripts = (string)regkey.GetValue("SCRIPT_PRODUCT");

			// The first run asks GetClintFile.cli for the script matching the regime code;
			// int.Parse normalizes it, so "000123" is passed as "123", and a non-numeric code
			// throws.
			strClintArgs = "-i\"" + strClintScripts + "Payment\" \"GetClintFile.cli\" \"" + int.Parse(p_strCodeRegime).ToString() + "\"";
			string strPayClintName = m_GetClintName(strClintExe, strClintArgs);

			// The cset value loses its quotes and trailing backslashes, because a backslash before
			// the closing quote would escape it in Windows command-line parsing. The temp folder
			// is passed without its trailing backslash for the same reason.
			strClintArgs = "-i\"" + strClintScripts + "Payment\" \"" + strPayClintName + "\" \"" + p_strFile + "\" \"" + System.IO.Path.GetTempPath().TrimEnd(new char[] { '\\' }) + "\" \"-outputfile:" + p_strResFinalFileName + "\" \"-linkfile:" + p_strResLinkFileName + "\" \"-cset:" + (p_strCset ?? "").Replace("\"", "").TrimEnd('\\') + "\"";
			if (Debug)
			{
				Console.WriteLine("ClintExe :[" + strClintExe + "] Args :[" + strClintArgs + "]");
			}
			m_GetClintPay(strClintExe, strClintArgs);
		}

		/// <summary>
		/// Failures are reported in the returned error, number 10 with the exception message,
		/// instead of being thrown to the client.
		/// </summary>
		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - PAYMENT")]
		public RetourPayFile IntFileToPayFile(DataPayIntFile p_oDPIF)
		{
			if (Debug)
			{
				Console.WriteLine("IntFileToPayFile method has been called");
			}

			RetourPayFile oRet = new RetourPayFile();
			oRet.error = new Erreur();


			try
			{

				// The payload is base64 text of zipped content, written by UnzipInFile to a file
				// whose path is returned.
				string strInFilePay = JsonHelpers.UnzipInFile(Convert.FromBase64String(p_oDPIF.file));
				string strCset = p_oDPIF.cset;
				string strEncode = p_oDPIF.encodage;
				string strLinkFilePay = p_oDPIF.linkfile;
				string strCodeRegime = "";
				string resFilePay = null;
				string resLinkFilePay = null;
				using (FileStream fs = File.OpenRead(strInFilePay))
				{
					// The first six bytes of the input are taken as the regime code that selects
					// the conversion script.
					byte[] b = new byte[6];
					fs.Read(b, 0, b.Length);
					strCodeRegime = Encoding.UTF8.GetString(b);
				}

				m_ClintExecutePay(strCset, strEncode, strInFilePay, strLinkFilePay, strCodeRegime, ref resFilePay, ref resLinkFilePay);

				// Output files are read back as text, zipped and base64-encoded to mirror the
				// request format.
				oRet.file = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(resFilePay)));
				if (resLinkFilePay != null)
					oRet.linkfile = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(resLinkFilePay)));

				// Usage is charged only after the converted files were read back, so a failed
				// conversion does not consume a credit. A Histo failure still reports error 10
				// even though the result was built.
				Histo(p_oDPIF);

			}
			catch (Exception hEx)
			{
				oRet.error.number = 10;
				oRet.error.description = hEx.Message;
				if (Debug)
				{
					Console.WriteLine("IntFileToPayFile error : HResult = [" + hEx.HResult.ToString() + "] ,Message = [" + hEx.Message + "], StackTrace = [" + hEx.StackTrace + "]");
				}
			}

			return oRet;
		}

		/// <summary>
		/// Adds the number of case-insensitive matches of the pattern in one line to the counter;
		/// the pattern is compiled on every call.
		/// </summary>
		private void m_SearchPattern(ref int p_iCount, string p_strSearch, string p_strToSearch)
		{
			Regex r = new Regex(p_strToSearch, RegexOptions.IgnoreCase);
			MatchCollection mResults = r.Matches(p_strSearch);
			if (mResults.Count > 0)
			{
				p_iCount = p_iCount + mResults.Count;
			}
		}

		[SwaggerWcf.Attributes.SwaggerWcfTagAttribute("DTS - PAYMENT")]
		public PayPostTrnRep PayPostTrn(PayPostTrnReq p_oDataReq)
		{
			if (Debug)
			{
				Console.WriteLine("PayPostTrn method has been called");
			}

			string strInFile = "";

			System.Guid guidTrnJobInst = System.Guid.NewGuid();
			string strTrnJobInst = guidTrnJobInst.ToString().ToUpper();
			PayPostTrnRep oRet = new PayPostTrnRep();
			oRet.error = new Erreur();

			Connection oConn = new Connection();
			ADODB.Command oCmd = new ADODB.Command();
			Object oRA = Type.Missing;

			try
			{
				// A missing right returns early with the right's code as the error number, without
				// reaching the catch block.
				if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MASS_CREATEJOB_))
				{
					oRet.error.number = _RIGHT_MASS_CREATEJOB_;
					oRet.error.description = _PERMISSION_ERROR_MSG_;
					return oRet;
				}

				// The temporary input file is named after the job id, which is also returned to
				// the client.
				strInFile = JsonHelpers.UnzipInFile(Convert.FromBase64String(p_oDataReq.file), strTrnJobInst, "post", false);
				int iBufferSize = 0x200; /*512*/
				int iStartBracketScore = 0;
				int iEndBracketScore = 0;
				int iTraTypeScore = 0;
				int iTraTypeValidScore = 0;
				int iDebtorScore = 0;
				int iDebtorValidScore = 0;
				int iCreditorScore = 0;
				int iCreditorValidScore = 0;

				// Validation is lexical: each line is scanned for braces and key patterns rather
				// than parsed as JSON.
				using (FileStream fs = File.OpenRead(strInFile))
				{
					using (StreamReader sr = new StreamReader(fs, System.Text.Encoding.UTF8, true, iBufferSize))
					{
						string str;
						while ((str = sr.ReadLine()) != null)
						{
							m_SearchPattern(ref iStartBracketScore, str, @"{");
							m_SearchPattern(ref iEndBracketScore, str, @"}");
							m_SearchPattern(ref iTraTypeScore, str, @"""TransactionType""");
							m_SearchPattern(ref iTraTypeValidScore, str, @"(""TransactionType"")(\s*:\s*)(""TREA""|""SUPP"")");
							m_SearchPattern(ref iDebtorScore, str, @"""DebtorAcctType""");
							m_SearchPattern(ref iDebtorValidScore, str, @"(""DebtorAcctType"")(\s*:\s*)(""0""|""1""|""2"")");
							m_SearchPattern(ref iCreditorScore, str, @"""CreditorAcctType""");
							m_SearchPattern(ref iCreditorValidScore, str, @"(""CreditorAcctType"")(\s*:\s*)(""0""|""1""|""2"")");
						}
					}
				}

				// Each key must occur and every occurrence must carry an allowed value. For
				// example, two "TransactionType" keys valued "TREA" and "CASH" score 2 against 1
				// valid and are rejected; brace counts must also be non-zero and equal.
				if (iStartBracketScore == 0 || iEndBracketScore == 0 || iStartBracketScore != iEndBracketScore ||
					iTraTypeScore == 0 || iTraTypeValidScore == 0 || iTraTypeScore != iTraTypeValidScore ||
					iDebtorScore == 0 || iDebtorValidScore == 0 || iDebtorScore != iDebtorValidScore ||
					iCreditorScore == 0 || iCreditorValidScore == 0 || iCreditorScore != iCreditorValidScore)
				{
					throw new ApplicationException("One not validated JSON file was supplied.");
				}

				if (string.IsNullOrWhiteSpace(p_oDataReq.origin))
				{
					throw new ApplicationException("Bad origin application was supplied.");
				}

				// The job id is set before the insert; the catch block clears it so failed calls
				// return an empty id.
				oRet.idjob = strTrnJobInst;

				// The insert runs on the logged user's own connection, not the registry workgroup
				// used by Histo.
				oConn.Open(m_oLoggedUser.ActiveConnection, "", "", -1);
				oCmd.ActiveConnection = oConn;
				// MaxJsonLength is raised to Int32.MaxValue so large payloads serialize into the
				// REQUEST column.
				string serializedPayLoad = (new JavaScriptSerializer() { MaxJsonLength = Int32.MaxValue }).Serialize(p_oDataReq);
				// JOBSTATUS starts at 0 and DATECREA comes from the ODBC now() escape; the
				// parameters fill the question marks by position, so their append order must match
				// the column list.
				oCmd.CommandText = @"INSERT INTO DTSPAYJOB (IDJOB,JOBSTATUS,DATECREA,REQUEST,WORKGROUP,NBRTRN,VPNAME,PAYMODE,USEENRICHMENT) VALUES (?,0,{fn now()},?,?,?,?,?,?)";
				oCmd.Parameters.Append(oCmd.CreateParameter("IDJOB", DataTypeEnum.adChar, ParameterDirectionEnum.adParamInput, 50, oRet.idjob));
				oCmd.Parameters.Append(oCmd.CreateParameter("REQUEST", DataTypeEnum.adLongVarChar, ParameterDirectionEnum.adParamInput, Int32.MaxValue, serializedPayLoad));
				oCmd.Parameters.Append(oCmd.CreateParameter("WORKGROUP", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 50, m_strWebWorkgroup));
				// nbroftrn and enrichment must be integer strings; int.Parse throws otherwise and
				// the call returns error 11.
				oCmd.Parameters.Append(oCmd.CreateParameter("NBRTRN", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oDataReq.nbroftrn)));
				// Index 3 is NBRTRN and index 6 is USEENRICHMENT, so these lines depend on the
				// append order above.
				oCmd.Parameters[3].NumericScale = 0;
				oCmd.Parameters[3].Precision = 16;
				oCmd.Parameters.Append(oCmd.CreateParameter("VPNAME", DataTypeEnum.adWChar, ParameterDirectionEnum.adParamInput, 128, p_oDataReq.origin));
				oCmd.Parameters.Append(oCmd.CreateParameter("PAYMODE", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, 20, p_oDataReq.mode));
				oCmd.Parameters.Append(oCmd.CreateParameter("USEENRICHMENT", DataTypeEnum.adNumeric, ParameterDirectionEnum.adParamInput, 50, int.Parse(p_oDataReq.enrichment)));
				oCmd.Parameters[6].NumericScale = 0;
				oCmd.Parameters[6].Precision = 1;
				object oParams = Type.Missing;
				oCmd.Execute(out oRA, ref oParams, (int)ExecuteOptionEnum.adExecuteNoRecords);
				oCmd = null;
				oConn.Close();
				oConn = null;

				// Reveil process ShutdownEvent
				if (ShutdownPayEventTask1.ContainsKey(m_oLoggedUser.Workgroup)) ShutdownPayEventTask1[m_oLoggedUser.Workgroup].Set();

			}
			catch (Exception hEx)
			{
				oRet.idjob = "";
				oRet.error.number = 11;
				oRet.error.description = hEx.Message;
				if (Debug)
				{
					Console.WriteLine("PayPostTrn error : HResult = [" + hEx.HResult.ToString() + "] ,Message = [" + hEx.Message + "], StackTrace = [" + hEx.StackTrace + "]");
				}
				// oConn is set to null after a successful close, so this only closes a connection
				// still open when the failure occurred.
				if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
				{
					oConn.Close();
				}
			}
			finally
			{
				// The temporary input file is kept when Debug or KeepTmpFile is set, for
				// inspection.
				if (strInFile != "" && File.Exists(strInFile))
					if (!Debug && !KeepTmpFile)
						File.Delete(strInFile);
			}
			return oRet;
		}

		/// <summary>
		/// Input shaped "{KEY}{detail}" becomes the resource text for KEY, a space and the detail.
		/// An unknown key or a non-matching input returns the input itself, and double quotes are
		/// escaped as \" in every case. The first group is greedy, so "{a}{b}{c}" looks up "a}{b"
		/// with detail "c".
		/// </summary>
		private string m_GetAppError(string p_strAppErr)
		{
			string strAppErrThatWeNeed = "";
			Regex r = new Regex(@"^{(.*)}{(.*)}$", RegexOptions.IgnoreCase);

			Match mr = r.Match(p_strAppErr);
			if (mr.Success)
			{
				strAppErrThatWeNeed = Sage.SCDTSServer.ResourcePAY.ResourceManager.GetString(mr.Groups[1].Value);
				if (!String.IsNullOrWhiteSpace(strAppErrThatWeNeed))
				{
					strAppErrThatWeNeed = strAppErrThatWeNeed + " " + mr.Groups[2].Value;
					strAppErrThatWeNeed = strAppErrThatWeNeed.Replace("\"", @"\""");
				}
				else
				{
					strAppErrThatWeNeed = p_strAppErr.Replace("\"", @"\""");
				}
			}
			else
			{
				strAppErrThatWeNeed = p_strAppErr.Replace("\"", @"\""");
			}
			return strAppErrThatWeNeed;
		}
	}
}

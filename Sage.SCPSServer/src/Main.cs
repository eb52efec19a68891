/*
 * Hosts three parts of a server. A home service answers readiness probes, turns a posted login
 * form into a redirect to the web front end, and reports component versions. A security service
 * checks every non-OPTIONS call in its constructor using three request headers. It then hands out
 * a data-link connection string encrypted with an RSA public key that the caller supplies. A task
 * class aligns secure profiles and sites, for each workgroup, with their directory groups or
 * federated tenant profiles, then deletes virtual users left without a profile or site. Both
 * services are built per call, so request state sits in instance fields while the Debug flags and
 * sync settings are static and shared by every call.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel.DataAnnotations;
using System.Configuration;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;
using System.Text.RegularExpressions;

using remoteclient;
using UMAPILib;
using SwaggerWcf.Attributes;
using ADODB;
using Stream = System.IO.Stream;

namespace Sage.SCPSServer
{
    #region Home Service
    /// <summary>
    /// A new Home is created for each request, so only the static flags below persist between
    /// calls.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/SCPSHome")]
    public class Home : IHome
    {
        /// <summary>
        /// When true, each method also writes diagnostics to the console; the value is shared by
        /// all instances.
        /// </summary>
        public static bool Debug = false;
        /// <summary>
        /// Controls whether ProductVersions reads real versions from the registry and disk; when
        /// false it returns empty strings.
        /// </summary>
        public static bool ShowFriendlyMessage = false;
        public Home()
        {
        }
        /// <summary>
        /// Flushes the Trace listeners when a per-call instance is finalized, so the
        /// TraceInformation lines written by HomePage reach their listeners without a flush inside
        /// the method.
        /// </summary>
        ~Home()
        {
            Trace.Flush();
        }

        /// <summary>
        /// Returns the literal "Ok" as a UTF-8 stream and touches no state, so it answers as long
        /// as the host is running.
        /// </summary>
        [SwaggerWcfTag("SCPSHome")]
        public Stream Areyouready()
        {
            string strResponse = "Ok";
    
            return new MemoryStream(Encoding.UTF8.GetBytes(strResponse));
        }

        /// <summary>
        /// Reads a posted form and answers with a 302 whose Location points to the front end's
        /// index page, on a host chosen from configuration and the Referer. The three posted values
        /// are forwarded as the SageUser, SageWkGrp and SageAuth headers, which are the same names
        /// the Security constructor later requires.
        /// </summary>
        [SwaggerWcfTag("SCPSHome", false)]
        public void HomePage(Stream data)
        {
            if (Debug)
            {
                Console.WriteLine("HomePage method has been called");
            }
            // The ApplicationSettings section must contain both websitehost and
            // websitehostdefault, because each is dereferenced with ToString before any branch is
            // taken.
            NameValueCollection AppSettings = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
            string l_strWebSiteHostUrl = "";
            if (Debug)
            {
                Console.WriteLine("websitehost : " + AppSettings["websitehost"].ToString());
                Console.WriteLine("websitehostdefault : " + AppSettings["websitehostdefault"].ToString());
            }
            Trace.TraceInformation("websitehost : " + AppSettings["websitehost"].ToString());
            Trace.TraceInformation("websitehostdefault : " + AppSettings["websitehostdefault"].ToString());            
            // Referer-based host selection is enabled only when websitehost contains a '*'
            // wildcard; a plain value always sends the caller to websitehostdefault.
            if (AppSettings["websitehost"].ToString().Contains("*"))
            {
                WebHeaderCollection headers = WebOperationContext.Current.IncomingRequest.Headers;
                // A missing or blank Referer also falls back to the default host.
                if (headers.AllKeys.Contains("Referer") && !string.IsNullOrWhiteSpace(headers["Referer"]))
                {
                    // The Uri constructor throws on a relative or malformed Referer, and nothing
                    // in this method catches that exception.
                    Uri oReferer = new Uri(headers["Referer"]);
                    string l_strRefererHostUrl = oReferer.Scheme + "://" + oReferer.Host + (oReferer.Port != 80 ? ":" + oReferer.Port.ToString() : "");
                    // If the Referer matches the wildcard pattern, the redirect goes back to the
                    // origin the request came from; otherwise it uses the configured default.
                    if (m_IsAllowedWebSiteHost(AppSettings["websitehost"].ToString(), oReferer, l_strRefererHostUrl))
                    {
                        l_strWebSiteHostUrl = l_strRefererHostUrl;
                    }
                    else
                    {
                        l_strWebSiteHostUrl = AppSettings["websitehostdefault"].ToString();
                    }
                }
                else
                {
                    l_strWebSiteHostUrl = AppSettings["websitehostdefault"].ToString();
                }
            }
            else
            {
                l_strWebSiteHostUrl = AppSettings["websitehostdefault"].ToString();
            }

            // The body is handled as form-encoded text: pairs are separated by '&' and keys from
            // values by '='.
            string strResponse = new StreamReader(data).ReadToEnd();
            NameValueCollection nvcResponse = new NameValueCollection();
            foreach (string keyValues in strResponse.Split(new char[] { '&' }))
            {
                // A piece with no '=' is stored as a key with an empty value. Values are not
                // URL-decoded here.
                if (keyValues.IndexOf('=') > -1)
                {
                    // Only the first two pieces are kept, so "a=b=c" stores key "a" with value
                    // "b". A repeated key is appended, and the NameValueCollection indexer then
                    // returns its values joined by commas.
                    string[] splitValues = keyValues.Split(new char[] { '=' });
                    nvcResponse.Add(splitValues[0], splitValues[1]);
                }
                else
                {
                    nvcResponse.Add(keyValues, string.Empty);
                }
            }

            // Found (302) together with the Location header added below makes the browser navigate
            // to the front end with the three Sage headers set.
            WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Found;
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageUser", nvcResponse["redirectusr"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageWkGrp", nvcResponse["redirectwkgrp"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("SageAuth", nvcResponse["redirectauth"]);
            WebOperationContext.Current.OutgoingResponse.Headers.Add("Location", l_strWebSiteHostUrl + "/SCPS/index.html");
        }

        private static bool m_IsAllowedWebSiteHost(string p_strPattern, Uri p_oReferer, string p_strHostUrl)
        {
            // Referers with any scheme other than http or https are rejected before a regex is
            // built.
            if (p_oReferer.Scheme != Uri.UriSchemeHttp && p_oReferer.Scheme != Uri.UriSchemeHttps)
            {
                return false;
            }
            // Regex.Escape turns '*' into "\*" and '.' into "\.", so only the asterisk becomes a
            // wildcard while dots stay literal.
            Regex oRegex = new Regex("^" + Regex.Escape(p_strPattern.Trim().TrimEnd('/')).Replace("\\*", ".*") + "$", RegexOptions.IgnoreCase);
            return oRegex.IsMatch(p_strHostUrl) || oRegex.IsMatch(p_oReferer.GetLeftPart(UriPartial.Authority)) || oRegex.IsMatch(p_oReferer.Host);
        }


        /// <summary>
        /// Returns the versions of the server DLL and, when present, of apifmtloc16.dll, both found
        /// in the install path read from the registry.
        /// </summary>
        [SwaggerWcfTag("SCPSHome", false)]
        public VersionRep ProductVersions()
        {
            VersionRep versionInfos = new VersionRep();

            // With ShowFriendlyMessage off, both fields are empty strings and the registry and
            // disk are not read.
            if (!ShowFriendlyMessage)
            {
                versionInfos.xcs = "";
                versionInfos.bfl = "";
            }
            else
            {
                // xcs version
                   
                string strSageXRT_InstallationPath = (string)Registry.LocalMachine.OpenSubKey(@"Software\XRT\Common").GetValue("INSTALLPATH");

                // GetVersionInfo throws if Sage.SCPSServer.dll is not in the install folder.
                versionInfos.xcs = FileVersionInfo.GetVersionInfo(strSageXRT_InstallationPath + "\\Sage.SCPSServer.dll").FileVersion;

                // bfl version
                if (File.Exists(strSageXRT_InstallationPath + "\\apifmtloc16.dll"))
                {
                    versionInfos.bfl = FileVersionInfo.GetVersionInfo(strSageXRT_InstallationPath + "\\apifmtloc16.dll").FileVersion.Replace(", ", ".");
                }
            }

            return versionInfos;
        }


        /// <summary>
        /// Response body for ProductVersions; fields that are never assigned serialize as null.
        /// </summary>
        public class VersionRep
        {
            public string xcs = null;
            public string bfl = null;
        }
    }
    #endregion


    #region Security Service
    /// <summary>
    /// The data-annotation behavior validates the Required, RegularExpression and StringLength
    /// attributes on request objects such as ConnectionStringReq before the operation body runs.
    /// </summary>
    [DevTrends.WCFDataAnnotations.ValidateDataAnnotationsBehavior]
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/Security")]
    public class Security : ISecurity
    {
        public static bool Debug = false;
        /// <summary>
        /// Authenticates the caller while the instance is being built. Throwing here aborts the
        /// request with 403 before any operation executes, so every method of this class may assume
        /// m_oLoggedUser is loaded and its web session verified.
        /// </summary>
        public Security()
        {
            // OPTIONS requests skip all header checks and leave the fields at their initial
            // values.
            if (String.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0)
            {
                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");

                // All three headers are required; if any is missing, the status is set to 403 and
                // the constructor throws.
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
                    UMAPIUsers p_oUsers;
                    // Only the user code is URL-decoded; the workgroup and session token are used
                    // exactly as received.
                    m_strWebUser = WebUtility.UrlDecode(m_strWebUser);

                    // first create the user object
                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;

                    p_oUsers = new UMAPIUsers();
                    // A placeholder user holding only Code and Workgroup passes its workgroup
                    // information to the collection. OpenSingleUser then loads the real record,
                    // and the first entry replaces the placeholder.
                    p_oUsers.CopyWorkgroupInfos(m_oLoggedUser);

                    p_oUsers.OpenSingleUser(m_oLoggedUser.Database, m_oLoggedUser, m_strWebUser);

                    m_oLoggedUser = (UMAPIUser)p_oUsers[0];
                    // Workgroup information is copied back onto the loaded user, because the
                    // object that comes out of the collection is a different instance from the
                    // placeholder.
                    m_oLoggedUser.CopyWorkgroupInfos(p_oUsers);
                    // The audit culture comes from the user's settings; until this line runs,
                    // m_oAuditLang holds the current culture.
                    m_oAuditLang = m_oLoggedUser.GetAuditLanguageCulture();

                    // Second, control access to database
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
                    // secure session expired or user doesn't have rights anymore
                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", e.HResult.ToString());
                    throw new ApplicationException("Forbidden access is denied");
                }
            }
        }


        /// <summary>
        /// Filled by the constructor from the request headers and the user store; each instance
        /// serves one call.
        /// </summary>
        private UMAPIUser m_oLoggedUser = null;
        private string m_strWebUser = "";
        private string m_strWebWorkgroup = "";
        private string m_strWebsession = "";
        private CultureInfo m_oAuditLang = CultureInfo.CurrentCulture;

        /// <summary>
        /// Looks up the data link for the caller's workgroup and the requested product, picks the
        /// connection string of the requested type, and returns it RSA-encrypted and
        /// Base64-encoded. Failures are reported in the error field while the HTTP status is left
        /// unchanged.
        /// </summary>
        [SwaggerWcfTag("Security", false)]
        public ConnectionStringRep GetConnectionString(ConnectionStringReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("GetConnectionString method has been called");
            }
            ConnectionStringRep p_oRetConnVal = new ConnectionStringRep();
            p_oRetConnVal.error = new Erreur();

            IDataLink oDataLink;
            IXDLOCOM oRemoteXDLO;

            string l_strConnString;

            try
            {
                CDComXDLO oXDloCom = new CDComXDLO();
                oRemoteXDLO = oXDloCom.GetRemoteXDLO();
                // The workgroup comes from the SageWkGrp header, not from the request body, so a
                // caller can only reach data links in the workgroup its session was verified for.
                oDataLink = oRemoteXDLO.GetDLGroups().Find(m_strWebWorkgroup).GetDataLinks().Find(p_oDataReq.product);
                l_strConnString = "";
                // A type outside DBA, DBO and USR leaves the string empty, and an empty string is
                // then encrypted; request validation limits type to those three values.
                switch (p_oDataReq.type)
                {
                    case "DBA":
                        l_strConnString = oDataLink.GetConnStrDBA();
                        break;

                    case "DBO":
                        l_strConnString = oDataLink.GetConnStrDBO();
                        break;

                    case "USR":
                        l_strConnString = oDataLink.GetConnStr("users");
                        break;
                }

                // Encrypt with false uses PKCS#1 v1.5 padding, which limits the plaintext to the
                // key size in bytes minus 11. A 2048-bit key therefore accepts at most 245 UTF-8
                // bytes, and a longer connection string makes Encrypt throw into the catch below.
                using (RSACryptoServiceProvider p_oRsa = new RSACryptoServiceProvider())
                {
                    // The key is expected as RSA XML holding only Modulus and Exponent, the form
                    // produced by ToXmlString(false).
                    p_oRsa.FromXmlString(p_oDataReq.pubkey);
                    p_oRetConnVal.sConnectionString = Convert.ToBase64String(p_oRsa.Encrypt(Encoding.UTF8.GetBytes(l_strConnString), false));
                }

                oRemoteXDLO.CloseSession();
            }
            catch (Exception e)
            {
                // On failure sConnectionString stays null, and the exception's HResult and message
                // are returned in the body.
                p_oRetConnVal.error.number = e.HResult;
                p_oRetConnVal.error.description = e.Message;

                if (Debug)
                {
                    Console.WriteLine("GetConnectionString error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            return p_oRetConnVal;
        }


        #region Connection String Service
        /// <summary>
        /// An error number of 0 with an empty description means the call succeeded.
        /// </summary>
        public class Erreur
        {
            public int number = 0;
            public string description = "";
        }

        /// <summary>
        /// The RegularExpression attribute requires the whole value to match, so "P5" is accepted
        /// while "P" or "P55" is rejected even though each contains an allowed code.
        /// </summary>
        public class ConnectionStringReq
        {
            [DataMember]
            [Required]
            [RegularExpression("CS|U2|DWH|BCP|PDS|P5|NEXT|NFS", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "CS|U2|DWH|BCP|PDS|P5|NEXT|NFS", Example = "P5", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("DBA|DBO|USR", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "DBA|DBO|USR", Example = "DBA", Required = true, Description = "Connection type")]
            public string type { get; set; }
            
            /// <summary>
            /// The public key is limited to 4096 characters, enough for the XML form of a large
            /// modulus.
            /// </summary>
            [DataMember]
            [Required]
            [SwaggerWcfProperty(Example = "<RSAKeyValue><Modulus>4zng5Mk8PQbWXAEbnp27TFwQrcRjEmKjxj7dYwzb0VB5GdYFUlAUv2+vziIf9NAkCDUXHEqznE4lb58ceZBg38Fw5vG/7NTO45FUjFMXYSw0ibogPjC6xYD0y3c/HWs7iBSI2IulqRMt8S29bg+GVP2WFiD5VENJZXIYiLSZUAxNu5D5B9VnKnK42mkQL5vbCTaFNkEI01a6sSXatPPUzg5PfDnF1lg5gvxEnJv/8AZXzAP6YEfxRHcUoIcvI8uT812tSjsg9RReoGuI2siTY1EAfMs0zIkdfgzSG2GO7TNkrNeDw5bviJwDN0UYAPTfKRlxZP7oz1ihFjuph7IVUQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", Required = true, Description = "Public key, obtained with RSA.ToXmlString(false) in C#")]
            [StringLength(4096, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string pubkey { get; set; }
        }

        /// <summary>
        /// Response body holding the Base64 ciphertext and the error block, which the method always
        /// creates.
        /// </summary>
        public class ConnectionStringRep
        {
            public Erreur error = null;
            public string sConnectionString = null;
        }
        #endregion
    }
    #endregion

    #region Task Service
    /// <summary>
    /// Synchronises secure profiles and sites with external user sources. SyncProfileAndSite is the
    /// entry point that runs both steps for each workgroup.
    /// </summary>
    public class Tasks
    {
        public static bool Debug = false;
        /// <summary>
        /// Code of the account opened in each workgroup, and in each federation tenant, to perform
        /// the sync.
        /// </summary>
        public static string SyncProfileSiteUser = "";
        /// <summary>
        /// Workgroups to skip, each written in square brackets, for example "[WG1][WG2]". The check
        /// is a plain substring test on the bracketed name.
        /// </summary>
        public static string SyncProfileSiteException = "";
        /// <summary>
        /// Service account codes that are never copied from a federation tenant into a federated
        /// profile. The array lookup is exact and case-sensitive.
        /// </summary>
        private static string[] m_SrvcUser = 
            new string[] {
                    "SRVC_XRTCOM",
                    "SRVC_XRTSIGN",
                    "SRVC_SRA",
                    "SRVC_RAPI",
                    "SRVC_P5CWEB",
                    "SRVC_P5COM",
                    "SRVC_P5CAUT",
                    "SRVC_XSMONITOR",
                    "SRVC_BCPCOMM",
                    "SRVC_COMSIGNAPI",
                    "SRVC_SXA",
                    "SRVC_SXT",
                    "SRVC_BFL",
                    "SRVC_XRTCOMADM",
                    "SRVC_XRTSIGNADM",
                    "SRVC_XRTSIGNCLI",
                    "SRVC_Secure",
                    "SRVC_SAGEFCSSERVICE"
            };
        
        #region SyncProfile
        /// <summary>
        /// For each profile of the workgroup, builds the expected member list and reconciles the
        /// profile's users with it. Generic and casado profiles use directory group members;
        /// federated profiles use the users of a named profile in another tenant. Profiles whose
        /// source is empty or missing are removed after the loop, and orphaned virtual users are
        /// then deleted.
        /// </summary>
        public void SyncProfile(UMAPIUser um_user)
        {
            List<string> users = null;
            List<string> profiles2Remove = new List<string>();
            UMAPIProfile l_profile;

            UMAPIProfiles profiles = new UMAPIProfiles();

            profiles.CopyWorkgroupInfos(um_user);
            profiles.Open(um_user.Database, um_user);               // Get all the profiles of every type

            // Sync profiles
            for (int i = profiles.Count, l_profileIndex = 0; l_profileIndex < i; l_profileIndex++)
            {
                l_profile = (UMAPIProfile)profiles[l_profileIndex];
                l_profile.CopyWorkgroupInfos(um_user);

                // Check if the profile is of the right kind (generic, casado or federated)
                if (l_profile.ProfileType != UmapiEnums.UmapiUserProfileTypeEnum.undefined)
                {
                    if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.generic || l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado)  // Get all generics or casadoes profile with synchonisation enabled
                    {
                        // Synchronize Users

                        CNTSecurityWeb l_CntWeb = new CNTSecurityWeb(um_user);

                        users = l_CntWeb.GroupUsers(l_profile.Code, l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado);

                        if (users == null || users.Count == 0)
                        {
                            if (Debug)
                            {
                                Console.WriteLine("SyncProfile -> Retrieving Group Failed for profile {" + l_profile.Code + "} and workgroup {" + um_user.Workgroup + "}");
                            }
                        }

                        // An empty group queues the profile for deletion and falls through to the
                        // branch that strips all its users. A null result means the group could
                        // not be read, so the profile is skipped and keeps its members.
                        if (users != null && users.Count == 0)  // If no more user in this profile, the profile is removed later
                        {
                            profiles2Remove.Add(l_profile.Code);
                        }
                        else if (users == null)  // The group could not be read: the profile keeps its users
                        {
                            continue;
                        }

                    }
                    else // federated profile
                    {
                        // Opens the federation tenant's profiles with the sync account, so
                        // SyncProfileSiteUser must also exist in that tenant.
                        UMAPIUser p_oUser = new UMAPIUser();
                        p_oUser.Workgroup = l_profile.FederationTenant;
                        p_oUser.Code = SyncProfileSiteUser;

                        UMAPIProfiles p_FederationProfiles = new UMAPIProfiles();
                        p_FederationProfiles.CopyWorkgroupInfos(p_oUser);
                        p_FederationProfiles.Open(p_oUser.Database, p_oUser);

                        string p_strInitialCatalog = "";

                        // Oracle providers get the catalog in double quotes; others get
                        // "[catalog].dbo". This prefix is passed to CopyPermissionsFromProfile.
                        if (p_oUser.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                        {
                            p_strInitialCatalog = "\"" + p_oUser.InitialCatalog + "\"";
                        }
                        else
                        {
                            p_strInitialCatalog = "[" + p_oUser.InitialCatalog + "].dbo";
                        }

                        bool p_bProfileFound = false;

                        // Loop for all profiles of type Generic and Casado in the tenant synchronized and build table of users to sync
                        for (int login = 0; login < p_FederationProfiles.Count; login++)
                        {
                            UMAPIProfile oProfile = (UMAPIProfile)p_FederationProfiles[login];
                            oProfile.CopyWorkgroupInfos(p_oUser);

                            // The tenant profile is matched to FederationSyncProfile
                            // case-insensitively, and only the first match is used.
                            if (String.Compare(oProfile.Code, l_profile.FederationSyncProfile, true) == 0)
                            {
                                l_profile.CopyPermissionsFromProfile(l_profile.FederationSyncProfile, p_strInitialCatalog);
                                UMAPIUsers loginusers = new UMAPIUsers();
                                loginusers = (UMAPIUsers)oProfile.Users;
                                loginusers.CopyWorkgroupInfos(p_oUser);
                                users = new List<string>();
                                for (int j = 0; j < loginusers.Count; j++)
                                {
                                    string u_Code = ((UMAPIUser)loginusers[j]).Code;
                                    string u_Description = ((UMAPIUser)loginusers[j]).Description;
                                    string u_EMail = ((UMAPIUser)loginusers[j]).EMail;

                                    if (!m_SrvcUser.Contains(u_Code))
                                    {
                                        // Each entry reads
                                        // "TENANT_CODEµauthTypeµdescriptionµemail". Tenant T1,
                                        // user U1 and authentication type 2 give
                                        // "T1_U1µ2µ<description>µ<email>". Later code splits on
                                        // 'µ' and reads fields 0 to 3 by position.
                                        users.Add(string.Format("{0}_{1}µ{2}µ{3}µ{4}", l_profile.FederationTenant, u_Code, ((int)(((UMAPIUser)loginusers[j]).AuthenticationType)).ToString(), u_Description, u_EMail));
                                    }
                                }
                                p_bProfileFound = true;
                                break;
                            };
                        }

                        // If no tenant profile matches, the federated profile is queued for
                        // deletion.
                        if (!p_bProfileFound)
                        {
                            profiles2Remove.Add(l_profile.Code);
                        }
                    }


                    // A non-empty list triggers reconciliation: members missing from the source
                    // are removed, then missing ones are added.
                    if (users != null && users.Count > 0)
                    {
                        UMAPIUsers l_profileUsers = (UMAPIUsers)l_profile.Users;
                        UMAPIUser l_newUser = new UMAPIUser();

                        l_profileUsers.CopyWorkgroupInfos(um_user);

                        // Remove user
                        int j = 0;

                        // After each removal the scan restarts from index 0, because Remove shifts
                        // later entries. The loop ends only after a full pass removes nothing.
                        while (l_profileUsers.Count > 0 && j < l_profileUsers.Count)
                        {
                            bool removeUser = false;
                            UMAPIUser l_UserInProfile = (UMAPIUser)l_profileUsers[j];

                            if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.generic || l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado)
                            {
                                // Generic and casado lists are compared exactly and
                                // case-sensitively with the stored code.
                                removeUser = !users.Contains(l_UserInProfile.Code);
                            }
                            else // federated profile
                            {
                                // Federated entries are compared on their first 'µ' field, the
                                // tenant-prefixed code, again case-sensitively.
                                removeUser = (users.FindIndex(
                                    delegate (String user)
                                    {
                                        return user.Split('µ')[0] == l_UserInProfile.Code;
                                    }) == -1);
                            }

                            if (removeUser) // We remove the user from the secure profile
                            {
                                l_profileUsers.Remove(j);
                                j = 0;
                            }
                            else
                            {
                                j++;
                            }
                        }

                        // Create User if no exist
                        foreach (string userForEach in users)
                        {
                            string code = "";
                            string strDescription = "";
                            string strEMail = "";
                            UmapiEnums.UmapiUserAuthenticationType authenticationtype = UmapiEnums.UmapiUserAuthenticationType.atXRTUser;

                            if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.federated)
                            {
                                string[] splittedUsers = userForEach.Split('µ');
                                // Field 0 is the tenant-prefixed code, field 1 the authentication
                                // type as an integer, field 2 the description and field 3 the
                                // email.
                                code = splittedUsers[0].ToUpper();
                                strDescription = splittedUsers[2];
                                strEMail = splittedUsers[3];
                                authenticationtype = (UmapiEnums.UmapiUserAuthenticationType)(int.Parse(splittedUsers[1]));
                            }
                            else
                            {
                                code = userForEach.ToUpper();
                            }

                            bool createUser = true;

                            // The scan runs backward, and on a match j is left at that member's
                            // index, which the update branch below uses.
                            j = l_profileUsers.Count;

                            while (j > 0)
                            {
                                j--;

                                if (String.Compare(code, ((UMAPIUser)l_profileUsers[j]).Code, true) == 0)
                                {
                                    createUser = false;
                                    break;
                                }
                            }

                            if (createUser)  // create new user
                            {
                                l_newUser.CopyWorkgroupInfos(um_user);
                                l_newUser.Code = code;
                                if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.federated)
                                {
                                    l_newUser.Description = strDescription;
                                    l_newUser.EMail = strEMail;
                                }

                                // New members are virtual, active, of normal security level, with
                                // no X509 and no two-factor authentication. ValidTillDate is left
                                // at DateTime.MinValue. The Virtual flag makes them candidates for
                                // m_CleanVitualUsers once they belong to no profile or site.
                                l_newUser.Virtual = true;
                                l_newUser.Active = "1";
                                l_newUser.AuthenticateX509 = false;
                                l_newUser.ValidTillDate = DateTime.MinValue;
                                l_newUser.SecurityLevel = UmapiEnums.UmapiSecurityLevelEnum.Normal;

                                // Generic profiles create AD users and casado profiles create OIDC
                                // users; federated profiles keep the authentication type copied
                                // from the tenant.
                                if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.generic)
                                {
                                    l_newUser.AuthenticationType = UmapiEnums.UmapiUserAuthenticationType.atADUser;
                                }
                                else if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado)
                                {
                                    l_newUser.AuthenticationType = UmapiEnums.UmapiUserAuthenticationType.atOIDCUser;
                                }
                                else // federated profile
                                {
                                    l_newUser.AuthenticationType = authenticationtype;
                                }

                                l_newUser.IsDefaultPassword = false;
                                l_newUser.Lang = UMAPILib.Schema.TBL_UMAPI_USERS.COL_LANG_VALUES.LANG_UNDEFINED;
                                l_newUser.TwoFactorAuth = "0";

                                l_profileUsers.Add(l_newUser);
                            }
                            else // Update user description and email (only for federated profile)
                            {
                                if (l_profile.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.federated)
                                {
                                    UMAPIUser l_updateUser = (UMAPIUser)l_profileUsers[j];
                                    // Update is called only when the description or email differs
                                    // from the tenant's values.
                                    if (String.Compare(l_updateUser.Description, strDescription) != 0 || String.Compare(l_updateUser.EMail, strEMail) != 0)
                                    {
                                        l_updateUser.CopyWorkgroupInfos(um_user);
                                        l_updateUser.Description = strDescription;
                                        l_updateUser.EMail = strEMail;
                                        l_updateUser.Update();
                                    }
                                }
                            }
                        }

                        // The list is cleared and reset to null so the next profile starts without
                        // it.
                        users.Clear();
                        users = null;
                    }
                    else
                    {
                        // This branch runs when the list is empty or null: every current member of
                        // the profile is removed.
                        UMAPIUsers profileUsers = new UMAPIUsers();

                        profileUsers.CopyWorkgroupInfos(um_user);
                        profileUsers.Open(um_user.Database, um_user);              // Get all users

                        // Remove all users
                        UMAPIUsers usersToBeRemoved = new UMAPIUsers();
                        usersToBeRemoved = (UMAPIUsers)l_profile.Users;

                        usersToBeRemoved.CopyWorkgroupInfos(um_user);
                        // Members are removed from the last index down, so each Remove leaves the
                        // remaining lower indices unchanged.
                        for (int j = usersToBeRemoved.Count - 1; j >= 0; j--)
                        {
                            usersToBeRemoved.Remove(j);
                        }
                    }
                }
            }

            // Remove profile
            for (int j = 0; j < profiles2Remove.Count; j++)                     // Remove from Database all profiles that have been removed from directory
            {
                // Profiles are deleted by code only after the loop, keeping the indices valid
                // during iteration.
                profiles.Remove(profiles2Remove[j]);
            }

            // Virtual users removed from all profiles above are deleted here, as long as they also
            // belong to no site.
            m_CleanVitualUsers(um_user.ActiveConnection, um_user.Workgroup);
        }
        #endregion

        #region SyncSite
        /// <summary>
        /// Same reconciliation as SyncProfile, but for sites, and only for generic or casado sites.
        /// An empty or unreadable group skips the site instead of emptying it, and sites are never
        /// deleted.
        /// </summary>
        private void SyncSite(UMAPIUser um_user)
        {
            List<string> users = null;

            UMAPISites sites = new UMAPISites();
            sites.CopyWorkgroupInfos(um_user);
            sites.Open(um_user.Database, um_user);              // Get all the profiles of every type

            // Sync profiles
            for (int i = sites.Count, l_siteIndex = 0; l_siteIndex < i; l_siteIndex++)
            {
                UMAPISite l_site = (UMAPISite)sites[l_siteIndex];

                l_site.CopyWorkgroupInfos(um_user);

                // Check if the profile is of the right kind (generic, casado or federated)
                if (l_site.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado || l_site.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.generic)  // Get all generics or casadoes profile with synchonisation enabled
                {
                    // Synchronize Users

                    CNTSecurityWeb l_CntWeb = new CNTSecurityWeb(um_user);

                    users = l_CntWeb.GroupUsers(l_site.Code, l_site.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.casado);
                    if (users == null || users.Count == 0)
                    {
                        if (Debug)
                        {
                            Console.WriteLine("SyncSite -> Retrieving Group Failed for Site {" + l_site.Code + "} and workgroup {" + um_user.Workgroup + "}");
                        }
                        continue;
                    }

                    UMAPIUsers l_siteUsers = (UMAPIUsers)l_site.Users;
                    UMAPIUser l_newUser = new UMAPIUser();

                    l_siteUsers.CopyWorkgroupInfos(um_user);

                    // Remove users that no loger exists in the directory
                    int j = 0;
                    // After each removal the scan restarts at index 0, because Remove shifts the
                    // remaining entries.
                    while (l_siteUsers.Count > 0 && j < l_siteUsers.Count)
                    {
                        if (!users.Contains(((UMAPIUser)l_siteUsers[j]).Code))
                        {
                            l_siteUsers.Remove(j);
                            j = 0;
                        }
                        else
                        {
                            j++;
                        }
                    }

                    // Create new user not in this profile
                    foreach (string userForEach in users)
                    {
                        bool createUser = true;

                        j = l_siteUsers.Count;

                        while (j > 0)
                        {
                            j--;

                            // The match is case-insensitive, while the removal test above uses
                            // exact, case-sensitive List.Contains.
                            if (String.Compare(userForEach, ((UMAPIUser)l_siteUsers[j]).Code, true) == 0)
                            {
                                createUser = false;
                                break;
                            }
                        }

                        if (createUser)  // create new user
                        {
                            string code = userForEach.ToUpper();

                            l_newUser.CopyWorkgroupInfos(um_user);
                            l_newUser.Code = code;
                            l_newUser.Virtual = true;
                            l_newUser.Active = "1";
                            l_newUser.AuthenticateX509 = false;
                            l_newUser.ValidTillDate = DateTime.MinValue;
                            l_newUser.SecurityLevel = UmapiEnums.UmapiSecurityLevelEnum.Normal;
                            

                            if (l_site.ProfileType == UmapiEnums.UmapiUserProfileTypeEnum.generic)
                            {
                                l_newUser.AuthenticationType = UmapiEnums.UmapiUserAuthenticationType.atADUser;
                            }
                            else
                            {
                                l_newUser.AuthenticationType = UmapiEnums.UmapiUserAuthenticationType.atOIDCUser;
                            }


                            l_newUser.IsDefaultPassword = false;
                            l_newUser.Lang = UMAPILib.Schema.TBL_UMAPI_USERS.COL_LANG_VALUES.LANG_UNDEFINED;
                            l_newUser.TwoFactorAuth = "0";

                            l_siteUsers.Add(l_newUser);
                        }
                    }
                }
            }
            // Deletes virtual users that this site pass left with neither a site nor a profile.
            m_CleanVitualUsers(um_user.ActiveConnection, um_user.Workgroup);
        }
        #endregion

        #region SyncProfile/Site

        /// <summary>
        /// Runs the profile sync and then the site sync for each workgroup not listed in
        /// SyncProfileSiteException, using SyncProfileSiteUser as the acting account. Errors are
        /// only written to the console when Debug is set.
        /// </summary>
        public void SyncProfileAndSite()
        {
            try
            {
                CDComXDLO oXDloCom = new CDComXDLO();
                IXDLOCOM oRemoteXDLO = oXDloCom.GetRemoteXDLO();
                IDataLinksGroups dataLinksGroups = oRemoteXDLO.GetDLGroups();

                // DataLinksGroups is indexed from 1, hence the +1. With Count 3, the groups read
                // are 1, 2 and 3.
                for (int i = dataLinksGroups.Count, l_workgroupIndex = 0; l_workgroupIndex < i; l_workgroupIndex++)
                {
                    if (SyncProfileSiteException.Contains("[" + dataLinksGroups[l_workgroupIndex + 1].Name + "]")) // Skip workgroup exception
                    {
                        if (Debug)
                        {
                            Console.WriteLine(dataLinksGroups[l_workgroupIndex + 1].Name + " is contained in the exception list.");
                        }
                        continue;
                    }

                    // get infos of account used for autosync
                    UMAPIUser um_user = new UMAPIUser();
                    um_user.Workgroup = dataLinksGroups[l_workgroupIndex + 1].Name;
                    um_user.Code = SyncProfileSiteUser;
                    UMAPIUsers p_oUsers = new UMAPIUsers();
                    p_oUsers.CopyWorkgroupInfos(um_user);
                    // If the sync account cannot be opened in a workgroup, the exception reaches
                    // the outer catch and ends the run for all remaining workgroups.
                    p_oUsers.OpenSingleUser(um_user.Database, um_user, SyncProfileSiteUser);
                    um_user = (UMAPIUser)p_oUsers[0];
                    um_user.CopyWorkgroupInfos(p_oUsers);

                    // Each step has its own try, so a profile failure still lets the site sync and
                    // the following workgroups run.
                    try
                    {
                        SyncProfile(um_user);                 // update Profiles
                    }
                    catch (Exception e)
                    {
                        if (Debug)
                        {
                            Console.WriteLine("SyncProfile error for workgroup {" + um_user.Workgroup + "}: HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                        }
                    }

                    try
                    {
                        SyncSite(um_user);                 // update Sites
                    }
                    catch (Exception e)
                    {
                        if (Debug)
                        {
                            Console.WriteLine("SyncSite error for workgroup {" + um_user.Workgroup + "}: HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                        }
                    }
                }
                oRemoteXDLO.CloseSession();
            }
            catch (Exception e)
            {
                if (Debug)
                {
                    Console.WriteLine("SyncProfileAndSite error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
        }
        #endregion

        /// <summary>
        /// Deletes virtual users that appear in neither UM_USER_PROFILES nor UM_USER_SITES. If any
        /// row is deleted, it drops the workgroup's entry from Rights.CacheInfos.hashUsers so the
        /// cached user list no longer holds them.
        /// </summary>
        private void m_CleanVitualUsers(string p_strConnStr, string p_strWrokGroup)
        {
            ADODB.Connection conn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();

            object l_iNbRecordsDeleted = Type.Missing;

            try
            {
                conn.Open(p_strConnStr, "", "", (int)ADODB.ConnectOptionEnum.adConnectUnspecified);
                cmd.ActiveConnection = conn;
                cmd.CommandText = "DELETE FROM UM_USERS WHERE VIRTUAL = 1 AND USER_CODE NOT IN (SELECT USER_CODE FROM UM_USER_PROFILES) AND USER_CODE NOT IN (SELECT USER_CODE FROM UM_USER_SITES)";

                object l_oParameters = Type.Missing;
                // adExecuteNoRecords returns no recordset, and the affected row count comes back
                // through the out parameter.
                cmd.Execute(out l_iNbRecordsDeleted, ref l_oParameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                if ((int)l_iNbRecordsDeleted > 0 && Rights.CacheInfos.hashUsers.ContainsKey(p_strWrokGroup))
                {
                    Rights.CacheInfos.hashUsers.Remove(p_strWrokGroup);
                }
            }
            catch (Exception e)
            {
                if (Debug)
                {
                    Console.WriteLine("m_CleanVitualUsers error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            finally
            {
                // The connection is closed only if it actually opened; the finally block also runs
                // when Open or Execute throws.
                if (conn != null && conn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    conn.Close();
                }
            }
        }
    }
    #endregion
}

namespace Sage.SCASServer
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Configuration;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Security.Cryptography.X509Certificates;
    using System.ServiceModel;
    using System.ServiceModel.Web;
    using System.Xml.XPath;
    using remoteclient;
    using SwaggerWcf.Attributes;

    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [SwaggerWcf("/Auth")]
    public partial class Auth
    {
        #region Settings set by the host
        public static bool Debug = false;
        public static bool ShowFriendlyMessage = false;
        public static string SerialNumber = "";
        public static string SrvcUser = "XRT";
        public static string[] RedirectWhitelistHost = new string[] { };
        public static string[] FriendlySCASServer = new string[] { };
        public static int CacheGenerateTokenDuration = 0;
        public static int SessionDuration = 0;
        // workgroup or "DEFAULT" -> url or "*"; keys compare without regard to case
        public static Hashtable HashWebsitehostdefault = new Hashtable(StringComparer.OrdinalIgnoreCase);
        public static Hashtable UrlSamlToken = new Hashtable(10);
        #endregion

        #region Internal statics
        private static string _PERMISSION_ERROR_MSG_ = "Permission error";
        private static int _RIGHT_REFRESHTOKEN_ = 6701;

        // the service accounts (SRVC_<service name>) allowed to mint tokens for other users
        private static readonly string[] ListSrvcUser = Enum.GetNames(typeof(Sage.fcs.client.ServiceName)).Select(l_strName => "SRVC_" + l_strName).ToArray();

        private static Dictionary<string, (string, DateTime)> m_GenerateTokenCache = new Dictionary<string, (string, DateTime)>();
        private static Dictionary<string, string> m_CsProductVersion = new Dictionary<string, string>();
        // user code -> time the user opened his session (Login)
        private static Dictionary<string, DateTime> UserSession = new Dictionary<string, DateTime>();

        private static X509Certificate2 m_oCertCryptPwd = null;
        private static string m_strCertCryptPwdSerial = null;
        private static XPathNavigator m_oNavXmlXrtFederationFile = null;
        private static bool m_bXrtFederationFileRead = false;
        private static IXDLOCOM m_oRemoteXDLO = null;
        #endregion

        #region Session of the caller
        private string m_user = "";
        private string m_workgroup = "";
        private string m_websession = "";
        #endregion

        #region Constructor
        /// <summary>
        /// Reads the caller's session headers; an absent header stays empty and the session check
        /// of the operation refuses the call.
        /// </summary>
        public Auth()
        {
            WebOperationContext l_oContext = WebOperationContext.Current;
            if (l_oContext != null && string.Compare(l_oContext.IncomingRequest.Method, "OPTIONS", true) != 0)
            {
                WebHeaderCollection l_oHeaders = l_oContext.IncomingRequest.Headers;
                m_user = l_oHeaders.Get("SageUser") ?? "";
                m_workgroup = l_oHeaders.Get("SageWkGrp") ?? "";
                m_websession = l_oHeaders.Get("SageAuth") ?? "";

                // SageUser arrives URL-encoded
                m_user = WebUtility.UrlDecode(m_user);
            }
        }
        #endregion

        #region m_CertCryptPwd
        /// <summary>
        /// Certificate (with its private key) of the configured serial number, used to decrypt
        /// the RSA-encrypted passwords.
        /// </summary>
        private X509Certificate2 m_CertCryptPwd
        {
            get
            {
                if (string.IsNullOrWhiteSpace(SerialNumber))
                {
                    return null;
                }

                if (m_oCertCryptPwd == null || string.Compare(m_strCertCryptPwdSerial, SerialNumber, true) != 0)
                {
                    X509Certificate2 l_oCert = m_GetCert(SerialNumber, "CurrentUser");
                    if (l_oCert == null)
                    {
                        l_oCert = m_GetCert(SerialNumber, "LocalMachine");
                    }
                    m_oCertCryptPwd = l_oCert;
                    m_strCertCryptPwdSerial = SerialNumber;
                }

                return m_oCertCryptPwd;
            }
        }
        #endregion

        #region m_objNavXmlXrtFederationFile
        /// <summary>
        /// The federation file named by the setting "xrtfederationfile" (relative to the current
        /// folder when not rooted), read once.
        /// </summary>
        private static XPathNavigator m_objNavXmlXrtFederationFile
        {
            get
            {
                if (!m_bXrtFederationFileRead)
                {
                    m_bXrtFederationFileRead = true;

                    NameValueCollection l_oConfig = (NameValueCollection)ConfigurationManager.GetSection("ApplicationSettings");
                    string l_strFile = l_oConfig == null ? null : l_oConfig["xrtfederationfile"];
                    if (!string.IsNullOrWhiteSpace(l_strFile))
                    {
                        l_strFile = Path.GetFullPath(l_strFile);

                        try
                        {
                            m_oNavXmlXrtFederationFile = new XPathDocument(l_strFile).CreateNavigator();
                        }
                        catch (Exception p_oEx)
                        {
                            Trace.TraceError("Federation file [" + l_strFile + "] : " + p_oEx.Message);
                            if (Debug) { Console.WriteLine("Federation file [" + l_strFile + "] : " + p_oEx.Message); }
                        }
                    }
                }

                return m_oNavXmlXrtFederationFile;
            }
        }
        #endregion

        #region CheckXDLO / ExitXDLO
        /// <summary>
        /// Opens the remote XDLO at start and lists its workgroups; a failure is logged only.
        /// </summary>
        public static void CheckXDLO()
        {
            try
            {
                CDComXDLO l_oXDloCom = new CDComXDLO();
                m_oRemoteXDLO = l_oXDloCom.GetRemoteXDLO();
                IDataLinksGroups l_oGroups = m_oRemoteXDLO.GetDLGroups();

                for (int l_iCpt = 1; l_iCpt <= l_oGroups.Count; l_iCpt++)
                {
                    Trace.TraceInformation("XDLO workgroup : " + l_oGroups[l_iCpt].Name);
                    if (Debug) { Console.WriteLine("XDLO workgroup : " + l_oGroups[l_iCpt].Name); }
                }
            }
            catch (Exception p_oEx)
            {
                Trace.TraceError("CheckXDLO error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "]");
                if (Debug) { Console.WriteLine("CheckXDLO error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "], StackTrace = [" + p_oEx.StackTrace + "]"); }
            }
            Trace.Flush();
        }

        /// <summary>
        /// Closes the remote XDLO session opened by CheckXDLO.
        /// </summary>
        public static void ExitXDLO()
        {
            try
            {
                if (m_oRemoteXDLO != null)
                {
                    m_oRemoteXDLO.CloseSession();
                }
            }
            catch (Exception p_oEx)
            {
                Trace.TraceError("ExitXDLO error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "]");
                if (Debug) { Console.WriteLine("ExitXDLO error : HResult = [" + p_oEx.HResult.ToString() + "] ,Message = [" + p_oEx.Message + "]"); }
            }
            finally
            {
                m_oRemoteXDLO = null;
            }
            Trace.Flush();
        }
        #endregion
    }

    #region Data
    public class Erreur
    {
        public int number = 0;
        public string description = "";
    }

    public class GenerateTokenReq
    {
        public string serialnumber { get; set; }
        public string hashalgo { get; set; }
        public string username { get; set; }
        public string signedusername { get; set; }
    }

    public class GenerateTokenRep
    {
        public Erreur error = null;
        public string cryptednewtoken = null;
    }

    public class RequestChgPwdExpOrByRule
    {
        public string user { get; set; }
        public string workgroup { get; set; }
        public string old_password { get; set; }
        public string new_password { get; set; }
        public string usexrtfederation { get; set; }
    }

    public class ResponseChgPwdExpOrByRule
    {
        public Erreur error = null;
        public string username = null;
        public string description = null;
        public string twofactorauth = null;
        public string authorization = null;
    }

    public class RefreshTokenReq
    {
        public string serialnumber { get; set; }
        public string hashalgo { get; set; }
        public string signedtoken { get; set; }
    }

    public class RefreshTokenRep
    {
        public Erreur error = null;
        public string cryptednewtoken = null;
    }

    public class RefreshTokenWebRep
    {
        public Erreur error = null;
        public string newtoken = null;
    }

    public class CheckUserReq
    {
        public string user { get; set; }
        public bool ctrlpwd { get; set; }
        public string password { get; set; }
        public string pwdcryptype { get; set; }
    }

    public class CheckUserRep
    {
        public Erreur error = null;
    }

    public class LoginSrvcReq
    {
        public string workgroup { get; set; }
        public string serialnumber { get; set; }
        public string hashalgo { get; set; }
        public string servicename { get; set; }
        public string signedservicename { get; set; }
    }

    public class LoginSrvcRep
    {
        public Erreur error = null;
        public string cryptednewtoken = null;
    }
    #endregion
}

using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using System.Xml.XPath;

namespace Sage.fcs.client
{
    /// <summary>
    /// Client of the SCAS, SCPS and DTS servers. Every call is a POST of a JSON body at
    /// &lt;servicehost&gt;/&lt;service&gt;/&lt;operation in lower case&gt;, with the session of Token in the
    /// headers SageUser (URL-encoded), SageWkGrp and SageAuth. The servers' addresses and the
    /// service certificate are read from Sage.fcs.client.dll.config beside this assembly, on the
    /// first call (the constructor reads nothing).
    /// </summary>
    public class SageFcsClient : ISageFcsClient
    {
        #region Constants
        private const string _SCAS_SERVER_ = "SCASServer";
        private const string _SCPS_SERVER_ = "SCPSServer";
        private const string _DTS_SERVER_ = "DTSServer";
        private const string _SRVC_USER_PREFIX_ = "SRVC_";
        // bits of the key the connection strings are encrypted with: PKCS#1 v1.5 caps the
        // plaintext at the key size in bytes minus 11 (245 bytes)
        private const int _CONNSTR_KEY_SIZE_ = 2048;
        #endregion

        #region Global variables declaration
        private static XPathNavigator m_oNavConfig = null;
        private static readonly object m_oConfigLock = new object();
        private JavaScriptSerializer m_oJsonSerializer = new JavaScriptSerializer();
        #endregion

        #region Constructor
        public SageFcsClient()
        {
        }
        #endregion

        #region Session
        /// <summary>
        /// Session of the signed-in user (or service account); null when nobody is signed in.
        /// </summary>
        public Public.LoginRep Token { get; set; }

        /// <summary>
        /// Asks the workgroup, user and password in a dialog, then signs in as DoLogin does.
        /// Throws when the dialog is cancelled or the sign-in fails.
        /// </summary>
        public void DoLoginForm(string p_strLoginProductID, string p_strVersion, string p_strAppName, LanguageID p_eLanguage)
        {
            LoginReq l_oReq = null;
            using (LoginForm l_oForm = new LoginForm(p_strLoginProductID, p_strVersion, p_strAppName, p_eLanguage))
            {
                if (l_oForm.ShowDialog() != DialogResult.OK)
                {
                    throw new OperationCanceledException("Login cancelled");
                }
                l_oReq = new LoginReq();
                l_oReq.mode = LoginMode.LOGIN_MODE_AUTO;
                l_oReq.workgroup = l_oForm.Workgroup;
                l_oReq.user = l_oForm.User;
                l_oReq.password = l_oForm.Password;
            }

            DoLogin(l_oReq);
        }

        /// <summary>
        /// Signs the user in on the SCAS Auth service and keeps the session in Token.
        /// </summary>
        public void DoLogin(LoginReq p_oReq)
        {
            Token = null;

            m_LoginReq l_oReq = new m_LoginReq();
            l_oReq.workgroup = p_oReq.workgroup;
            l_oReq.user = p_oReq.user;
            l_oReq.password = m_ToBase64(p_oReq.password);
            l_oReq.pwdcryptype = "B64";

            Public.LoginRep l_oRep = m_Post<Public.LoginRep>(_SCAS_SERVER_, "Auth", "Login", l_oReq);
            m_CheckError(l_oRep.error);

            Token = l_oRep;
        }

        /// <summary>
        /// Signs the service account SRVC_&lt;servicename&gt; in on the SCAS Auth service with the
        /// certificate of the config (serialnumber, hashalgo) and keeps its session in Token.
        /// </summary>
        public void DoLoginService(DoLoginServiceReq p_oReq)
        {
            Token = null;

            X509Certificate2 l_oCert = m_GetServiceCertificate();
            string l_strServiceName = p_oReq.servicename.ToString();

            m_LoginSrvcReq l_oReq = new m_LoginSrvcReq();
            l_oReq.workgroup = p_oReq.workgroup;
            l_oReq.serialnumber = m_GetSetting("serialnumber");
            l_oReq.hashalgo = m_GetSetting("hashalgo");
            l_oReq.servicename = l_strServiceName;
            l_oReq.signedservicename = m_Sign(l_oCert, l_oReq.hashalgo, l_strServiceName);

            m_CryptedTokenRep l_oRep = m_Post<m_CryptedTokenRep>(_SCAS_SERVER_, "Auth", "LoginSrvc", l_oReq);
            m_CheckError(l_oRep.error);

            Public.LoginRep l_oToken = new Public.LoginRep();
            l_oToken.error = l_oRep.error;
            l_oToken.username = _SRVC_USER_PREFIX_ + l_strServiceName;
            l_oToken.workgroup = p_oReq.workgroup;
            l_oToken.authorization = m_Decrypt(l_oCert, l_oRep.cryptednewtoken);
            Token = l_oToken;
        }

        /// <summary>
        /// Token of another user of the workgroup, asked by the signed-in service account
        /// (DoLoginService first).
        /// </summary>
        public object GenerateToken(GenerateTokenReq p_oReq)
        {
            X509Certificate2 l_oCert = m_GetServiceCertificate();

            m_GenerateTokenReq l_oReq = new m_GenerateTokenReq();
            l_oReq.username = p_oReq.username;
            l_oReq.serialnumber = m_GetSetting("serialnumber");
            l_oReq.hashalgo = m_GetSetting("hashalgo");
            l_oReq.signedusername = m_Sign(l_oCert, l_oReq.hashalgo, p_oReq.username);

            m_CryptedTokenRep l_oRep = m_Post<m_CryptedTokenRep>(_SCAS_SERVER_, "Auth", "GenerateToken", l_oReq);
            m_CheckError(l_oRep.error);

            Public.GenerateTokenRep l_oResult = new Public.GenerateTokenRep();
            l_oResult.error = l_oRep.error;
            l_oResult.usertoken = new Public.UserToken();
            l_oResult.usertoken.SageAuth = m_Decrypt(l_oCert, l_oRep.cryptednewtoken);
            l_oResult.usertoken.SageUsr = p_oReq.username;
            l_oResult.usertoken.SageWkGrp = Token == null ? null : Token.workgroup;
            return l_oResult;
        }

        /// <summary>
        /// Asks the old and new passwords in a dialog, then changes them as PasswordUpdatingByAction
        /// does. Throws when the dialog is cancelled or the change fails.
        /// </summary>
        public void PasswordUpdatingByActionForm()
        {
            PasswordReqByAction l_oReq = null;
            using (PasswordForm l_oForm = new PasswordForm(Token == null ? null : Token.username))
            {
                if (l_oForm.ShowDialog() != DialogResult.OK)
                {
                    throw new OperationCanceledException("Password updating cancelled");
                }
                l_oReq = new PasswordReqByAction();
                l_oReq.old_password = l_oForm.OldPassword;
                l_oReq.new_password = l_oForm.NewPassword;
            }

            PasswordUpdatingByAction(l_oReq);
        }

        /// <summary>
        /// The signed-in user changes his own password.
        /// </summary>
        public void PasswordUpdatingByAction(PasswordReqByAction p_oReq)
        {
            m_ChgPwdByActionReq l_oReq = new m_ChgPwdByActionReq();
            l_oReq.old_password = m_ToBase64(p_oReq.old_password);
            l_oReq.new_password = m_ToBase64(p_oReq.new_password);

            m_ErrorRep l_oRep = m_Post<m_ErrorRep>(_SCAS_SERVER_, "Auth", "ChgPwdByAction", l_oReq);
            m_CheckError(l_oRep.error);
        }
        #endregion

        #region Rights
        public object WorkgroupList()
        {
            Public.WorkgroupListRep l_oRep = m_Post<Public.WorkgroupListRep>(_SCPS_SERVER_, "Environment", "WorkgroupList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object UserList(UserListReq p_oReq)
        {
            Public.UserListRep l_oRep = m_Post<Public.UserListRep>(_SCPS_SERVER_, "Rights", "UserList", p_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object ProfileList()
        {
            Public.ProfileListRep l_oRep = m_Post<Public.ProfileListRep>(_SCPS_SERVER_, "Rights", "ProfileList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object FunctionRights(FunctionRightsReq p_oReq)
        {
            Public.FunctionRightsRep l_oRep = m_Post<Public.FunctionRightsRep>(_SCPS_SERVER_, "Rights", "FunctionRights", p_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object PwdInfos()
        {
            Public.PwdInfosRep l_oRep = m_Post<Public.PwdInfosRep>(_SCPS_SERVER_, "Rights", "PwdInfos", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }
        #endregion

        #region Licences
        public object LicenseList()
        {
            Public.LicenseListRep l_oRep = m_Post<Public.LicenseListRep>(_SCPS_SERVER_, "Environment", "LicenseList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object LicenseDetails(LicenseDetailsReq p_oReq)
        {
            Public.LicenseDetailsRep l_oRep = m_Post<Public.LicenseDetailsRep>(_SCPS_SERVER_, "Environment", "LicenseDetails", p_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        /// <summary>
        /// Asks the product, client and licence key in a dialog and stores the licence. Throws when
        /// the dialog is cancelled or the server refuses.
        /// </summary>
        public object LicenseCreateForm()
        {
            m_LicenseCreateReq l_oReq = new m_LicenseCreateReq();
            using (LicenseCreateForm l_oForm = new LicenseCreateForm())
            {
                if (l_oForm.ShowDialog() != DialogResult.OK)
                {
                    throw new OperationCanceledException("License creation cancelled");
                }
                l_oReq.product = l_oForm.Product;
                l_oReq.client = l_oForm.Client;
                l_oReq.licence = l_oForm.Licence;
            }

            Public.LicenseCreateRep l_oRep = m_Post<Public.LicenseCreateRep>(_SCPS_SERVER_, "Environment", "LicenseCreate", l_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }
        #endregion

        #region Apifmt
        public object ProductList()
        {
            Public.ApifmtProductListRep l_oRep = m_Post<Public.ApifmtProductListRep>(_DTS_SERVER_, "DTS", "ApifmtProductList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object FamilyList()
        {
            Public.ApifmtFamilyListRep l_oRep = m_Post<Public.ApifmtFamilyListRep>(_DTS_SERVER_, "DTS", "ApifmtFamilyList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object FormatList()
        {
            Public.ApifmtFormatListRep l_oRep = m_Post<Public.ApifmtFormatListRep>(_DTS_SERVER_, "DTS", "ApifmtFormatList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object ProjectList(ProjectListReq p_oReq)
        {
            Public.ProjectListRep l_oRep = m_Post<Public.ProjectListRep>(_DTS_SERVER_, "DTS", "ApifmtProjectList", p_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }

        public object WorkList(WorkListReq p_oReq)
        {
            Public.WorkListRep l_oRep = m_Post<Public.WorkListRep>(_DTS_SERVER_, "DTS", "ApifmtWorkList", p_oReq);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }
        #endregion

        #region Transco
        public object TranscoTableList()
        {
            Public.TranscoTableListRep l_oRep = m_Post<Public.TranscoTableListRep>(_SCPS_SERVER_, "Transco", "TableList", null);
            m_CheckError(l_oRep.error);
            return l_oRep;
        }
        #endregion

        #region Connection string
        /// <summary>
        /// Connection string of a product's database for the signed-in user's workgroup: the server
        /// encrypts it with the public half of a key made for this call, decrypted here.
        /// </summary>
        public object ConnectionString(ConnectionStringReqPub p_oReq)
        {
            using (RSACryptoServiceProvider l_oRsa = new RSACryptoServiceProvider(_CONNSTR_KEY_SIZE_))
            {
                l_oRsa.PersistKeyInCsp = false;

                m_ConnectionStringReq l_oReq = new m_ConnectionStringReq();
                l_oReq.product = p_oReq.product;
                switch (p_oReq.type)
                {
                    case DatabaseOwner.DATABASE_OWNER_DBA:
                        l_oReq.type = "DBA";
                        break;
                    case DatabaseOwner.DATABASE_OWNER_USERS:
                        l_oReq.type = "USR";
                        break;
                    default:
                        l_oReq.type = "DBO";
                        break;
                }
                l_oReq.pubkey = l_oRsa.ToXmlString(false);

                Public.ConnectionStringRep l_oRep = m_Post<Public.ConnectionStringRep>(_SCPS_SERVER_, "Security", "GetConnectionString", l_oReq);
                m_CheckError(l_oRep.error);

                l_oRep.sConnectionString = Encoding.UTF8.GetString(l_oRsa.Decrypt(Convert.FromBase64String(l_oRep.sConnectionString), false));
                return l_oRep;
            }
        }
        #endregion

        #region Plumbing
        /// <summary>
        /// POSTs p_oReq as JSON (an empty object when null) at &lt;servicehost&gt;/&lt;service&gt;/&lt;operation in
        /// lower case&gt; and reads the JSON reply. A 403 or another HTTP error throws.
        /// </summary>
        private T m_Post<T>(string p_strServer, string p_strService, string p_strOperation, object p_oReq)
        {
            string l_strUrl = m_GetServiceHost(p_strServer).TrimEnd('/') + "/" + p_strService + "/" + p_strOperation.ToLowerInvariant();

            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            HttpWebRequest l_oRequest = (HttpWebRequest)WebRequest.Create(l_strUrl);
            l_oRequest.Method = "POST";
            l_oRequest.ContentType = "application/json";
            if (Token != null)
            {
                l_oRequest.Headers.Add("SageUser", WebUtility.UrlEncode(Token.username ?? ""));
                l_oRequest.Headers.Add("SageWkGrp", Token.workgroup ?? "");
                l_oRequest.Headers.Add("SageAuth", Token.authorization ?? "");
            }

            byte[] l_abyBody = p_oReq == null ? Encoding.UTF8.GetBytes("{}") : Encoding.UTF8.GetBytes(m_oJsonSerializer.Serialize(p_oReq));
            l_oRequest.ContentLength = l_abyBody.Length;
            using (Stream l_oStream = l_oRequest.GetRequestStream())
            {
                l_oStream.Write(l_abyBody, 0, l_abyBody.Length);
            }

            string l_strReply;
            try
            {
                using (HttpWebResponse l_oResponse = (HttpWebResponse)l_oRequest.GetResponse())
                using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream(), Encoding.UTF8))
                {
                    l_strReply = l_oReader.ReadToEnd();
                }
            }
            catch (WebException l_oEx)
            {
                HttpWebResponse l_oResponse = l_oEx.Response as HttpWebResponse;
                if (l_oResponse == null)
                {
                    throw;
                }
                using (l_oResponse)
                {
                    if (l_oResponse.StatusCode == HttpStatusCode.Forbidden)
                    {
                        string l_strHResult = l_oResponse.Headers["HResult"];
                        throw new UnauthorizedAccessException("Forbidden access is denied" + (String.IsNullOrEmpty(l_strHResult) ? "" : " (HResult " + l_strHResult + ")") + " : " + l_strUrl);
                    }
                    string l_strBody;
                    using (StreamReader l_oReader = new StreamReader(l_oResponse.GetResponseStream(), Encoding.UTF8))
                    {
                        l_strBody = l_oReader.ReadToEnd();
                    }
                    throw new WebException("HTTP " + (int)l_oResponse.StatusCode + " " + l_oResponse.StatusDescription + " : " + l_strUrl + (String.IsNullOrWhiteSpace(l_strBody) ? "" : "\n" + l_strBody), l_oEx, l_oEx.Status, null);
                }
            }

            return m_oJsonSerializer.Deserialize<T>(l_strReply);
        }

        /// <summary>
        /// Throws the error of a reply; number 0 (or no error) is a success.
        /// </summary>
        private static void m_CheckError(Public.Erreur p_oError)
        {
            if (p_oError != null && p_oError.number != 0)
            {
                throw new ApplicationException(p_oError.description + " (" + p_oError.number.ToString() + ")");
            }
        }

        private static string m_ToBase64(string p_strValue)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(p_strValue ?? ""));
        }
        #endregion

        #region Service certificate
        /// <summary>
        /// The certificate (with its private key) of the config's serialnumber, from the store My of
        /// the current user, else of the machine.
        /// </summary>
        private X509Certificate2 m_GetServiceCertificate()
        {
            string l_strSerial = m_GetSetting("serialnumber");
            foreach (StoreLocation l_eLocation in new StoreLocation[] { StoreLocation.CurrentUser, StoreLocation.LocalMachine })
            {
                X509Store l_oStore = new X509Store(StoreName.My, l_eLocation);
                try
                {
                    l_oStore.Open(OpenFlags.ReadOnly | OpenFlags.OpenExistingOnly);
                    foreach (X509Certificate2 l_oCert in l_oStore.Certificates)
                    {
                        if (String.Compare(l_oCert.SerialNumber, l_strSerial, true) == 0 && l_oCert.HasPrivateKey)
                        {
                            return l_oCert;
                        }
                    }
                }
                catch (CryptographicException)
                {
                    // no such store
                }
                finally
                {
                    l_oStore.Close();
                }
            }
            throw new CryptographicException("Cannot retreave certificate [" + l_strSerial + "] with its private key.");
        }

        /// <summary>
        /// PKCS#1 signature, in Base64, of SHA256 over the ASCII bytes or SHA1 over the UTF-16 bytes
        /// of the value (as the SCAS server checks it).
        /// </summary>
        private static string m_Sign(X509Certificate2 p_oCert, string p_strHashAlgo, string p_strValue)
        {
            RSA l_oRsa = p_oCert.GetRSAPrivateKey();
            byte[] l_abySigned;
            if (p_strHashAlgo == "SHA256")
            {
                l_abySigned = l_oRsa.SignData(new ASCIIEncoding().GetBytes(p_strValue), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
            }
            else if (p_strHashAlgo == "SHA1")
            {
                l_abySigned = l_oRsa.SignData(new UnicodeEncoding().GetBytes(p_strValue), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1);
            }
            else
            {
                throw new CryptographicException("Unknown hashing algorithm [" + p_strHashAlgo + "].");
            }
            return Convert.ToBase64String(l_abySigned);
        }

        private static string m_Decrypt(X509Certificate2 p_oCert, string p_strCrypted)
        {
            RSA l_oRsa = p_oCert.GetRSAPrivateKey();
            return Encoding.UTF8.GetString(l_oRsa.Decrypt(Convert.FromBase64String(p_strCrypted), RSAEncryptionPadding.Pkcs1));
        }
        #endregion

        #region Config
        /// <summary>
        /// Base address of a server: key &lt;securitylevel&gt;_servicehost_&lt;server&gt; of the config.
        /// </summary>
        private static string m_GetServiceHost(string p_strServer)
        {
            string l_strLevel = m_GetSetting("securitylevel");
            if (l_strLevel != "http" && l_strLevel != "https")
            {
                throw new ConfigurationErrorException("securitylevel should be http or https, please check " + m_ConfigFile + ".");
            }
            return m_GetSetting(l_strLevel + "_servicehost_" + p_strServer);
        }

        private static string m_GetSetting(string p_strKey)
        {
            XPathNavigator l_oNavConfig;
            lock (m_oConfigLock)
            {
                if (m_oNavConfig == null)
                {
                    if (!File.Exists(m_ConfigFile))
                    {
                        throw new ConfigurationErrorException(m_ConfigFile + " not found.");
                    }
                    m_oNavConfig = new XPathDocument(m_ConfigFile).CreateNavigator();
                }
                l_oNavConfig = m_oNavConfig.Clone();
            }

            XPathNavigator l_oNode = l_oNavConfig.SelectSingleNode("/configuration/appSettings/add[@key = '" + p_strKey + "']");
            if (l_oNode == null)
            {
                throw new ConfigurationErrorException(p_strKey + " not found, please check " + m_ConfigFile + ".");
            }
            return l_oNode.GetAttribute("value", "");
        }

        /// <summary>
        /// Sage.fcs.client.dll.config beside this assembly.
        /// </summary>
        private static string m_ConfigFile
        {
            get { return typeof(SageFcsClient).Assembly.Location + ".config"; }
        }

        private class ConfigurationErrorException : ApplicationException
        {
            public ConfigurationErrorException(string p_strMessage) : base(p_strMessage) { }
        }
        #endregion

        #region Server messages
        private class m_LoginReq
        {
            public string workgroup = null;
            public string user = null;
            public string password = null;
            public string pwdcryptype = null;
        }

        private class m_LoginSrvcReq
        {
            public string workgroup = null;
            public string serialnumber = null;
            public string hashalgo = null;
            public string servicename = null;
            public string signedservicename = null;
        }

        private class m_GenerateTokenReq
        {
            public string serialnumber = null;
            public string hashalgo = null;
            public string username = null;
            public string signedusername = null;
        }

        private class m_CryptedTokenRep
        {
            public Public.Erreur error = null;
            public string cryptednewtoken = null;
        }

        private class m_ChgPwdByActionReq
        {
            public string old_password = null;
            public string new_password = null;
        }

        private class m_ErrorRep
        {
            public Public.Erreur error = null;
        }

        private class m_LicenseCreateReq
        {
            public string product = null;
            public string client = null;
            public string licence = null;
        }

        private class m_ConnectionStringReq
        {
            public string product = null;
            public string type = null;
            public string pubkey = null;
        }
        #endregion
    }
}

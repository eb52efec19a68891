using System;
using System.Security.Cryptography;
using System.ServiceModel.Web;
using UMAPILib;
using SwaggerWcf.Attributes;

namespace Sage.SCASServer
{
    public partial class Auth
    {
        #region Login
        // Authentication methods
        /// <summary>
        /// Opens a session for a user of a workgroup with his password (Base64 of UTF-8, or RSA
        /// with the password certificate as for CheckUser) and returns its token.
        /// </summary>
        [SwaggerWcfTag("Auth")]
        public LoginRep Login(LoginReq p_oReq)
        {
            if (Debug) { Console.WriteLine("Login method has been called"); }
            LoginRep l_oRep = new LoginRep();
            l_oRep.error = new Erreur();

            try
            {
                if (String.IsNullOrWhiteSpace(p_oReq.workgroup) || String.IsNullOrWhiteSpace(p_oReq.user))
                {
                    l_oRep.error.number = 2;
                    l_oRep.error.description = "WRONG USER OR WORKGROUP";
                    return l_oRep;
                }

                if (String.IsNullOrEmpty(p_oReq.password))
                {
                    l_oRep.error.number = 5;
                    l_oRep.error.description = "WRONG PASSWORD";
                    return l_oRep;
                }

                TestCSVersion(p_oReq.workgroup);

                string l_strPassword;
                if (String.Compare(p_oReq.pwdcryptype, "B64") == 0)
                {
                    l_strPassword = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_oReq.password));
                }
                else if (String.Compare(p_oReq.pwdcryptype, "RSA") == 0)
                {
                    if (m_CertCryptPwd == null)
                    {
                        l_oRep.error.number = 7;
                        l_oRep.error.description = "CERTIFICATE NOT DEFINED";
                        return l_oRep;
                    }
                    string l_strHexPassword = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_oReq.password));
                    byte[] l_abyDecrypted = ((RSACryptoServiceProvider)m_CertCryptPwd.PrivateKey).Decrypt(m_HexStringToByteArray(l_strHexPassword), false);
                    l_strPassword = System.Text.Encoding.UTF8.GetString(l_abyDecrypted);
                }
                else
                {
                    l_oRep.error.number = 6;
                    l_oRep.error.description = "WRONG PASSWORD ENCRYPTING TYPE";
                    return l_oRep;
                }

                string l_strCode = p_oReq.user.ToUpperInvariant();
                UMAPIUser l_oUser = new UMAPIUser();
                l_oUser.Workgroup = p_oReq.workgroup;
                l_oUser.LoginWeb(l_strCode, l_strPassword, true, "CS", "FCS Web");

                lock (UserSession)
                {
                    UserSession[l_strCode] = DateTime.Now;
                }

                l_oRep.username = l_strCode;
                l_oRep.workgroup = p_oReq.workgroup;
                l_oRep.description = l_oUser.Description;
                l_oRep.twofactorauth = l_oUser.m_TwoFactorAuth;
                l_oRep.authorization = l_oUser.m_WebSession;
            }
            catch (Exception ex)
            {
                l_oRep.error.number = ex.HResult;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("Login error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }
        #endregion

        #region ChgPwdByAction
        // Authentication methods
        /// <summary>
        /// The signed-in user changes his own password (old and new in Base64 of UTF-8).
        /// </summary>
        [SwaggerWcfTag("Auth")]
        public ResponseChgPwdByAction ChgPwdByAction(RequestChgPwdByAction p_oReq)
        {
            if (Debug) { Console.WriteLine("ChgPwdByAction method has been called"); }
            ResponseChgPwdByAction l_oRep = new ResponseChgPwdByAction();
            l_oRep.error = new Erreur();

            UMAPIUser l_oSessionUser = null;

            //Verify Session
            try
            {
                l_oSessionUser = new UMAPIUser();
                l_oSessionUser.Code = m_user;
                l_oSessionUser.Workgroup = m_workgroup;
                l_oSessionUser.VerifyWebSessionConn(m_user, m_workgroup, m_websession, "CS", "FCS Web");
            }
            catch (Exception ex)
            {
                if (Debug)
                {
                    Console.WriteLine("Session Error");
                    Console.WriteLine("HResult : " + ex.HResult.ToString());
                    Console.WriteLine("Message :" + ex.Message);
                }
                WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", ex.HResult.ToString());
                throw new ApplicationException("Forbidden access is denied");
            }

            try
            {
                if (String.IsNullOrWhiteSpace(p_oReq.old_password))
                {
                    l_oRep.error.number = 2;
                    l_oRep.error.description = "WRONG OLD PASSWORD";
                    return l_oRep;
                }
                if (String.IsNullOrWhiteSpace(p_oReq.new_password))
                {
                    l_oRep.error.number = 3;
                    l_oRep.error.description = "WRONG NEW PASSWORD";
                    return l_oRep;
                }

                UMAPIUsers l_oUsers = new UMAPIUsers();
                l_oUsers.CopyWorkgroupInfos(l_oSessionUser);
                l_oUsers.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, m_user);
                l_oSessionUser = (UMAPIUser)l_oUsers[0];
                l_oSessionUser.CopyWorkgroupInfos(l_oUsers);
                l_oSessionUser.m_WebSession = m_websession;

                if (l_oSessionUser.AuthenticationType != UmapiEnums.UmapiUserAuthenticationType.E_UserAuthenticationInternal)
                {
                    l_oRep.error.number = 5;
                    l_oRep.error.description = "YOU CANNOT CHANGE THE PASSWORD OF THIS USER TYPE";
                    return l_oRep;
                }

                string l_strOldPassword = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_oReq.old_password));
                string l_strNewPassword = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_oReq.new_password));

                string l_strMessage = String.Format(UMAPIException.resourceManager.GetString("Audit.UMAPIUserChangedHisPassword", l_oSessionUser.GetAuditLanguageCulture()), l_oSessionUser.Code);
                l_oSessionUser.ChangeLoggedUsersPassword(l_strOldPassword, l_strNewPassword);
                l_oSessionUser.SystemAudit.AddSystemInfoLog(l_strMessage);
            }
            catch (Exception ex)
            {
                l_oRep.error.number = 1;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("ChgPwdByAction error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }
        #endregion
    }

    #region Data
    public class LoginReq
    {
        public string workgroup { get; set; }
        public string user { get; set; }
        public string password { get; set; }
        public string pwdcryptype { get; set; }
    }

    public class LoginRep
    {
        public Erreur error = null;
        public string username = null;
        public string workgroup = null;
        public string description = null;
        public string twofactorauth = null;
        public string authorization = null;
    }

    public class RequestChgPwdByAction
    {
        public string old_password { get; set; }
        public string new_password { get; set; }
    }

    public class ResponseChgPwdByAction
    {
        public Erreur error = null;
    }
    #endregion
}

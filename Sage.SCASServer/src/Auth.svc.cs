using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.Text;
using UMAPILib;
using System.Xml.XPath;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.DirectoryServices.AccountManagement;
using System.DirectoryServices;
using System.ServiceModel.Description;
using System.Runtime.Serialization.Json;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;
using System.Net;

namespace Sage.SCASServer
{
    public partial class Auth : IAuth
    {
        #region IAuth Implementation
        // Authentication methods
        [SwaggerWcfTag("Auth")]
        public ResponseChgPwdExpOrByRule ChgPwdExpOrByRule(RequestChgPwdExpOrByRule l_oReq)
        {
            if (Debug) { Console.WriteLine("ChgPwdExpOrByRule method has been called"); }
            ResponseChgPwdExpOrByRule l_oRep = new ResponseChgPwdExpOrByRule();
            l_oRep.error = new Erreur();
            string l_federatedworkgroup = "";
            try
            {
                if (!String.IsNullOrWhiteSpace(l_oReq.old_password))
                {
                    if (!String.IsNullOrWhiteSpace(l_oReq.new_password))
                    {
                        UMAPIUser l_user;
                        byte[] B64_old_password;
                        string old_password;
                        if (!String.IsNullOrEmpty(l_oReq.usexrtfederation))
                        {
                            Uri l_urlcaller = new Uri(l_oReq.usexrtfederation);
                            XPathNavigator l_objNavXmlXrtFederationValueNode = m_objNavXmlXrtFederationFile.SelectSingleNode("/xrtfederation/federation[@federator = '" + l_oReq.workgroup + "']/federate[@domainname = '" + l_urlcaller.Host + "']");
                            if (l_objNavXmlXrtFederationValueNode == null)
                            {
                                if (Debug) { Console.WriteLine("You cannot use federation [" + "/xrtfederation/federation[@federator = '" + l_oReq.workgroup + "']/federate[@domainname = '" + l_urlcaller.Host + "']" + "]"); }
                                throw new Exception("You cannot use federation (1).");
                            }
                            else
                            {
                                if (String.IsNullOrEmpty(l_objNavXmlXrtFederationValueNode.Value))
                                {
                                    if (Debug) { Console.WriteLine("You cannot use federation [workgroup is empty]" + ""); }
                                    throw new Exception("You cannot use federation (2).");
                                }
                                else
                                {
                                    l_federatedworkgroup = l_oReq.workgroup;
                                    l_oReq.workgroup = l_objNavXmlXrtFederationValueNode.Value;
                                }
                            }
                        }
                        l_user = new UMAPIUser();
                        l_user.Workgroup = l_oReq.workgroup;
                        B64_old_password = System.Convert.FromBase64String(l_oReq.old_password);
                        old_password = System.Text.Encoding.UTF8.GetString(B64_old_password);
                        try
                        {
                            l_user.LoginWeb(l_oReq.user.ToUpperInvariant(), old_password, true, "CS", "FCS Web");
                            l_oRep.error.number = 4;
                            l_oRep.error.description = "YOU CANNOT CHANGE YOUR PASSWORD";
                        }
                        catch (Exception ex)
                        {
                            UMAPIException AuthentificationErrorUmapiExceptionNoSQLServer = new UMAPIException(UMAPILib.UmapiEnums.ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionNoSQLServer, l_user.GetAuditLanguageCulture());
                            UMAPIException AuthentificationErrorUmapiExceptionNoSQLOracle = new UMAPIException(UMAPILib.UmapiEnums.ExceptionMessagesEnum.AuthentificationErrorUMAPIExceptionNoSQLOracle, l_user.GetAuditLanguageCulture());

                            if (ex.HResult == AuthentificationErrorUmapiExceptionNoSQLServer.HResult || ex.HResult == AuthentificationErrorUmapiExceptionNoSQLOracle.HResult)
                            {
                                if (l_user.AuthenticationType == UmapiEnums.UmapiUserAuthenticationType.E_UserAuthenticationInternal)
                                {
                                    byte[] B64_new_password = System.Convert.FromBase64String(l_oReq.new_password);
                                    string new_password = System.Text.Encoding.UTF8.GetString(B64_new_password);

                                    l_user.Code = l_oReq.user.ToUpperInvariant();
                                    string l_message = String.Format(UMAPIException.resourceManager.GetString("Audit.UMAPIUserChangedHisPassword", l_user.GetAuditLanguageCulture()), l_user.Code);
                                    l_user.ChangeLoggedUsersPassword(old_password, new_password);
                                    l_user.SystemAudit.AddSystemInfoLog(l_message);
                                    l_user.Logoff();

                                    if (!String.IsNullOrEmpty(l_oReq.usexrtfederation))
                                    {
                                        //++ Generate a signed token by the federation service account ++
                                        string l_codeSrvc = "XRTCOM";
                                        UMAPIUser l_lserviceuser = new UMAPIUser();
                                        l_lserviceuser.Workgroup = l_federatedworkgroup;
                                        l_lserviceuser.LoginWeb("SRVC_" + l_codeSrvc, "<service-password-prefix>" + l_codeSrvc, true, "CS", "FCS Web");
                                        string l_strToken = l_lserviceuser.GenerateToken(l_oReq.workgroup + "_" + l_user.Code);
                                        //-- Generate a signed token by the federation service account --
                                        l_oRep.username = l_oReq.workgroup + "_" + l_user.Code;
                                        l_oRep.description = l_user.Description;
                                        l_oRep.twofactorauth = l_user.m_TwoFactorAuth;
                                        l_oRep.authorization = l_strToken;
                                    }
                                    else
                                    {
                                        l_user.Workgroup = l_oReq.workgroup;
                                        l_user.LoginWeb(l_oReq.user.ToUpperInvariant(), new_password, true, "CS", "FCS Web");
                                        l_oRep.description = l_user.Description;
                                        l_oRep.twofactorauth = l_user.m_TwoFactorAuth;
                                        l_oRep.authorization = l_user.m_WebSession;
                                    }
                                }
                                else
                                {
                                    l_oRep.error.number = 5;
                                    l_oRep.error.description = "YOU CANNOT CHANGE THE PASSWORD OF THIS USER TYPE";
                                }
                            }
                            else
                            {
                                throw ex;
                            }
                        }
                    }
                    else
                    {
                        l_oRep.error.number = 3;
                        l_oRep.error.description = "WRONG NEW PASSWORD";
                    }
                }
                else
                {
                    l_oRep.error.number = 2;
                    l_oRep.error.description = "WRONG OLD PASSWORD";
                }
            }
            catch (Exception ex)
            {
                l_oRep.error.number = 1;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("ChgPwdExpOrByRule error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }

        // Authentication methods
        [SwaggerWcfTag("Auth")]
        public RefreshTokenRep RefreshToken(RefreshTokenReq p_oReq)
        {
            if (Debug) { Console.WriteLine("RefreshToken method has been called"); }
            RefreshTokenRep l_oRep = new RefreshTokenRep();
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
                if (Debug) { 
                    Console.WriteLine("Session Error");
                    Console.WriteLine("HResult : " + ex.HResult.ToString());
                    Console.WriteLine("Message :" + ex.Message);
                    Console.WriteLine("Stack Trace :" + ex.StackTrace);
                }
                WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", ex.HResult.ToString());
                throw new ApplicationException("Forbidden access is denied");
            }

            try
            {
                //We need to reget the user because the env user is not complete
                UMAPIUsers User = new UMAPIUsers();
                User.CopyWorkgroupInfos(l_oSessionUser);
                User.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, m_user);
                l_oSessionUser = (UMAPIUser)User[0];
                l_oSessionUser.CopyWorkgroupInfos(User);

                if (!l_oSessionUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REFRESHTOKEN_))
                {
                    throw new Exception(_PERMISSION_ERROR_MSG_);
                }

                if (Debug) { Console.WriteLine("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]"); }
                System.Diagnostics.Trace.TraceInformation("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]");

                X509Certificate2 l_certificate = null;
                if (!String.IsNullOrWhiteSpace(p_oReq.serialnumber))
                {
                    l_certificate = m_GetCert(p_oReq.serialnumber, "CurrentUser");
                    if (l_certificate == null)
                    {
                        l_certificate = m_GetCert(p_oReq.serialnumber, "LocalMachine");
                    }
                }
                else
                {
                    throw new Exception("Serialnumber was empty.");
                }

                if (l_certificate == null) { throw new Exception("Cannot retreave certificate."); }

                RSACryptoServiceProvider rsa = (RSACryptoServiceProvider)l_certificate.PublicKey.Key;

                if (p_oReq.hashalgo == "SHA256")
                {
                    SHA256Managed shaM = new SHA256Managed();
                    byte[] bytes = new ASCIIEncoding().GetBytes(m_websession);
                    byte[] hash = shaM.ComputeHash(bytes);

                    if (!rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA256"), Convert.FromBase64String(p_oReq.signedtoken)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else if (p_oReq.hashalgo == "SHA1")
                {
                    SHA1Managed shaM = new SHA1Managed();
                    byte[] bytes = new UnicodeEncoding().GetBytes(m_websession);
                    byte[] hash = shaM.ComputeHash(bytes);

                    if (!rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), Convert.FromBase64String(p_oReq.signedtoken)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else
                {
                    throw new Exception("Unknown hashing algorithm.");
                }

                string strToken = l_oSessionUser.RefreshToken(m_user, m_websession, m_workgroup);
                l_oRep.cryptednewtoken = Convert.ToBase64String(rsa.Encrypt(Encoding.UTF8.GetBytes(strToken), false));
            }
            catch (Exception ex)
            {
                l_oRep.error.number = 8;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("RefreshToken error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }

        [SwaggerWcfTag("Auth")]
        public RefreshTokenWebRep RefreshTokenWeb()
        {
            if (Debug) { Console.WriteLine("RefreshTokenWeb method has been called"); }
            RefreshTokenWebRep l_oRep = new RefreshTokenWebRep();
            l_oRep.error = new Erreur();
            string userdecode = "";
            UMAPIUser l_oSessionUser = null;

            //Verify Session
            try
            {
                userdecode = System.Net.WebUtility.UrlDecode(m_user);
                l_oSessionUser = new UMAPIUser();
                l_oSessionUser.Code = userdecode;
                l_oSessionUser.Workgroup = m_workgroup;
                l_oSessionUser.VerifyWebSessionConn(userdecode, m_workgroup, m_websession, "CS", "FCS Web");
            }
            catch (Exception ex)
            {
                if (Debug)
                {
                    Console.WriteLine("Session Error");
                    Console.WriteLine("HResult : " + ex.HResult.ToString());
                    Console.WriteLine("Message :" + ex.Message);
                    Console.WriteLine("Stack Trace :" + ex.StackTrace);
                }
                WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", ex.HResult.ToString());
                throw new ApplicationException("Forbidden access is denied");
            }

            try
            {
                //We need to reget the user because the env user is not complete
                UMAPIUsers User = new UMAPIUsers();
                User.CopyWorkgroupInfos(l_oSessionUser);
                User.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, userdecode);
                l_oSessionUser = (UMAPIUser)User[0];
                l_oSessionUser.CopyWorkgroupInfos(User);

                if (!l_oSessionUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REFRESHTOKEN_))
                {
                    throw new Exception(_PERMISSION_ERROR_MSG_);
                }

                if (!UserSession.ContainsKey(l_oSessionUser.Code))
                {
                    l_oRep.error.number = 10;
                    l_oRep.error.description = "Please reconnect.";
                    return l_oRep;
                }
                double _TimeSpandifTotalhours = (DateTime.Now - UserSession[l_oSessionUser.Code]).TotalHours;
                if (_TimeSpandifTotalhours > SessionDuration)
                {
                    l_oRep.error.number = 11;
                    l_oRep.error.description = "Please reconnect.";
                    return l_oRep;
                }

                l_oRep.newtoken = l_oSessionUser.RefreshToken(m_user, m_websession, m_workgroup);
            }
            catch (Exception ex)
            {
                l_oRep.error.number = 9;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("RefreshTokenWeb error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }

        // Authentication methods
        [SwaggerWcfTag("Auth")]
        public CheckUserRep CheckUser(CheckUserReq p_oDataReq)
        {
            if (Debug) { Console.WriteLine("CheckUser method has been called"); }
            CheckUserRep l_oRep = new CheckUserRep();
            l_oRep.error = new Erreur();
            string userdecode = "";

            UMAPIUser l_oSessionUser = null;

            //Verify Session
            try
            {
                userdecode = System.Net.WebUtility.UrlDecode(m_user);
                l_oSessionUser = new UMAPIUser();
                l_oSessionUser.Code = userdecode;
                l_oSessionUser.Workgroup = m_workgroup;
                l_oSessionUser.VerifyWebSessionConn(userdecode, m_workgroup, m_websession, "CS", "FCS Web");
                UMAPIUsers User = new UMAPIUsers();
                User.CopyWorkgroupInfos(l_oSessionUser);
                User.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, userdecode);
                l_oSessionUser = (UMAPIUser)User[0];
                l_oSessionUser.CopyWorkgroupInfos(User);
            }
            catch (Exception ex)
            {
                if (Debug)
                {
                    Console.WriteLine("Session Error");
                    Console.WriteLine("HResult : " + ex.HResult.ToString());
                    Console.WriteLine("Message :" + ex.Message);
                    Console.WriteLine("Stack Trace :" + ex.StackTrace);
                }
                WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", ex.HResult.ToString());
                throw new ApplicationException("Forbidden access is denied");
            }
            try
            {
                if (l_oSessionUser.SecurityLevel == UmapiEnums.UmapiSecurityLevelEnum.E_SecurityMaster)
                {
                    if (p_oDataReq.ctrlpwd)
                    {
                        string l_user = p_oDataReq.user;
                        if (p_oDataReq.user.IndexOf("@") != -1)
                        {
                            l_user = m_NTUserFromEmail(p_oDataReq.user);
                            if (String.IsNullOrWhiteSpace(l_user)) { l_user = p_oDataReq.user; }
                        }

                        if (!String.IsNullOrEmpty(p_oDataReq.password))
                        {
                            if (String.Compare(p_oDataReq.pwdcryptype, "B64") == 0)
                            {
                                byte[] b64password = System.Convert.FromBase64String(p_oDataReq.password);
                                string password = System.Text.Encoding.UTF8.GetString(b64password);
                                l_oSessionUser.LoginWeb(l_user.ToUpperInvariant(), password, true, "CS", "FCS Web");
                            }
                            else if (String.Compare(p_oDataReq.pwdcryptype, "RSA") == 0)
                            {
                                if (m_CertCryptPwd == null)
                                {
                                    l_oRep.error.number = 7;
                                    l_oRep.error.description = "CERTIFICATE NOT DEFINED";
                                    return l_oRep;
                                }
                                string b64cpdpassword = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(p_oDataReq.password));
                                byte[] cpdpassword = m_HexStringToByteArray(b64cpdpassword);
                                byte[] decryptedcpdpassword = ((RSACryptoServiceProvider)m_CertCryptPwd.PrivateKey).Decrypt(cpdpassword, false);
                                string password = System.Text.Encoding.UTF8.GetString(decryptedcpdpassword);
                                l_oSessionUser.LoginWeb(l_user.ToUpperInvariant(), password, true, "CS", "FCS Web");
                            }
                            else
                            {
                                l_oRep.error.number = 6;
                                l_oRep.error.description = "WRONG PASSWORD ENCRYPTING TYPE";
                                return l_oRep;
                            }
                        }
                        else
                        {
                            l_oRep.error.number = 5;
                            l_oRep.error.description = "WRONG PASSWORD";
                            return l_oRep;
                        }
                    }
                    else
                    {
                        l_oSessionUser.getUserXMLInfo(p_oDataReq.user);
                    }
                }
                else
                {
                    throw new Exception("You do not have enough permission.");
                }
            }
            catch (Exception ex)
            {
                l_oRep.error.number = ex.HResult;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("CheckUser error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }

        // Authentication methods
        [SwaggerWcfTag("Auth")]
        public LoginSrvcRep LoginSrvc(LoginSrvcReq p_oReq)
        {
            if (Debug) { Console.WriteLine("LoginSrvc method has been called"); }
            TestCSVersion(p_oReq.workgroup);
            LoginSrvcRep l_oRep = new LoginSrvcRep();
            l_oRep.error = new Erreur();
            Boolean l_bsrvcuserexist = false;

            try
            {
                if (Debug) { Console.WriteLine("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]"); }
                System.Diagnostics.Trace.TraceInformation("Retreave certificate : SerialNumber = [" + p_oReq.serialnumber + "]");

                X509Certificate2 l_oServiceCertificate = null;
                if (!String.IsNullOrWhiteSpace(p_oReq.serialnumber))
                {
                    l_oServiceCertificate = m_GetCert(p_oReq.serialnumber, "CurrentUser");
                    if (l_oServiceCertificate == null)
                    {
                        l_oServiceCertificate = m_GetCert(p_oReq.serialnumber, "LocalMachine");
                    }
                }
                else
                {
                    throw new Exception("Serialnumber was empty.");
                }

                if (l_oServiceCertificate == null) { throw new Exception("Cannot retreave certificate."); }

                RSACryptoServiceProvider rsa = (RSACryptoServiceProvider)l_oServiceCertificate.PublicKey.Key;

                if (p_oReq.hashalgo == "SHA256")
                {
                    SHA256Managed shaM = new SHA256Managed();
                    byte[] bytes = new ASCIIEncoding().GetBytes(p_oReq.servicename);
                    byte[] hash = shaM.ComputeHash(bytes);

                    if (!rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA256"), Convert.FromBase64String(p_oReq.signedservicename)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else if (p_oReq.hashalgo == "SHA1")
                {
                    SHA1Managed shaM = new SHA1Managed();
                    byte[] bytes = new UnicodeEncoding().GetBytes(p_oReq.servicename);
                    byte[] hash = shaM.ComputeHash(bytes);

                    if (!rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), Convert.FromBase64String(p_oReq.signedservicename)))
                    {
                        throw new Exception("invalid signing.");
                    }
                }
                else
                {
                    throw new Exception("Unknown hashing algorithm.");
                }
                //Same as CheckUser but with a service user
                UMAPIUser l_oSessionUser = new UMAPIUser();
                l_oSessionUser.Workgroup = p_oReq.workgroup;
                l_oSessionUser.Code = SrvcUser;

                //Load service user infos
                UMAPIUsers User = new UMAPIUsers();
                User.CopyWorkgroupInfos(l_oSessionUser);
                User.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, SrvcUser);
                if (User.Count == 0)
                {
                    throw new Exception("The service user [" + SrvcUser + "] do not exist. Could you please create the user or modify your SCAS config file.");
                }
                l_oSessionUser = (UMAPIUser)User[0];
                l_oSessionUser.CopyWorkgroupInfos(User);

                if (l_oSessionUser.SecurityLevel != UmapiEnums.UmapiSecurityLevelEnum.E_SecurityMaster)
                {
                    throw new Exception("You do not have enough permission.");
                }

                try
                {
                    l_oSessionUser.getUserXMLInfo("SRVC_" + p_oReq.servicename);
                    l_bsrvcuserexist = true;
                }
                catch (Exception)
                {
                }
                //User do not exists, create user and profile
                if (!l_bsrvcuserexist)
                {
                    //Create service user
                    UMAPIUsers AllUsers = new UMAPIUsers();
                    AllUsers.CopyWorkgroupInfos(l_oSessionUser);

                    UMAPIUser NewUser = new UMAPIUser();
                    AllUsers.OpenSingleUser(l_oSessionUser.Database, l_oSessionUser, SrvcUser);

                    NewUser.CopyWorkgroupInfos(l_oSessionUser);
                    NewUser.User = l_oSessionUser;
                    NewUser.Code = "SRVC_" + p_oReq.servicename;
                    NewUser.SecurityLevel = UmapiEnums.UmapiSecurityLevelEnum.E_SecurityMaster;
                    NewUser.AuthenticationType = UmapiEnums.UmapiUserAuthenticationType.E_UserAuthenticationInternal;
                    NewUser.Virtual = true;
                    NewUser.Description = "";
                    NewUser.Active = "1";
                    NewUser.EMail = "";
                    NewUser.m_Password = new CPassword("<service-password-prefix>" + p_oReq.servicename, true);

                    AllUsers.Add(NewUser);
                    UMAPIProfiles Profiles = new UMAPIProfiles();
                    Profiles.CopyWorkgroupInfos(l_oSessionUser);
                    Profiles.Open(l_oSessionUser.Database, l_oSessionUser);
                    UMAPIProfiles LogUserProfs = (UMAPIProfiles)l_oSessionUser.Profiles;
                    int MaxUserProfileNb = LogUserProfs.Count;
                    int MaxTargetUserNb = Profiles.Count;
                    for (int i = 0; i < MaxTargetUserNb; i++)
                    {
                        UMAPIProfile NewProf = (UMAPIProfile)Profiles[i];
                        for (int j = 0; j < MaxUserProfileNb; j++)
                        {
                            if (((UMAPIProfile)LogUserProfs[j]).Code == NewProf.Code)
                            {
                                NewProf.CopyWorkgroupInfos(l_oSessionUser);
                                UMAPIUsers ProfileUsers = (UMAPIUsers)NewProf.Users;
                                ProfileUsers.CopyWorkgroupInfos(l_oSessionUser);
                                ProfileUsers.Add(NewUser);
                            }
                        }
                    }
                }
                //We must reconnect to the webservice to retreave information
                UMAPIUser usercon = new UMAPIUser();
                usercon.Workgroup = p_oReq.workgroup;
                usercon.LoginWeb("SRVC_" + p_oReq.servicename, "<service-password-prefix>" + p_oReq.servicename, true, "CS", "FCS Web");
                l_oRep.cryptednewtoken = Convert.ToBase64String(rsa.Encrypt(Encoding.UTF8.GetBytes(usercon.m_WebSession), false));
            }
            catch (Exception ex)
            {
                l_oRep.error.number = 8;
                l_oRep.error.description = ex.Message;
                if (Debug) { Console.WriteLine("LoginSrvc error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]"); }
            }

            return l_oRep;
        }
        #endregion
    }
}

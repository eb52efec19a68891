using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.DirectoryServices;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;

using UMAPILib;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;

namespace Sage.SCPSServer
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [ValidateDataAnnotationsBehavior]
    [SwaggerWcf("/Rights")]
    public partial class Rights
    {
        public static bool Debug = false;

        private UMAPIUser m_oLoggedUser = null;
        private string m_strWebUser = "";
        private string m_strWebWorkgroup = "";
        private string m_strWebsession = "";
        private CultureInfo m_oAuditLang = CultureInfo.CurrentCulture;

        #region Cache
        public static class CacheInfos
        {
            // workgroup -> users of the workgroup kept by a service; the profile / site synchronisation
            // drops a workgroup's entry when it deletes users (nothing keeps users in it yet)
            public static Hashtable hashUsers = Hashtable.Synchronized(new Hashtable());
        }
        #endregion

        #region Constructor
        public Rights()
        {
            if (String.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0)
            {
                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");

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
                    m_strWebUser = WebUtility.UrlDecode(m_strWebUser);

                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;

                    p_oUsers = new UMAPIUsers();
                    p_oUsers.CopyWorkgroupInfos(m_oLoggedUser);
                    p_oUsers.OpenSingleUser(m_oLoggedUser.Database, m_oLoggedUser, m_strWebUser);

                    m_oLoggedUser = (UMAPIUser)p_oUsers[0];
                    m_oLoggedUser.CopyWorkgroupInfos(p_oUsers);
                    m_oAuditLang = m_oLoggedUser.GetAuditLanguageCulture();

                    m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");
                }
                catch (Exception e)
                {
                    if (Debug)
                    {
                        Console.WriteLine("Session Error");
                        Console.WriteLine("HResult : " + e.HResult.ToString());
                        Console.WriteLine("Message :" + e.Message);
                    }
                    WebOperationContext.Current.OutgoingResponse.StatusCode = HttpStatusCode.Forbidden;
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", e.HResult.ToString());
                    throw new ApplicationException("Forbidden access is denied");
                }
            }
        }
        #endregion

        #region CheckObjectsLDAP
        /// <summary>
        /// Binds to the directory with the chosen credentials, counts the users and the groups
        /// under the base DN and tells whether a group holds members in the member attribute.
        /// </summary>
        [SwaggerWcfTag("Rights - LDAP")]
        public RetourParamsCheckObjectsLDAP CheckObjectsLDAP(DataParamsCheckObjectsLDAP p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("CheckObjectsLDAP method has been called");
            }
            RetourParamsCheckObjectsLDAP l_oRep = new RetourParamsCheckObjectsLDAP();
            l_oRep.error = new Erreur();

            try
            {
                string l_strPath = "LDAP://" + p_oDataReq.sLDAPServerHost + ":" + p_oDataReq.iLDAPServerPort.ToString() + "/" + p_oDataReq.sLDAPServerBaseDN;
                DirectoryEntry l_oEntry;
                switch (p_oDataReq.iLDAPServerCredentialsType)
                {
                    case 1:     // anonymous
                        l_oEntry = new DirectoryEntry(l_strPath, null, null, AuthenticationTypes.Anonymous);
                        break;
                    case 2:     // current nt user
                        l_oEntry = new DirectoryEntry(l_strPath, null, null, AuthenticationTypes.Secure);
                        break;
                    default:    // custom value
                        l_oEntry = new DirectoryEntry(l_strPath, p_oDataReq.sLDAPServerUser, p_oDataReq.sLDAPServerPassword, AuthenticationTypes.None);
                        break;
                }

                using (l_oEntry)
                {
                    using (DirectorySearcher l_oUsers = new DirectorySearcher(l_oEntry, "(objectClass=" + p_oDataReq.sLDAPServerUserObjectClass + ")", new string[] { p_oDataReq.sLDAPServerUserIDName }, SearchScope.Subtree))
                    {
                        l_oRep.iNbUsers = l_oUsers.FindAll().Count;
                    }

                    using (DirectorySearcher l_oGroups = new DirectorySearcher(l_oEntry, "(objectClass=" + p_oDataReq.sLDAPServerGroupObjectClass + ")", new string[] { p_oDataReq.sLDAPServerGroupMemberAttribute }, SearchScope.Subtree))
                    {
                        foreach (SearchResult l_oGroup in l_oGroups.FindAll())
                        {
                            l_oRep.iNbGroups++;
                            if (l_oGroup.Properties.Contains(p_oDataReq.sLDAPServerGroupMemberAttribute) && l_oGroup.Properties[p_oDataReq.sLDAPServerGroupMemberAttribute].Count > 0)
                            {
                                l_oRep.bGroupMemberOk = true;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("CheckObjectsLDAP error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return l_oRep;
        }
        #endregion

        #region UserList
        [SwaggerWcfTag("Rights - Users")]
        public UserListRep UserList(UserListReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("UserList method has been called");
            }
            UserListRep l_oRep = new UserListRep();
            l_oRep.error = new Erreur();

            try
            {
                List<User> l_lstUsers = new List<User>();

                UMAPIUsers l_oUsers = new UMAPIUsers();
                l_oUsers.CopyWorkgroupInfos(m_oLoggedUser);
                l_oUsers.Open(m_oLoggedUser.Database, m_oLoggedUser);
                for (int i = 0; i < l_oUsers.Count; i++)
                {
                    UMAPIUser l_oUser = (UMAPIUser)l_oUsers[i];
                    User l_oItem = new User();
                    l_oItem.code = l_oUser.Code;
                    l_oItem.description = l_oUser.Description;
                    l_oItem.email = l_oUser.EMail;
                    l_oItem.active = l_oUser.Active;
                    l_oItem.isvirtual = l_oUser.Virtual;
                    l_oItem.securitylevel = (int)l_oUser.SecurityLevel;
                    l_oItem.authenticationtype = (int)l_oUser.AuthenticationType;
                    l_lstUsers.Add(l_oItem);
                }

                Dictionary<string, List<string>> l_dicProfiles = p_oDataReq != null && p_oDataReq.bGetProfileList ? m_Memberships(false) : null;
                Dictionary<string, List<string>> l_dicSites = p_oDataReq != null && p_oDataReq.bGetSiteList ? m_Memberships(true) : null;

                foreach (User l_oItem in l_lstUsers)
                {
                    List<string> l_lstCodes;
                    if (l_dicProfiles != null)
                    {
                        l_oItem.profiles = l_dicProfiles.TryGetValue(l_oItem.code, out l_lstCodes) ? l_lstCodes : new List<string>();
                    }
                    if (l_dicSites != null)
                    {
                        l_oItem.sites = l_dicSites.TryGetValue(l_oItem.code, out l_lstCodes) ? l_lstCodes : new List<string>();
                    }
                }
                l_oRep.users = l_lstUsers;
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("UserList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return l_oRep;
        }

        // user code -> codes of his profiles (or sites)
        private Dictionary<string, List<string>> m_Memberships(bool p_bSites)
        {
            Dictionary<string, List<string>> l_dicResult = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);

            if (p_bSites)
            {
                UMAPISites l_oSites = new UMAPISites();
                l_oSites.CopyWorkgroupInfos(m_oLoggedUser);
                l_oSites.Open(m_oLoggedUser.Database, m_oLoggedUser);
                for (int i = 0; i < l_oSites.Count; i++)
                {
                    UMAPISite l_oSite = (UMAPISite)l_oSites[i];
                    l_oSite.CopyWorkgroupInfos(m_oLoggedUser);
                    m_AddMembers(l_dicResult, l_oSite.Code, (UMAPIUsers)l_oSite.Users);
                }
            }
            else
            {
                UMAPIProfiles l_oProfiles = new UMAPIProfiles();
                l_oProfiles.CopyWorkgroupInfos(m_oLoggedUser);
                l_oProfiles.Open(m_oLoggedUser.Database, m_oLoggedUser);
                for (int i = 0; i < l_oProfiles.Count; i++)
                {
                    UMAPIProfile l_oProfile = (UMAPIProfile)l_oProfiles[i];
                    l_oProfile.CopyWorkgroupInfos(m_oLoggedUser);
                    m_AddMembers(l_dicResult, l_oProfile.Code, (UMAPIUsers)l_oProfile.Users);
                }
            }

            return l_dicResult;
        }

        private void m_AddMembers(Dictionary<string, List<string>> p_dicResult, string p_strCode, UMAPIUsers p_oMembers)
        {
            p_oMembers.CopyWorkgroupInfos(m_oLoggedUser);
            for (int j = 0; j < p_oMembers.Count; j++)
            {
                string l_strUser = ((UMAPIUser)p_oMembers[j]).Code;
                List<string> l_lstCodes;
                if (!p_dicResult.TryGetValue(l_strUser, out l_lstCodes))
                {
                    l_lstCodes = new List<string>();
                    p_dicResult.Add(l_strUser, l_lstCodes);
                }
                l_lstCodes.Add(p_strCode);
            }
        }
        #endregion

        #region ProfileList
        [SwaggerWcfTag("Rights - Users")]
        public ProfileListRep ProfileList()
        {
            if (Debug)
            {
                Console.WriteLine("ProfileList method has been called");
            }
            ProfileListRep l_oRep = new ProfileListRep();
            l_oRep.error = new Erreur();
            l_oRep.profiles = new List<Profile>();

            try
            {
                UMAPIProfiles l_oProfiles = new UMAPIProfiles();
                l_oProfiles.CopyWorkgroupInfos(m_oLoggedUser);
                l_oProfiles.Open(m_oLoggedUser.Database, m_oLoggedUser);
                for (int i = 0; i < l_oProfiles.Count; i++)
                {
                    UMAPIProfile l_oProfile = (UMAPIProfile)l_oProfiles[i];
                    Profile l_oItem = new Profile();
                    l_oItem.code = l_oProfile.Code;
                    l_oItem.profiletype = (int)l_oProfile.ProfileType;
                    l_oItem.federationtenant = l_oProfile.FederationTenant;
                    l_oItem.federationsyncprofile = l_oProfile.FederationSyncProfile;
                    l_oRep.profiles.Add(l_oItem);
                }
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("ProfileList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return l_oRep;
        }
        #endregion

        #region FunctionRights
        /// <summary>
        /// Tells, for each function number asked, whether the signed-in user may use it.
        /// </summary>
        [SwaggerWcfTag("Rights - Users")]
        public FunctionRightsRep FunctionRights(FunctionRightsReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("FunctionRights method has been called");
            }
            FunctionRightsRep l_oRep = new FunctionRightsRep();
            l_oRep.error = new Erreur();
            l_oRep.functions = new List<FunctionRight>();

            try
            {
                foreach (string l_strFunction in p_oDataReq.functions)
                {
                    FunctionRight l_oItem = new FunctionRight();
                    l_oItem.function = int.Parse(l_strFunction, CultureInfo.InvariantCulture);
                    l_oItem.allowed = m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)l_oItem.function);
                    l_oRep.functions.Add(l_oItem);
                }
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("FunctionRights error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return l_oRep;
        }
        #endregion

        #region PwdInfos
        /// <summary>
        /// The security policy of the signed-in user's workgroup.
        /// </summary>
        [SwaggerWcfTag("Rights - Users")]
        public PwdInfosRep PwdInfos()
        {
            if (Debug)
            {
                Console.WriteLine("PwdInfos method has been called");
            }
            PwdInfosRep l_oRep = new PwdInfosRep();
            l_oRep.error = new Erreur();

            try
            {
                PasswordPolicyWeb l_oPolicy = new PasswordPolicyWeb(m_oLoggedUser);
                l_oRep.foureyesconception = l_oPolicy.FourEyesConception;
                l_oRep.foureyescorrespondances = l_oPolicy.FourEyesCorrespondances;
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("PwdInfos error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }

            return l_oRep;
        }
        #endregion

        #region Data
        public class Erreur
        {
            public int number = 0;
            public string description = "";
        }

        /* Check an element value is in a list: the check of Transco, under the name Rights.cs uses */
        public class EnsureElementInListAttribute : Transco.EnsureElementInListAttribute
        {
            public EnsureElementInListAttribute(string[] list, bool bRequired = true) : base(list, bRequired)
            {
            }
        }

        public partial class DataParamsCheckObjectsLDAP
        {
            [SwaggerWcfPropertyAttribute(Example = "ldap.example.com", Required = true, Description = "Directory server host")]
            [DataMember]
            [Required]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerHost { get; set; }

            [SwaggerWcfPropertyAttribute(Example = "cn=admin,dc=maxcrc,dc=com", Required = false, Description = "User for the custom login credentials (3)")]
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerUser { get; set; }

            [SwaggerWcfPropertyAttribute(Example = "secret", Required = false, Description = "Password for the custom login credentials (3)")]
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string sLDAPServerPassword { get; set; }
        }

        public class User
        {
            public string code = null;
            public string description = null;
            public string email = null;
            public string active = null;
            public bool isvirtual = false;
            public int securitylevel = 0;
            public int authenticationtype = 0;
            public List<string> profiles = null;
            public List<string> sites = null;
        }

        public class UserListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Also give each user's profiles")]
            public bool bGetProfileList { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Also give each user's sites")]
            public bool bGetSiteList { get; set; }
        }

        public class UserListRep
        {
            public Erreur error = null;
            public List<User> users = null;
        }

        public class Profile
        {
            public string code = null;
            public int profiletype = 0;
            public string federationtenant = null;
            public string federationsyncprofile = null;
        }

        public class ProfileListRep
        {
            public Erreur error = null;
            public List<Profile> profiles = null;
        }

        public class FunctionRightsReq
        {
            [DataMember]
            [Required]
            [SwaggerWcfProperty(Example = new[] { "601" }, Required = true, Description = "Function numbers")]
            public List<string> functions { get; set; }
        }

        public class FunctionRight
        {
            public int function = 0;
            public bool allowed = false;
        }

        public class FunctionRightsRep
        {
            public Erreur error = null;
            public List<FunctionRight> functions = null;
        }

        public class PwdInfosRep
        {
            public Erreur error = null;
            public bool foureyesconception = false;
            public bool foureyescorrespondances = false;
        }
        #endregion
    }
}

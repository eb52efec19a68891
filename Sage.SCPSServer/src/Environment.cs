using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.Odbc;
using System.Globalization;
using System.Net;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;

using remoteclient;
using UMAPILib;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;

namespace Sage.SCPSServer
{
    #region Environment Service
    /// <summary>
    /// Environment of the signed-in user: the workgroups of the data links and the licences
    /// stored in UM_LICENCE (kept as given, shown back as stored).
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [ValidateDataAnnotationsBehavior]
    [SwaggerWcf("/Environment")]
    public class Environment : IEnvironment
    {
        public static bool Debug = false;

        private UMAPIUser m_oLoggedUser = null;
        private string m_strWebUser = "";
        private string m_strWebWorkgroup = "";
        private string m_strWebsession = "";
        private CultureInfo m_oAuditLang = CultureInfo.CurrentCulture;

        public Environment()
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

        #region WorkgroupList
        [SwaggerWcfTag("Environment")]
        public WorkgroupListRep WorkgroupList()
        {
            if (Debug)
            {
                Console.WriteLine("WorkgroupList method has been called");
            }
            WorkgroupListRep l_oRep = new WorkgroupListRep();
            l_oRep.error = new Erreur();
            l_oRep.workgroups = new List<string>();

            try
            {
                IXDLOCOM l_oRemoteXDLO = new CDComXDLO().GetRemoteXDLO();
                IDataLinksGroups l_oGroups = l_oRemoteXDLO.GetDLGroups();
                for (int l_iCpt = 1; l_iCpt <= l_oGroups.Count; l_iCpt++)
                {
                    l_oRep.workgroups.Add(l_oGroups[l_iCpt].Name);
                }
                l_oRemoteXDLO.CloseSession();
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("WorkgroupList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            return l_oRep;
        }
        #endregion

        #region Licenses
        [SwaggerWcfTag("Environment")]
        public LicenseListRep LicenseList()
        {
            if (Debug)
            {
                Console.WriteLine("LicenseList method has been called");
            }
            LicenseListRep l_oRep = new LicenseListRep();
            l_oRep.error = new Erreur();

            try
            {
                l_oRep.licenses = m_ReadLicenses(null);
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("LicenseList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            return l_oRep;
        }

        [SwaggerWcfTag("Environment")]
        public LicenseDetailsRep LicenseDetails(LicenseDetailsReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("LicenseDetails method has been called");
            }
            LicenseDetailsRep l_oRep = new LicenseDetailsRep();
            l_oRep.error = new Erreur();

            try
            {
                List<License> l_lstLicenses = m_ReadLicenses(p_oDataReq.product);
                if (l_lstLicenses.Count == 0)
                {
                    l_oRep.error.number = 1;
                    l_oRep.error.description = "NO LICENSE FOR PRODUCT " + p_oDataReq.product;
                }
                else
                {
                    l_oRep.license = l_lstLicenses[0];
                }
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("LicenseDetails error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            return l_oRep;
        }

        /// <summary>
        /// Stores the licence of a product as given (replaces the product's former one).
        /// </summary>
        [SwaggerWcfTag("Environment")]
        public LicenseCreateRep LicenseCreate(LicenseCreateReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("LicenseCreate method has been called");
            }
            LicenseCreateRep l_oRep = new LicenseCreateRep();
            l_oRep.error = new Erreur();

            try
            {
                using (OdbcConnection l_oConn = new OdbcConnection(m_oLoggedUser.ActiveConnection))
                {
                    l_oConn.Open();
                    using (OdbcTransaction l_oTrans = l_oConn.BeginTransaction())
                    {
                        using (OdbcCommand l_oCmd = new OdbcCommand("DELETE FROM UM_LICENCE WHERE PRODUCT = ?", l_oConn, l_oTrans))
                        {
                            l_oCmd.Parameters.AddWithValue("p1", p_oDataReq.product);
                            l_oCmd.ExecuteNonQuery();
                        }
                        using (OdbcCommand l_oCmd = new OdbcCommand("INSERT INTO UM_LICENCE (PRODUCT, CLIENT, LICENCE) VALUES (?, ?, ?)", l_oConn, l_oTrans))
                        {
                            l_oCmd.Parameters.AddWithValue("p1", p_oDataReq.product);
                            l_oCmd.Parameters.AddWithValue("p2", p_oDataReq.client);
                            l_oCmd.Parameters.AddWithValue("p3", p_oDataReq.licence);
                            l_oCmd.ExecuteNonQuery();
                        }
                        l_oTrans.Commit();
                    }
                }

                l_oRep.license = m_ReadLicenses(p_oDataReq.product)[0];
            }
            catch (Exception e)
            {
                l_oRep.error.number = e.HResult;
                l_oRep.error.description = e.Message;
                if (Debug)
                {
                    Console.WriteLine("LicenseCreate error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                }
            }
            return l_oRep;
        }

        // the licences of the workgroup's database, of one product when given
        private List<License> m_ReadLicenses(string p_strProduct)
        {
            List<License> l_lstLicenses = new List<License>();

            using (OdbcConnection l_oConn = new OdbcConnection(m_oLoggedUser.ActiveConnection))
            {
                l_oConn.Open();
                using (OdbcCommand l_oCmd = new OdbcCommand("SELECT PRODUCT, CLIENT, LICENCE FROM UM_LICENCE" + (p_strProduct == null ? "" : " WHERE PRODUCT = ?") + " ORDER BY PRODUCT", l_oConn))
                {
                    if (p_strProduct != null)
                    {
                        l_oCmd.Parameters.AddWithValue("p1", p_strProduct);
                    }
                    using (OdbcDataReader l_oReader = l_oCmd.ExecuteReader())
                    {
                        while (l_oReader.Read())
                        {
                            License l_oLicense = new License();
                            l_oLicense.product = l_oReader.IsDBNull(0) ? "" : l_oReader.GetString(0).Trim();
                            l_oLicense.client = l_oReader.IsDBNull(1) ? "" : l_oReader.GetString(1).Trim();
                            l_oLicense.licence = l_oReader.IsDBNull(2) ? "" : l_oReader.GetString(2).Trim();
                            l_lstLicenses.Add(l_oLicense);
                        }
                    }
                }
            }

            return l_lstLicenses;
        }
        #endregion

        #region Data
        public class Erreur
        {
            public int number = 0;
            public string description = "";
        }

        public class WorkgroupListRep
        {
            public Erreur error = null;
            public List<string> workgroups = null;
        }

        public class License
        {
            public string product = null;
            public string client = null;
            public string licence = null;
        }

        public class LicenseListRep
        {
            public Erreur error = null;
            public List<License> licenses = null;
        }

        public class LicenseDetailsReq
        {
            [DataMember]
            [Required]
            [StringLength(20, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXSS", Required = true, Description = "Product code")]
            public string product { get; set; }
        }

        public class LicenseDetailsRep
        {
            public Erreur error = null;
            public License license = null;
        }

        public class LicenseCreateReq
        {
            [DataMember]
            [Required]
            [StringLength(20, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXSS", Required = true, Description = "Product code")]
            public string product { get; set; }

            [DataMember]
            [Required]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "CLIENT NAME", Required = true, Description = "Client name")]
            public string client { get; set; }

            [DataMember]
            [Required]
            [StringLength(2000, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ABCD-EFGH", Required = true, Description = "Licence key, stored as given")]
            public string licence { get; set; }
        }

        public class LicenseCreateRep
        {
            public Erreur error = null;
            public License license = null;
        }
        #endregion
    }
    #endregion
}

/*
 * Serves per-call WCF requests for a bank widget and its AfterBank service operations. For calls
 * other than OPTIONS and GET, the constructor authenticates the caller from three request headers.
 * Every constructor then fills, once per process, static caches: the install path, a per-workgroup
 * table of model and init catalog chosen from the workgroup's data links, and an XPath navigator
 * over a widget XML file. ApiBkCopyrightsGet reads the cached model and the XML. The AfterBank
 * methods check one permission right, build an AFTERBANK object on the logged user's active
 * connection and delegate to it. Each method catches exceptions and copies them into the Erreur of
 * its response, so callers must inspect error.number.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Net;
using System.Diagnostics;
using UMAPILib;
using Microsoft.SqlServer.Server;
using System.Text.RegularExpressions;
using System.Xml.Schema;
using System.Xml.XPath;
using CYVOVO;
using DevTrends.WCFDataAnnotations;
using Microsoft.Win32;
using SwaggerWcf.Attributes;
using System.ComponentModel.DataAnnotations;
using DTSCOMMONPAY;

namespace TorsaTo
{
    /// <summary>
    /// This class implements the interface IAPIBANK defined in the WCF service - CYVOVO
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall)]
    [ValidateDataAnnotationsBehavior]
    [SwaggerWcf("/CYVOVO")]
    public class APIBANK : IAPIBANK
    {
        // Debug mode
        public static bool Debug = false;
        // Default widget and model
        public static string DefaultWidgetModel = "";
        /// <summary>
        /// Private variable
        /// </summary>
        /// <param> None </param>
        /// <returns> None </returns>
        private static string m_strInstallPath = null;
        /// <summary>
        /// Text placed in error.description when a caller lacks the AfterBank right.
        /// </summary>
        private static string _PERMISSION_ERROR_MSG_ = "Permission error";
        /// <summary>
        /// Cast to the UMAPI function enum for every AfterBank permission check, and also returned
        /// as error.number when the check refuses the caller.
        /// </summary>
        private static Int32 _RIGHT_AFTERBANK_ = 6701;
        /// <summary>
        /// Parsed once by the first constructor that finds it null, then shared by all later
        /// instances; ApiBkCopyrightsGet runs its XPath queries against it.
        /// </summary>
        private static XPathNavigator m_objNavXmlWidget = null;

        // <WidgetInfo> maintains information for each widget, indexed by the tenant
        // <string>      - widget name
        // <WidgetInfos> - includes product profile, init catalog
        // <tenant>      - Work Group

        // 2019-02-05 <WidgetInfo> is now dictionary with : key, workgroup name & value, widget infos (model & catalog)
        // https://docs.microsoft.com/fr-fr/dotnet/api/system.collections.generic.dictionary-2
        private static Dictionary<string, WidgetInfo> m_dicWidgetInfo = new Dictionary<string, WidgetInfo>();
        // Supported widgets list
        private static string[] m_arrListWidget = { "APIBKAFTERBANK" };

        /// <summary>
        /// One entry of the DefaultWidgetModel JSON; an entry is used only when its tenant equals
        /// the caller's workgroup.
        /// </summary>
        private class defaultwidgetmodel
        {
            /// <summary>
            /// Compared with ==, which is ordinal and case-sensitive, against the SageWkGrp header
            /// value.
            /// </summary>
            public string tenant { get; set; }
            /// <summary>
            /// Copied into the cached model (Profile) when its tenant matches.
            /// </summary>
            public string model { get; set; }
            /// <summary>
            /// Copied into the cached InitCatalog when its tenant matches.
            /// </summary>
            public string initcatalog { get; set; }
        }

        /// <summary>
        /// Root object that JavaScriptSerializer fills from DefaultWidgetModel; the property name
        /// must match the JSON key for the list to be populated.
        /// </summary>
        private class WidgetDefaultModelList
        {
            /// <summary>
            /// Find is called on this list without a null check, so the JSON is expected to contain
            /// this key.
            /// </summary>
            public List<defaultwidgetmodel> defaultwidgetmodel { get; set; }
        }

        /// <summary>
        /// 2019-02-04
        /// Internal Class
        /// </summary>
        private class WidgetInfos
        {
            // Widget name
            public string Profile { get; set; }
            // Init catalog
            public string InitCatalog { get; set; }
        }

        /// <summary>
        /// 2019-02-04
        /// Internal Class
        /// </summary>
        private class WidgetInfo
        {
            // DicoWidgetInfos & TransportWorkgroup
            // http://zetcode.com/csharp/dictionary/
            public Dictionary<string, WidgetInfos> DicoWidgetInfos { get; set; }
            /// <summary>
            /// Filled from the registry value Workgroup, and left as an empty string when that key
            /// or value is absent.
            /// </summary>
            public string TransportWorkgroup { get; set; } = "";
        }

        //pour gérer l'authentification par webservices :
        private UMAPIUser m_oLoggedUser = null;
        /// <summary>
        /// Replaced by its URL-decoded form before it becomes the user code.
        /// </summary>
        private string m_strWebUser = "";
        /// <summary>
        /// Key into m_dicWidgetInfo for every lookup made during this call.
        /// </summary>
        private string m_strWebWorkgroup = "";
        /// <summary>
        /// Session token handed to VerifyWebSessionConn with the user and workgroup.
        /// </summary>
        private string m_strWebsession = "";

        /// <summary>
        /// Constructor : Instantiate an APIBK object
        /// </summary>
        /// <param> None </param>
        /// <returns> None </returns>
        public APIBANK()
        {
            // OPTION Call, we do nothing ! 
            // GET Call, we do nothing ! Not used for authentification, its a WebInfoConnection 
            if ((string.Compare(WebOperationContext.Current.IncomingRequest.Method, "OPTIONS", true) != 0) &&
                (string.Compare(WebOperationContext.Current.IncomingRequest.Method, "GET", true) != 0))
            {
                // User
                m_strWebUser = WebOperationContext.Current.IncomingRequest.Headers.Get("SageUser");
                // Workgroup 
                m_strWebWorkgroup = WebOperationContext.Current.IncomingRequest.Headers.Get("SageWkGrp");
                // Session number
                m_strWebsession = WebOperationContext.Current.IncomingRequest.Headers.Get("SageAuth");

                // Check if HTTP header does not contain the values 
                if (m_strWebUser == null || m_strWebWorkgroup == null || m_strWebsession == null)
                {
                    //le header des appels n'est pas bon, pas la peine de retenter
                    if (Debug)
                    {
                        // Written only when the static Debug flag is on; the client gets no detail
                        // beyond the status.
                        Console.WriteLine("Http header is wrong.");
                    }
                    // Status is set before throwing, so the client receives 403. A missing header
                    // stops the request here instead of failing later in an endpoint.
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    // Throwing from the constructor means no endpoint method runs for this call.
                    throw (new ApplicationException("Forbidden access is denied"));
                }

                // Any failure while building or verifying the user falls into the single catch
                // below and becomes a 403.
                try
                {
                    // Decoding turns, for example, "j%20doe" into "j doe". The workgroup and
                    // session headers are used exactly as received.
                    m_strWebUser = System.Net.WebUtility.UrlDecode(m_strWebUser);
                    m_oLoggedUser = new UMAPIUser();
                    m_oLoggedUser.Code = m_strWebUser;
                    m_oLoggedUser.Workgroup = m_strWebWorkgroup;
                    // Verifies that the session belongs to this user and workgroup; "CS" and "FCS
                    // Web" are passed as given. The same UMAPIUser is later used for permission
                    // checks and for ActiveConnection.
                    m_oLoggedUser.VerifyWebSessionConn(m_strWebUser, m_strWebWorkgroup, m_strWebsession, "CS", "FCS Web");
                }
                catch (Exception err)
                {
                    // Exception details are printed only in Debug mode; the response body carries
                    // just the generic message.
                    if (Debug)
                    {
                        Console.WriteLine("Session Error");
                        Console.WriteLine("HResult : " + err.HResult);
                        Console.WriteLine("Message :" + err.Message);
                        Console.WriteLine("Stack Trace :" + err.StackTrace);
                    }
                    WebOperationContext.Current.OutgoingResponse.StatusCode = System.Net.HttpStatusCode.Forbidden;
                    // Exposes the failure's HResult in a response header, so a client can tell
                    // causes apart while the status stays 403.
                    WebOperationContext.Current.OutgoingResponse.Headers.Add("HResult", err.HResult.ToString());
                    throw (new ApplicationException("Forbidden access is denied"));
                }
            }

            // The install path is shared by all instances and is read from the registry only while
            // still null.
            if (m_strInstallPath == null)
            {
                string strInstallPath = "";


                //recherche dans la registry de la valeur : INSTALLPATH sous HKEY_LOCAL_MACHINE/Software/XRT/Common
                RegistryKey oRegJobKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
                if (oRegJobKey != null)
                {
                    // The cast yields null when the INSTALLPATH value is absent.
                    strInstallPath = (string)oRegJobKey.GetValue("INSTALLPATH");
                    oRegJobKey.Close();
                }



                // Adds a trailing backslash when it is missing: "C:\App" becomes "C:\App\", while
                // "C:\App\" is left unchanged.
                if (string.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), "\\") != 0)
                {
                    strInstallPath += "\\";
                }
                m_strInstallPath = strInstallPath;
            }

            // The lock plus the check inside it ensure concurrent first calls from one workgroup
            // build its entry once, so the Add below never meets a duplicate key.
            lock (m_dicWidgetInfo)
            if (!m_dicWidgetInfo.ContainsKey(m_strWebWorkgroup))
            {
                // An empty catalog and the SELFWORKING model are kept when no rule below picks
                // others. ApiBkCopyrightsGet then skips the XML, and AfterBankSrvcList sends the
                // product "ALL".
                string strDataBaseName = "";
                string strModel = "SELFWORKING";

                //
                // Init DTS Context
                remoteclient.CDComXDLO objXDLO = new remoteclient.CDComXDLO();
                // Opens a DTS context whose session is closed at the end of this block, after the
                // cache entry is added.
                remoteclient.IXDLOCOM DTSContext = objXDLO.GetRemoteXDLO();
                // Data links of the group named like the caller's workgroup; their count selects
                // the rule used below.
                remoteclient.IDataLinks dataLinks = DTSContext.GetDLGroups().Find(m_strWebWorkgroup).GetDataLinks();

                // With exactly one link or more than two, the model and catalog come from
                // DefaultWidgetModel when it is set and lists this tenant. Exactly two links use
                // the profile search below. Zero links keep the defaults.
                if (dataLinks.Count > 2 || dataLinks.Count == 1)
                {
                    //
                    // Create (Default) model and Init catalog from default-widget-model.json
                    // See BACK/repositories/DTS/Connections/default-widget-model.json
                    //
                    if (!String.IsNullOrWhiteSpace(DefaultWidgetModel))
                    {
                        System.Web.Script.Serialization.JavaScriptSerializer serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
                        // Find returns the first entry whose tenant matches, or null, in which
                        // case the defaults stay.
                        defaultwidgetmodel defaultwidgetmodel = serializer.Deserialize<WidgetDefaultModelList>(DefaultWidgetModel).defaultwidgetmodel.Find(s => s.tenant == m_strWebWorkgroup);
                        if (defaultwidgetmodel != null)
                        {
                            strDataBaseName = defaultwidgetmodel.initcatalog;
                            strModel = defaultwidgetmodel.model;
                        }
                    }
                }

                // A workgroup with exactly two data links gets its model from the first known
                // profile link that has a GUID.
                if (dataLinks.Count == 2)
                {
                    //gestion multi dossier & multi base       
                    //dans ce cas il faut chercher le dossier et la base a utiliser      
                    Dictionary<string, string> aProfile = new Dictionary<string, string>();
                    // Maps a data-link name to the model name stored as Profile for each widget.
                    aProfile.Add("P5", "SXBE");
                    aProfile.Add("NEXT", "SXA");
                    aProfile.Add("BCP", "FRPCOM");
                    aProfile.Add("PDS", "FRPSIGN");
                    aProfile.Add("U2", "FRPTREASURY");
                    aProfile.Add("NFS", "NFS");
                    aProfile.Add("DWH", "DWH");

                    // Array order sets priority: the loop breaks at the first match. For example,
                    // if both BCP and U2 links exist with non-empty GUIDs, the model becomes
                    // FRPCOM.
                    string[] profiles = { "P5", "NEXT", "BCP", "PDS", "U2", "NFS", "DWH" };
                    for (int i = 0; i <= profiles.Length - 1; i++)
                    {
                        remoteclient.IDataLink oDLProd = dataLinks.Find(profiles[i]);
                        if (oDLProd != null)
                        {
                            // A link found by name but with an empty Guid is skipped, and the
                            // search moves to the next profile.
                            if (oDLProd.Guid != "")
                            {
                                // A provider containing "ORA" in any case gets a double-quoted
                                // catalog (MYDB becomes "MYDB"). Any other provider gets a
                                // bracketed catalog with .dbo (MY-DB becomes [MY-DB].dbo).
                                if (oDLProd.Provider.IndexOf("ORA", StringComparison.InvariantCultureIgnoreCase) != -1)
                                {
                                    strDataBaseName = "\"" + oDLProd.InitCatalog + "\"";
                                }
                                else
                                {
                                    //heckfix: sqloledb.1? il faut echapper les crochets sinon le SelectZResult plante lorsqu'il y a "-" dans le nom de la base
                                    strDataBaseName = "[" + oDLProd.InitCatalog + "].dbo";
                                }

                                // The model name is taken from the profile map; for example, NEXT
                                // gives SXA.
                                strModel = aProfile[profiles[i]].ToString();
                                // Stops at the first usable profile, so later profiles in the
                                // array cannot override it.
                                break;
                            }
                        }
                    }
                }

                // 2019-02-04
                // Get umbrella workgroup
                string regKey = @"SOFTWARE\XRT\BCP\Setting";
                // Stays empty unless the registry value below exists.
                string workgroup = "";
                // Opened read-only; a missing key leaves workgroup empty.
                RegistryKey oRegUserKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(regKey, false);
                if (oRegUserKey != null)
                {
                    // GetValue returns null for an absent value, which is checked before ToString.
                    object objValeur = oRegUserKey.GetValue("Workgroup");
                    if (objValeur != null)
                    {
                        workgroup = objValeur.ToString();
                    }
                    oRegUserKey.Close();
                    // The key is disposed right after it is closed.
                    oRegUserKey.Dispose();
                }

                // Supported widgets 
                Dictionary<string, WidgetInfos> aDicoWidgetInfos = new Dictionary<string, WidgetInfos>();
                // Each supported widget, currently only APIBKAFTERBANK, gets the same model and
                // catalog chosen above.
                for (int i = 0; i < m_arrListWidget.Length; i++)
                {
                    WidgetInfos widgetInfos = new WidgetInfos();
                    widgetInfos.Profile = strModel;
                    widgetInfos.InitCatalog = strDataBaseName;
                    // Widget names in m_arrListWidget must be distinct, or this Add throws.
                    aDicoWidgetInfos.Add(m_arrListWidget[i], widgetInfos);
                }

                // Save and release DTS object 
                WidgetInfo widgetInfo = new WidgetInfo();
                widgetInfo.DicoWidgetInfos = aDicoWidgetInfos;
                widgetInfo.TransportWorkgroup = workgroup;
                // Added while the lock is held, after the entry is fully filled, so other threads
                // never see a partial entry.
                m_dicWidgetInfo.Add(m_strWebWorkgroup, widgetInfo);

                // Closes the DTS session only after the cache entry has been stored.
                DTSContext.CloseSession();
            }


            // LOAD XML Widget file
            if (m_objNavXmlWidget == null)
            {
                // Read from the registry again, separately from the cached m_strInstallPath.
                string strInstallPath = "";
                //recherche dans la registry de la valeur : INSTALLPATH sous HKEY_LOCAL_MACHINE/Software/XRT/Common
                RegistryKey oRegJobKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
                if (oRegJobKey != null)
                {
                    // Uses ToString here, unlike the cast used for the cached install path.
                    strInstallPath = oRegJobKey.GetValue("INSTALLPATH").ToString();
                    oRegJobKey.Close();
                }

                // Applies the same trailing-backslash rule as above before the file name is
                // appended.
                if (string.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), "\\") != 0)
                {
                    strInstallPath += "\\";
                }

                XPathDocument xmlWidget = new XPathDocument(strInstallPath + "\\dts_profilswidget.xml");
                // The parsed document is kept only through this navigator, which later calls reuse
                // without reloading the file.
                m_objNavXmlWidget = xmlWidget.CreateNavigator();
            }
        }

        /// <summary>
        /// 2019-02-04 APIBANK Api
        /// Implements the method defines in IAPIBANK interface - CYVOVO WCF
        /// </summary>
        /// <param name="p_oReq">API Copyrights Service params</param>
        /// <returns>Class of type ApiBkCopyrightsGetRep</returns>
        [SwaggerWcfTag("DTS - APIBANK", false)]
        public ApiBkCopyrightsGetRep ApiBkCopyrightsGet(ApiBkCopyrightsGetReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("ApiBkCopyrightsGet method has been called");
            }

            ApiBkCopyrightsGetRep oResp = new ApiBkCopyrightsGetRep();
            oResp.error = new Erreur();

            try
            {
                // Looks up the cached model for this workgroup and widget. An unknown workgroup or
                // widget throws KeyNotFoundException, which the catch turns into error fields.
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos[p_oReq.widget].Profile;
                if (strProfile != "SELFWORKING")
                {
                    // Selects the model element for this widget and profile. For example, widget
                    // APIBKAFTERBANK with profile SXA gives /widgets/widget[@n =
                    // 'APIBKAFTERBANK']/model[@m = 'SXA'].
                    XPathNavigator oNavXmlModel = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = '" + p_oReq.widget + "']/model[@m = '" + strProfile + "']");

                    if (oNavXmlModel != null)
                    {
                        if (oNavXmlModel.SelectSingleNode("display/copyrights").ToString() == "false")
                        {
                            oResp.copyrights = false;
                        }
                    }
                }
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("ApiBkCopyrightsGet error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }
            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankSrvcListRep AfterBankSrvcList(AfterBankSrvcListReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankSrvcList method has been called");
            }

            AfterBankSrvcListRep oResp = new AfterBankSrvcListRep();
            oResp.error = new Erreur();

            try
            {
                // The permission check runs before any AfterBank work. A refusal returns the right
                // number and message as an error, without throwing.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                // A fresh AFTERBANK object is built per call and configured from the logged user.
                CYVOVO.AFTERBANK oAB = new AFTERBANK();
                oAB.Debug = Debug;
                // Only this endpoint sets DsnFiType: 2 for an Oracle connection and 1 otherwise.
                // The other AfterBank methods here leave it unset.
                if (m_oLoggedUser.IsOracleConnection())
                {
                    oAB.DsnFiType = 2;
                }
                else
                {
                    oAB.DsnFiType = 1;
                }
                oAB.DsnFi = m_oLoggedUser.ActiveConnection;
                // Uses the cached model of the APIBKAFTERBANK widget for this workgroup.
                // SELFWORKING is sent as "ALL"; any other value, such as SXA, is sent as is.
                string prod = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["APIBKAFTERBANK"].Profile;
                oAB.Product = prod == "SELFWORKING" ? "ALL" : prod;

                // Sort column and order are upper-cased, so "asc" becomes "ASC". Page size and
                // page number pass through unchanged after the Range checks on the request class.
                CYVOVO.AFTERBANK.SrvcParams oSrvcParams = new AFTERBANK.SrvcParams
                {
                    sortedColumn = p_oReq.sortedColumn.ToUpper(),
                    sortOrder = p_oReq.sortOrder.ToUpper(),
                    pageSize = p_oReq.pageSize,
                    currentPage = p_oReq.currentPage,
                };

                // SrvcList fills this through ref, so the response carries the requested page
                // together with the total count across all pages.
                int totalRecords = 0;

                oResp.srvclist = oAB.SrvcList(oSrvcParams, ref totalRecords).srvcs;
                oResp.totalRecords = totalRecords;
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankSrvcList error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankSrvcDeleteRep AfterBankSrvcDelete(AfterBankSrvcDeleteReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankSrvcDelete method has been called");
            }

            AfterBankSrvcDeleteRep oResp = new AfterBankSrvcDeleteRep();
            oResp.error = new Erreur();

            try
            {
                // Same permission gate as the other AfterBank methods.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                // Only Debug and the connection are set here; the product and DsnFiType are not.
                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                // Passes the validated service-name array through unchanged.
                oAB.SrvcDelete(p_oDataReq.srvclist);
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankSrvcDelete error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankManageSrvcInfotRep AfterBankManageSrvcInfo(AfterBankManageSrvcInfoReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankManageSrvcInfo method has been called");
            }

            AfterBankManageSrvcInfotRep oResp = new AfterBankManageSrvcInfotRep();
            oResp.error = new Erreur();

            try
            {
                // Same permission gate; a refused caller gets the right number as error.number.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                // Request items are copied into AFTERBANK's own product type, because
                // ManageSrvcInfo takes that type and not the request class.
                CYVOVO.AFTERBANK.AFTERBANKSPRODUCTSLIST ABProductslist = new CYVOVO.AFTERBANK.AFTERBANKSPRODUCTSLIST();

                ABProductslist.productslist = new List<CYVOVO.AFTERBANK.AFTERBANKSPRODUCTS>();

                // productslist is marked Required, so it is present by the time this loop runs.
                for (int i = 0; i < p_oDataReq.productslist.Count; i++)
                {
                    CYVOVO.AFTERBANK.AFTERBANKSPRODUCTS ABProductsItem = new CYVOVO.AFTERBANK.AFTERBANKSPRODUCTS();
                    ABProductsItem.product = p_oDataReq.productslist[i].product;
                    ABProductsItem.iban = p_oDataReq.productslist[i].iban;
                    // Every copied item gets an empty description; only product and iban come from
                    // the client.
                    ABProductsItem.description = "";
                    ABProductslist.productslist.Add(ABProductsItem);
                }

                //Create/Edit/Delete account infos
                oAB.ManageSrvcInfo(ABProductslist, p_oDataReq.srvcname);
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankManageSrvcInfo error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
            }

            // There is one exit after the catch, so an error response still returns through here,
            // with error filled.
            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankProductsRep AfterBankProducts(AfterBankProductsReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankProducts method has been called");
            }

            AfterBankProductsRep oResp = new AfterBankProductsRep();
            oResp.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                //Get the products infos
                var productsList = oAB.ProductsList(p_oDataReq.srvcname);
                // Supplies IsCountryCode, which the filter below uses on the first two characters
                // of a product code.
                TOOLS oTools = new TOOLS();
                //Return products in right format
                oResp.products = new List<AfterbankProduct>();
                // An item is kept when its iban is non-empty. It is also kept when iban is null
                // and the product code is at most 34 characters with a country-code prefix. For
                // example, a null iban with product ES9121000418450200051332 (24 characters) is
                // kept if "ES" passes. An empty-string iban is neither case and is skipped.
                for (int i = 0; i < productsList.productslist.Count; i++)
                {
                    //Only add bank account (valid iban seen or country code detected)
                    if (!string.IsNullOrEmpty(productsList.productslist[i].iban) || (productsList.productslist[i].iban == null && productsList.productslist[i].product.Length <= 34 && oTools.IsCountryCode(productsList.productslist[i].product.Substring(0, 2))))
                    {
                        AfterbankProduct product = new AfterbankProduct();
                        product.product = productsList.productslist[i].product;
                        product.description = productsList.productslist[i].description;
                        // When iban is null, the product code itself is returned as the iban.
                        product.iban = productsList.productslist[i].iban != null ? productsList.productslist[i].iban : productsList.productslist[i].product;
                        oResp.products.Add(product);
                    }
                }
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankProducts error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankSupportedBanksRep AfterBankSupportedBanks()
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankSupportedBanks method has been called");
            }

            AfterBankSupportedBanksRep oResp = new AfterBankSupportedBanksRep();
            oResp.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                //Get the queried infos
                oResp.supportedbanks = oAB.SupportedBanks();
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankSupportedBanks error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankConfiguretedBanksRep AfterBankConfiguretedBanks()
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankConfiguretedBanks method has been called");
            }

            AfterBankConfiguretedBanksRep oResp = new AfterBankConfiguretedBanksRep();
            oResp.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                //Get the queried infos
                oResp.configuretedbanks = oAB.ConfiguretedBanks();
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankConfiguretedBanks error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankGetConfigRep AfterBankGetConfig()
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankGetConfig method has been called");
            }

            AfterBankGetConfigRep oResp = new AfterBankGetConfigRep();
            oResp.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                // GetConfig returns a tuple, which is deconstructed in order into baseurl,
                // servicekey, listid and origin on the response.
                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                //Get the queried infos
                (oResp.baseurl, oResp.servicekey, oResp.listid, oResp.origin) = oAB.GetConfig();
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankGetConfig error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
                return oResp;
            }

            return oResp;
        }

        [SwaggerWcfTag("DTS - APIBANK", false)]
        public AfterBankSetConfigRep AfterBankSetConfig(AfterBankSetConfigReq p_oDataReq)
        {
            if (Debug)
            {
                Console.WriteLine("AfterBankSetConfig method has been called");
            }

            AfterBankSetConfigRep oResp = new AfterBankSetConfigRep();
            oResp.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_AFTERBANK_))
                {
                    oResp.error.number = _RIGHT_AFTERBANK_;
                    oResp.error.description = _PERMISSION_ERROR_MSG_;
                    return oResp;
                }

                // Beyond the 1024-character limit, the URL must be absolute and well formed:
                // "tenant.example" without a scheme is rejected. The thrown Exception becomes the
                // error with message "Invalid url.".
                if (!System.Uri.IsWellFormedUriString(p_oDataReq.baseurl, UriKind.Absolute))
                {
                    throw new Exception("Invalid url.");
                }

                CYVOVO.AFTERBANK oAB = new AFTERBANK
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection,
                };

                // An absent listid yields an empty list, so SetConfig always receives a non-null
                // list.
                var listid = new List<AFTERBANK.AfterBankId>();

                if (p_oDataReq.listid != null)
                {
                    for (int i = 0; i < p_oDataReq.listid.Count; i++)
                    {
                        AFTERBANK.AfterBankId id = new AFTERBANK.AfterBankId();
                        id.srvc = p_oDataReq.listid[i].srvc;
                        id.usr = p_oDataReq.listid[i].usr;
                        // The password is forwarded as received; the request attribute only checks
                        // its base64 alphabet and length, and nothing here decodes it.
                        id.pwd = p_oDataReq.listid[i].pwd;
                        listid.Add(id);
                    }
                }

                //Set the configuration infos
                oAB.SetConfig(p_oDataReq.baseurl, p_oDataReq.servicekey, listid, p_oDataReq.origin);
            }
            catch (Exception oErr)
            {
                oResp.error.number = oErr.HResult;
                oResp.error.description = oErr.Message;

                if (Debug)
                {
                    Console.WriteLine("AfterBankSetConfig error : HResult = [" + oErr.HResult + "] ,Message = [" + oErr.Message + "], StackTrace = [" + oErr.StackTrace + "]");
                }
            }

            return oResp;
        }

        public class ApiBkCopyrightsGetRep
        {
            public Erreur error;
            public bool copyrights = true;
        }

        /// <summary>
        /// Request for ApiBkCopyrightsGet; the widget must be one of the listed names before the
        /// method runs.
        /// </summary>
        public class ApiBkCopyrightsGetReq
        {
            [Required]
            [DataMember]
            [EnsureElementInList(new string[] { "APIBKAFTERBANK" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "APIBKAFTERBANK", Required = true, Description = "Api Bank widget : APIBKAFTERBANK")]
            public string widget { get; set; }
        }

        /// <summary>
        /// Error carrier built fresh by every method: number 0 with an empty description means
        /// success. Otherwise number holds an exception HResult or the permission right number.
        /// </summary>
        public class Erreur
        {
            public int number;
            public string description = "";
        }

        /// <summary>
        /// totalRecords counts all matching services, while srvclist holds only the requested page.
        /// </summary>
        public class AfterBankSrvcListRep
        {
            public Erreur error;
            public int totalRecords;
            public List<CYVOVO.AFTERBANK.DATASRVC> srvclist;
        }

        /// <summary>
        /// Any field the client omits falls back to these defaults: sorted by srvcname, descending,
        /// page 1 of size 1000.
        /// </summary>
        public class AfterBankSrvcListReq
        {
            [DataMember]
            [EnsureElementInList(new string[] { "srvcname" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "srvcname", Required = false, Description = "Sorted column : srvcname (default)")]
            public string sortedColumn { get; set; } = "srvcname";

            [DataMember]
            [EnsureElementInList(new string[] { "asc", "desc" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "asc", Required = false, Description = "Sort order : asc, desc (default)")]
            public string sortOrder { get; set; } = "desc";

            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Each name must match the pattern; the attribute's error message also mentions a maximum
        /// number of items.
        /// </summary>
        public class AfterBankSrvcDeleteReq
        {
            [DataMember]
            [Required]
            [DTS.EnsureElementRegularExpression("[a-z_\\-]{1,30}", 1000, ErrorMessage = "Value is not allowed or number of items greater than the maximum size for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[a-z_\\-]{1,30}", Example = new string[] { "bbva_emp", "sabadell" }, Required = true, Description = "Afterbanks service name list")]
            public string[] srvclist { get; set; }
        }

        /// <summary>
        /// Carries only the error; a successful delete returns number 0.
        /// </summary>
        public class AfterBankSrvcDeleteRep
        {
            public Erreur error;
        }

        /// <summary>
        /// Both fields are optional and at most 50 characters; they are copied as is into
        /// AFTERBANK's product type.
        /// </summary>
        public class AfterbankManageSrvcInfoProduct
        {
            [DataMember]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "A5885V", Required = false, Description = "Afterbanks product code.")]
            public string product { get; set; }

            [DataMember]
            [StringLength(50, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ES9121000418450200051332", Required = false, Description = "Iban.")]
            public string iban { get; set; }
        }

        public class AfterBankManageSrvcInfoReq
        {
            /// <summary>
            /// RegularExpressionAttribute requires the pattern to match the whole value, so a name
            /// is 1 to 30 characters of lowercase letters, underscore or hyphen.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("[a-z_\\-]{1,30}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "bbva_emp", Required = true, Description = "Afterbanks service name.")]
            public string srvcname { get; set; }

            [DataMember]
            [Required]
            [SwaggerWcfProperty(Required = true, Description = "Products list")]
            public List<AfterbankManageSrvcInfoProduct> productslist { get; set; }
        }

        /// <summary>
        /// Carries only the error of a create, edit or delete of service products.
        /// </summary>
        public class AfterBankManageSrvcInfotRep
        {
            public Erreur error;
        }

        /// <summary>
        /// The service name follows the same whole-value pattern as in the other requests.
        /// </summary>
        public class AfterBankProductsReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[a-z_\\-]{1,30}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "bbva_emp", Required = true, Description = "Afterbanks service name.")]
            public string srvcname { get; set; }
        }

        /// <summary>
        /// iban may hold the product code when the stored iban was null.
        /// </summary>
        public class AfterbankProduct
        {
            public string product;
            public string description;
            public string iban;
        }

        public class AfterBankProductsRep
        {
            public Erreur error;
            public List<AfterbankProduct> products;
        }

        public class AfterBankSupportedBanksRep
        {
            public Erreur error;
            public List<string> supportedbanks;
        }

        public class AfterBankConfiguretedBanksRep
        {
            public Erreur error;
            public List<string> configuretedbanks;
        }

        /// <summary>
        /// listid uses AFTERBANK's own id type directly instead of a request-side class.
        /// </summary>
        public class AfterBankGetConfigRep
        {
            public Erreur error;
            public string baseurl;
            public string servicekey;
            public List<CYVOVO.AFTERBANK.AfterBankId> listid;
            public string origin;
        }

        /// <summary>
        /// One credential entry; each field is required and validated against the whole-value
        /// pattern shown.
        /// </summary>
        public class AfterBankSetConfigId
        {
            [DataMember]
            [Required]
            [RegularExpression("[a-z_\\-]{1,30}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Pattern = "[a-z_\\-]{1,30}", Example = "bbva_emp", Required = true, Description = "Afterbanks service name")]
            public string srvc { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("\\w{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "12345678Z", Required = true, Description = "Afterbank user.")]
            public string usr { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]{1,258}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "MTIzNDU2Nzg=", Required = true, Description = "Afterbank password base64 encoded.")]
            public string pwd { get; set; }
        }

        /// <summary>
        /// servicekey must be 5 to 25 ASCII letters or digits. origin must be 1 to 128 word
        /// characters, and baseurl is further checked as an absolute URI in AfterBankSetConfig.
        /// </summary>
        public class AfterBankSetConfigReq
        {
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9]{5,25}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            public string servicekey { get; set; }

            [DataMember]
            [Required]
            [StringLength(1024, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "https://tenant.afterbanks.example", Required = true, Description = "Afterbank url access.")]
            public string baseurl { get; set; }

            /// <summary>
            /// Optional; when null, AfterBankSetConfig passes an empty list.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "id list")]
            public List<AfterBankSetConfigId> listid { get; set; }

            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Client identifier.")]
            public string origin { get; set; }
        }

        /// <summary>
        /// Carries only the error; a rejected URL shows up here as its message.
        /// </summary>
        public class AfterBankSetConfigRep
        {
            public Erreur error;
        }
    }
}

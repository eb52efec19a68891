/*
 * Keeps settings for a bank-data web service in the CYVOVO configuration tables through ADODB,
 * calls that service with URL-encoded form posts, and turns the transactions it returns into JSON
 * intraday files. Under provider 'AFTERBANKS' there are two kinds of element rows. ELTPOS 1
 * carries the BASEURL, SERVICEKEY and LOGINID data rows, which SetConfig writes and GetConfig
 * reads. ELTPOS 2 carries one data row per subscription, whose TVARCHAR lists product$iban pairs;
 * ManageSrvcInfo writes these, m_GetProductList and SrvcList read them, and SrvcDelete removes
 * them. GetFileToIntrdayImp walks the subscriptions and calls AfterbanksV3Request for each one,
 * and that call combines the stored products with the GetConfig login before posting. Every method
 * rethrows its errors as a new Exception that carries only the message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using ADODB;
using System.IO;

namespace CYVOVO
{
    /// <summary>
    /// All state is in public members set by the caller plus a fixed category table, so each call
    /// reads the database again and nothing is cached between calls.
    /// </summary>
    public class AFTERBANK
    {
        #region Classes
        /// <summary>
        /// One row of a SrvcList page: the subscription name and the product codes parsed out of
        /// its stored product$iban list.
        /// </summary>
        public class DATASRVC
        {
            public string srvcname { get; set; }
            public List<string> products { get; set; }
        }

        /// <summary>
        /// The page of subscriptions that SrvcList returns; the total count travels separately
        /// through its ref argument.
        /// </summary>
        public class LISTDATASRVC
        {
            public List<DATASRVC> srvcs { get; set; }
        }

        /// <summary>
        /// Paging and sort input for SrvcList. A sortOrder equal to "DESC" in any letter case sorts
        /// descending and any other value sorts ascending. Every sortedColumn value orders by
        /// subscription name.
        /// </summary>
        public class SrvcParams
        {
            public string sortedColumn;
            public string sortOrder;
            /// <summary>
            /// pageSize and currentPage give the row window, with currentPage starting at 1: page 3
            /// with a size of 10 selects row numbers 21 to 30.
            /// </summary>
            public int pageSize;
            public int currentPage;
        }

        /// <summary>
        /// One element of the array returned by /V3/forms/; SupportedBanks reads only service.
        /// </summary>
        public class AFTERBANKSFORMS
        {
            public string country_code;
            public string service;
            public string swift;
            public string fullname;
        }

        /// <summary>
        /// A product code with its IBAN. It is filled both from the ProductsList reply and from the
        /// stored product$iban text; m_GetProductList leaves description unset.
        /// </summary>
        public class AFTERBANKSPRODUCTS
        {
            public string product;
            public string description;
            public string iban;
        }

        /// <summary>
        /// Wrapper that lets a bare JSON array reply deserialize, once the reply is wrapped as
        /// {"formslist": ...}.
        /// </summary>
        public class AFTERBANKSFORMSLIST
        {
            public List<AFTERBANKSFORMS> formslist;
        }

        /// <summary>
        /// Same wrapping for product arrays, filled from ProductsList replies and by
        /// m_GetProductList.
        /// </summary>
        public class AFTERBANKSPRODUCTSLIST
        {
            public List<AFTERBANKSPRODUCTS> productslist;
        }

        /// <summary>
        /// One transaction from the V3 reply. date becomes the booking date and date2 the value
        /// date, both parsed as dd-MM-yyyy. The sign of amount decides credit or debit, and
        /// categoryId is looked up in the category table.
        /// </summary>
        public class AFTERBANKSTRN
        {
            public string date;
            public string date2;
            public decimal amount;
            public string description;
            public decimal balance;
            public string transactionId;
            public string categoryId;
        }

        /// <summary>
        /// One product in the V3 reply. When transactions is null the product produces no report at
        /// all.
        /// </summary>
        public class AFTERBANKSPRODUCTWITHTRN
        {
            public string product;
            public string currency;
            public string description;
            public List<AFTERBANKSTRN> transactions;
        }

        /// <summary>
        /// Wrapper for the V3 reply array, filled as {"productwithtrnlist": reply}.
        /// </summary>
        public class AFTERBANKSPRODUCTWITHTRNLIST
        {
            public List<AFTERBANKSPRODUCTWITHTRN> productwithtrnlist;
        }

        /// <summary>
        /// The LOGINID data row holds a JSON array of these; GetConfig wraps it as {"listid": ...}
        /// before deserializing.
        /// </summary>
        public class AfterBankIdList
        {
            public List<AfterBankId> listid;
        }

        /// <summary>
        /// The login for one service name. pwd holds Base64 of the UTF-8 password, and it is
        /// decoded just before each request, so SetConfig callers must store it already encoded.
        /// </summary>
        public class AfterBankId
        {
            public string srvc;
            public string usr;
            public string pwd;
        }
        #endregion

        /// <summary>
        /// Connection string passed to Connection.Open by every method that touches the database;
        /// it must be set before any call.
        /// </summary>
        public string DsnFi { get; set; }
        public short DsnFiType { get; set; }
        public string Product { get; set; }
        /// <summary>
        /// When true, errors and request/response traces are written to the console, and the traces
        /// include the full response body.
        /// </summary>
        public bool Debug = false;

        /// <summary>
        /// Dictionary for category description
        /// </summary>
        private Dictionary<string, string> m_dicCategoryDesc = new Dictionary<string, string>()
        {
            {"0","Sin clasificar"},
            {"1","Combustible"},
            {"2","Teléfono Internet"},
            {"3","Alimentación Supermercados"},
            {"4","Energía (luz gas agua)"},
            {"5","Operación cajero"},
            {"6","Comisiones"},
            {"7","Ingreso efectivo"},
            {"8","Devolución préstamo"},
            {"9","Nómina"},
            {"10","Impuestos"},
            {"11","Intereses"},
            {"12","Compra por internet"},
            {"13","Seguros"},
            {"14","Plan de pensiones"},
            {"15","Colegio"},
            {"16","Transporte"},
            {"17","Salud"},
            {"18","Pago de recibos"},
            {"19","Transferencias y traspasos"},
            {"20","Televisión"},
            {"21","Tiendas"},
            {"22","ONG"},
            {"23","Productos de inversión"},
            {"24","Comunidad Alquiler"},
            {"25","Peluquería y Estética"},
            {"26","Mascota"},
            {"27","Restaurantes  Bares"},
            {"28","Tarjeta"},
            {"29","Hotel"},
            {"30","Ampliación capital"},
            {"32","Cobro de dividendo"},
            {"33","Comisión depósito"},
            {"34","Comisión intermediación"},
            {"35","Compra de derechos"},
            {"36","Compra venta de acciones"},
            {"37","Dividendo en acciones"},
            {"38","Prima"},
            {"39","Reembolso de fondos"},
            {"40","Subscripciones de fondos"},
            {"41","Venta de derechos"},
            {"42","Terminal de Pago"},
            {"43","Juegos, apuestas y casinos"},
            {"44","Micropréstamos"}
        };

        /// <summary>
        /// Return file for intraday import from Afterbanks Webservices
        /// </summary>
        /// <param name="p_strStartDate"></param>
        /// <returns></returns>
        public Tuple<string, string>[] GetFileToIntrdayImp(string p_strStartDate)
        {
            // Starts empty and grows by one element per subscription row, so when no ELTPOS 2 data
            // rows exist the caller gets an empty array and no file is written.
            Tuple<string, string>[] t_arrFile = new Tuple<string, string>[] { };

            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;

            try
            {
                // The -1 options value leaves ADODB's default open mode; the connection is closed
                // explicitly after the loop or in the finally block.
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;

                // Returns one row per subscription data row under the ELTPOS 2 element, paired
                // with VPNAME. Because CYVOVOCONFIG is joined only on PROVIDER, each subscription
                // appears once per provider config row, and SetConfig inserts that row only when
                // none exists.
                t_oCommand.CommandText = "SELECT CYVOVOCONFIGELMNTDATA.CONFIGDATANAME,CYVOVOCONFIG.VPNAME FROM CYVOVOCONFIG,CYVOVOCONFIGELMNT,CYVOVOCONFIGELMNTDATA WHERE CYVOVOCONFIG.PROVIDER = 'AFTERBANKS' AND CYVOVOCONFIG.PROVIDER = CYVOVOCONFIGELMNT.PROVIDER AND CYVOVOCONFIGELMNT.CONFIGELMNTID = CYVOVOCONFIGELMNTDATA.CONFIGELMNTID AND CYVOVOCONFIGELMNT.ELTPOS = 2";
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (!t_Records.EOF)
                {
                    // Both counters start again for each subscription, so NbofReports and
                    // NbofEntries describe a single file.
                    int t_iNbReports = 0;
                    int t_iNbEntries = 0;
                    // AfterbanksV3Request fills this with the stored product-to-IBAN pairs. A
                    // fresh dictionary per subscription is needed because Add throws on a key that
                    // is already present.
                    Dictionary<string, string> t_dicProductIban = new Dictionary<string, string>();
                    string t_strSubscriptionName = t_Records["CONFIGDATANAME"];
                    string t_strVpName = t_Records["VPNAME"];

                    // A failure for one subscription ends the whole loop. Files already written
                    // for earlier subscriptions stay in the temp folder, but the array naming them
                    // is not returned.
                    AFTERBANKSPRODUCTWITHTRNLIST t_oProductList = AfterbanksV3Request(t_strSubscriptionName, p_strStartDate, ref t_dicProductIban);
                    // The file name is the temp folder, an upper-case GUID, then the subscription
                    // in brackets, so subscription "bankA" gives
                    // <temp>\<GUID>[bankA]_intrdayfile.json. The GUID keeps repeated runs from
                    // overwriting each other.
                    string t_strPath = Path.GetTempPath() + Guid.NewGuid().ToString().ToUpper() + "[" + t_strSubscriptionName + "]_intrdayfile.json";
                    Intraday t_oJsonFile = new Intraday();
                    t_oJsonFile.SourceType = "AFTERBANKS";
                    t_oJsonFile.GenericType = "INTDAY";
                    t_oJsonFile.SourceAddress = t_strPath;
                    t_oJsonFile.Report = new List<IntradayReport>();

                    // Walks the products in reply order; only products that are also in the stored
                    // list become reports.
                    for (int p = 0; p < t_oProductList.productwithtrnlist.Count; p++)
                    {
                        // A product returned by the service but missing from the stored list is
                        // dropped. A product with an empty, non-null transaction list still gets a
                        // report with zero entries.
                        if (t_dicProductIban.ContainsKey(t_oProductList.productwithtrnlist[p].product) && t_oProductList.productwithtrnlist[p].transactions != null)
                        {
                            IntradayReport t_oReport = new IntradayReport();
                            t_oReport.Entry = new List<IntradayEntry>();
                            t_oReport.AccountCurrency = t_oProductList.productwithtrnlist[p].currency;
                            // The IBAN comes from the stored configuration, not from the service
                            // reply.
                            t_oReport.IBANAccountId = t_dicProductIban[t_oProductList.productwithtrnlist[p].product];
                            t_oReport.AccountId = t_oProductList.productwithtrnlist[p].product;
                            // Drops the first four characters, which under the IBAN standard are
                            // the country code and check digits, so "XX001234" becomes "1234". A
                            // stored IBAN shorter than four characters throws and aborts the run.
                            t_oReport.ReportLocalAccountId = t_oReport.IBANAccountId.Substring(4);
                            t_oReport.ReportAccountOwner = "$TRANSCO$";
                            t_oReport.ReportBICAccount = "$TRANSCO$";
                            t_oReport.ReportId = p + 1;
                            t_oReport.CreationDateTime = DateTime.Now;
                            // t_iNbReports counts only the reports kept so far, so SourcePosition runs 1..n
                            // with no gaps. ReportId uses the product index and can have gaps. For
                            // example, with products 0, 1 and 2 where product 1 is skipped, the
                            // ReportIds are 1 and 3 and the SourcePositions are 1 and 2.
                            t_oReport.SourcePosition = t_iNbReports + 1;
                            t_oReport.AdditionnalInformation = t_oProductList.productwithtrnlist[p].description;
                            // The timestamp runs year, day, month, then hours, minutes and
                            // seconds, and it is taken separately for each report, so reports in
                            // one file can differ when the clock passes a second.
                            t_oReport.SourceReportId = t_strSubscriptionName.ToUpper() + DateTime.Now.ToString("yyyyddMMHHmmss", System.Globalization.CultureInfo.InvariantCulture);

                            for (int te = 0; te < t_oProductList.productwithtrnlist[p].transactions.Count; te++)
                            {
                                IntradayEntry t_oEntry = new IntradayEntry();
                                // Amount is always stored positive and the sign moves to
                                // CreditIndicator: -12.50 gives Amount 12.50 with CreditIndicator
                                // false, and 0 counts as a credit.
                                t_oEntry.Amount = Math.Abs(t_oProductList.productwithtrnlist[p].transactions[te].amount);
                                t_oEntry.CreditIndicator = t_oProductList.productwithtrnlist[p].transactions[te].amount < 0 ? false : true;
                                t_oEntry.Currency = t_oProductList.productwithtrnlist[p].currency;
                                t_oEntry.Reference = t_oProductList.productwithtrnlist[p].transactions[te].transactionId;
                                // ParseExact throws FormatException on any other layout, such as
                                // "2024-03-07" or a null date. That ends the whole run.
                                t_oEntry.BookingDateTime = DateTime.ParseExact(t_oProductList.productwithtrnlist[p].transactions[te].date, "dd-MM-yyyy", System.Globalization.CultureInfo.InvariantCulture);
                                t_oEntry.ValueDateTime = DateTime.ParseExact(t_oProductList.productwithtrnlist[p].transactions[te].date2, "dd-MM-yyyy", System.Globalization.CultureInfo.InvariantCulture);
                                t_oEntry.BTCLocalCode = "n/a";
                                // The null test must come first because Dictionary.ContainsKey
                                // throws on a null key. An id missing from the table leaves
                                // AdditionnalEntryInformation unset, and "9" gives "9 - Nómina".
                                if (t_oProductList.productwithtrnlist[p].transactions[te].categoryId != null && m_dicCategoryDesc.ContainsKey(t_oProductList.productwithtrnlist[p].transactions[te].categoryId))
                                {
                                    t_oEntry.AdditionnalEntryInformation = t_oProductList.productwithtrnlist[p].transactions[te].categoryId + " - " + m_dicCategoryDesc[t_oProductList.productwithtrnlist[p].transactions[te].categoryId];
                                }
                                // Entry ids start at 1 in each report, while t_iNbEntries keeps
                                // counting across all reports of the file; two reports with 3 and
                                // 2 entries give ids 1..3 and 1..2 and a total of 5.
                                t_oEntry.ReportEntryId = te + 1;
                                t_oReport.Entry.Add(t_oEntry);
                                t_iNbEntries++;
                            }

                            t_oJsonFile.Report.Add(t_oReport);
                            t_iNbReports++;
                        }
                    }

                    // Both totals count only kept reports and their entries, so they match what is
                    // serialized.
                    t_oJsonFile.NbofReports = t_iNbReports;
                    t_oJsonFile.NbofEntries = t_iNbEntries;

                    JsonSerializerSettings t_oJSonSerializerSettings = new JsonSerializerSettings();
                    // "HH" is the hour on a 24-hour clock. This pattern applies to every
                    // DateTime in the file, including CreationDateTime.
                    t_oJSonSerializerSettings.DateFormatString = "yyyy-MM-dd HH:mm:ss";
                    string t_strData = JsonConvert.SerializeObject(t_oJsonFile, t_oJSonSerializerSettings);
                    // WriteAllText creates or overwrites the file in UTF-8; the path is returned
                    // to the caller, and this method never deletes the file.
                    File.WriteAllText(t_strPath, t_strData);

                    // Resize copies the array each time; the order of the results follows the
                    // order of the query rows.
                    Array.Resize(ref t_arrFile, t_arrFile.Length + 1);
                    // Item1 is the written file path and Item2 is the VPNAME read with the
                    // subscription.
                    t_arrFile[t_arrFile.Length - 1] = new Tuple<string, string>(t_strPath, t_strVpName);
                    t_Records.MoveNext();
                }
                // On the normal path everything is closed here; the finally block closes the
                // connection only if an exception left it open.
                t_Records.Close();
                t_Records = null;
                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("AfterbanksV3Request error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                // Only the message survives the rethrow; the original exception type, stack trace
                // and inner exception are not passed on.
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }

            return t_arrFile;
        }

        /// <summary>
        /// Send AfterBanks v3 Webservice
        /// </summary>
        /// <param name="p_strSrvcName"></param>
        /// <param name="p_strStartDate"></param>
        public AFTERBANKSPRODUCTWITHTRNLIST AfterbanksV3Request(string p_strSrvcName, string p_strStartDate, ref Dictionary<string, string> p_oProductIban)
        {
            // Combines the stored products of one subscription with the GetConfig login and posts
            // them with the start date to /V3/, then returns the deserialized reply. The ref
            // dictionary gets each stored product's IBAN so the caller can keep only configured
            // products.
            AFTERBANKSPRODUCTWITHTRNLIST t_oProductList = new AFTERBANKSPRODUCTWITHTRNLIST();
            String t_strData = "";
            String t_strUrl = "";
            String t_strKey = "";
            List<AfterBankId> t_oListId = new List<AfterBankId>();
            AFTERBANKSPRODUCTSLIST t_oListProducts = new AFTERBANKSPRODUCTSLIST();

            try
            {
                // Products are read before the settings are checked, so p_oProductIban is already
                // filled even when the method then throws for incomplete settings.
                m_GetProductList(ref t_oListProducts, p_strSrvcName);
                String t_strProductsList = "";
                for (int i = 0; i < t_oListProducts.productslist.Count; i++)
                {
                    // Builds a comma-separated list: stored products A1 and B2 give "A1,B2". With
                    // no stored products the list is empty and an empty products value is sent.
                    t_strProductsList += (t_strProductsList == "" ? "" : ",") + t_oListProducts.productslist[i].product;
                    // Add throws ArgumentException if the stored list repeats a product code or
                    // the caller's dictionary already holds it.
                    p_oProductIban.Add(t_oListProducts.productslist[i].product, t_oListProducts.productslist[i].iban);
                }

                var t_oData = GetConfig();
                t_strUrl = t_oData.Item1;
                t_strKey = t_oData.Item2;
                t_oListId = t_oData.Item3;

                // The service name must appear in the LOGINID list. Otherwise, or when the URL or
                // key is empty or the list is null, no request is sent.
                if (t_strUrl == "" || t_strKey == "" || t_oListId == null || t_oListId.FindIndex(p => p.srvc == p_strSrvcName) == -1)
                {
                    throw new Exception("Afterbanks settings incomplete. Please check your configuration.");
                }

                // The stored password is Base64-decoded just before use. Each value is URL-encoded
                // into the form body, so a value containing '+', '&' or '=' is sent as it stands.
                t_strData = "servicekey=" + Uri.EscapeDataString(t_strKey) + "&service=" + Uri.EscapeDataString(p_strSrvcName) + "&user=" + Uri.EscapeDataString(t_oListId.Find(p => p.srvc == p_strSrvcName).usr) + "&pass=" + Uri.EscapeDataString(Encoding.UTF8.GetString(Convert.FromBase64String((t_oListId.Find(p => p.srvc == p_strSrvcName).pwd)))) + "&products=" + Uri.EscapeDataString(t_strProductsList) + "&startdate=" + Uri.EscapeDataString(p_strStartDate);

                // The using block disposes the client after the request, whether the request
                // succeeds or fails.
                using (WebClientEx t_oWebClient = new WebClientEx())
                {
                    t_oWebClient.UseDefaultCredentials = true;
                    t_oWebClient.Timeout = 120000;
                    // The form content type must match the URL-encoded body built above for the
                    // service to read the fields.
                    t_oWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded");
                    System.Net.Cache.RequestCachePolicy t_oPolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.CacheIfAvailable);
                    t_oWebClient.CachePolicy = t_oPolicy;

                    try
                    {
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} SendRequest -> Url=[{0}]", t_strUrl + "/V3/", DateTime.Now));
                        // The request URL is the base URL with "/V3/" appended as text, so the
                        // stored base URL must not end in a slash if a single slash is wanted.
                        string t_strResult = t_oWebClient.UploadString(t_strUrl + "/V3/", "POST", t_strData);
                        if (Debug) Console.WriteLine(string.Format("{2:HH:mm:ss.fffffff} GetResponse -> Url=[{0}], Data=[{1}]", t_strUrl + "/V3/", t_strResult, DateTime.Now));
                        try
                        {
                            // The service is expected to answer with a bare JSON array; wrapping
                            // it in an object lets it bind to productwithtrnlist.
                            t_oProductList = JsonConvert.DeserializeObject<AFTERBANKSPRODUCTWITHTRNLIST>("{\"productwithtrnlist\":" + t_strResult + "}");
                        }
                        catch (Exception t_oJsonException)
                        {
                            if (Debug) Console.WriteLine(string.Format("AfterbanksV3Request -> DeserializeObject Json Exception=[{0}]", t_oJsonException.Message));
                            // Any non-empty reply that fails to bind, such as an error object or
                            // plain text, becomes the exception message itself. Only an empty
                            // reply keeps the JSON exception.
                            if (t_strResult != "")
                            {
                                throw new Exception(t_strResult);
                            }
                            else
                            {
                                throw t_oJsonException;
                            }
                        }
                    }
                    catch (System.Net.WebException t_oWebException)
                    {
                        // HTTP error statuses, timeouts and connection failures arrive here as
                        // WebException, and only the message is kept, so the status code and
                        // response body are lost.
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} AfterbanksV3Request -> WebException=[{0}]", t_oWebException.Message, DateTime.Now));
                        throw new Exception(t_oWebException.Message);
                    }
                    catch (Exception e)
                    {
                        if (Debug) Console.WriteLine(string.Format("AfterbanksV3Request -> Exception=[{0}]", e.Message));
                        // The exceptions raised by the JSON branch pass through here and are
                        // rethrown; the outer catch then wraps them again with their message only.
                        throw e;
                    }
                }
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("AfterbanksV3Request error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            // Reached only after a successful deserialization; every failure path above throws
            // instead.
            return t_oProductList;
        }

        /// <summary>
        /// Get Config Data
        /// </summary>
        /// <returns></returns>
        public (string, string, List<AfterBankId>, string) GetConfig()
        {
            // Reads the single set of service settings and returns (base URL, service key, login
            // list, VPNAME). Missing values come back as "" and a missing LOGINID comes back as a
            // null list, and callers treat both as incomplete settings.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;
            String t_strURL = "";
            String t_strKey = "";
            String t_strOrigin = "";
            AfterBankIdList t_oListId = new AfterBankIdList();

            try
            {
                //------------------------ SEARCH CONFIG INFORMATION IN DATABASE ---------------------------
                //------------------------- CONFIGURATION BASED ON PROVIDER TABLE --------------------------
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;
                // The LEFT OUTER JOINs keep the element row even when a BASEURL, SERVICEKEY or
                // LOGINID data row is missing, so a missing value arrives as DBNull instead of
                // dropping the row.
                t_oCommand.CommandText = "SELECT CYVOVOCONFIG.USERNAME,CYVOVOCONFIG.PASSWORD,CYVOVOCONFIG.VPNAME,D1.TVARCHAR AS BASEURL,D2.TVARCHAR AS SERVICEKEY,D3.TVARCHAR AS LOGINID FROM CYVOVOCONFIG,CYVOVOCONFIGELMNT " +
                                         " LEFT OUTER JOIN CYVOVOCONFIGELMNTDATA D1 ON CYVOVOCONFIGELMNT.CONFIGELMNTID = D1.CONFIGELMNTID AND D1.CONFIGDATANAME = 'BASEURL' " +
                                         " LEFT OUTER JOIN CYVOVOCONFIGELMNTDATA D2 ON CYVOVOCONFIGELMNT.CONFIGELMNTID = D2.CONFIGELMNTID AND D2.CONFIGDATANAME = 'SERVICEKEY' " +
                                         " LEFT OUTER JOIN CYVOVOCONFIGELMNTDATA D3 ON CYVOVOCONFIGELMNT.CONFIGELMNTID = D3.CONFIGELMNTID AND D3.CONFIGDATANAME = 'LOGINID' " +
                                         " WHERE CYVOVOCONFIG.PROVIDER = CYVOVOCONFIGELMNT.PROVIDER AND CYVOVOCONFIG.PROVIDER = 'AFTERBANKS' AND CYVOVOCONFIGELMNT.ELTPOS = 1";
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                // If the query returns several rows, each one overwrites the previous values, so
                // the last row wins. With no row at all, every value stays at its empty default.
                while (!t_Records.EOF)
                {
                    // DBNull must be tested before the string cast, which would fail on it;
                    // non-null values are trimmed of surrounding spaces.
                    t_strOrigin = DBNull.Value.Equals(t_Records["VPNAME"]) ? "" : ((string)t_Records["VPNAME"]).Trim();
                    // LOGINID holds a JSON array such as [{"srvc":"x","usr":"u","pwd":"..."}],
                    // which is wrapped as {"listid": ...} to bind. When the value is null, listid
                    // stays null.
                    if (!DBNull.Value.Equals(t_Records["LOGINID"])) t_oListId = JsonConvert.DeserializeObject<AfterBankIdList>("{\"listid\":" + ((string)t_Records["LOGINID"]) + "}");
                    t_strURL = DBNull.Value.Equals(t_Records["BASEURL"]) ? "" : ((string)t_Records["BASEURL"]).Trim();
                    t_strKey = DBNull.Value.Equals(t_Records["SERVICEKEY"]) ? "" : ((string)t_Records["SERVICEKEY"]).Trim();

                    t_Records.MoveNext();
                }
                t_Records.Close();
                t_Records = null;
                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;

                // The tuple is built before the finally block runs, and its third item can be
                // null.
                return (t_strURL, t_strKey, t_oListId.listid, t_strOrigin);
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("Afterbanks GetConfig error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }
        }

        /// <summary>
        /// Set New Config
        /// </summary>
        /// <param name="p_strBaseUrl"></param>
        /// <param name="p_strServiceKey"></param>
        public void SetConfig(string p_strBaseUrl, string p_strServiceKey, List<AfterBankId> p_oListId, string p_strOrigin)
        {
            // Rewrites the settings in one transaction. It first upserts the provider row with
            // VPNAME, then replaces the ELTPOS 1 element and inserts its BASEURL, SERVICEKEY and,
            // when given, LOGINID data rows.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;
            int t_iBeginTrans = 0;
            DateTime t_dtDate = DateTime.Now;
            int t_iRandom;
            Boolean t_bProviderExists = false;

            Random t_oRandom = new Random();

            try
            {
                //------------------------ SEARCH CONFIG INFORMATION IN DATABASE ---------------------------
                //------------------------- CONFIGURATION BASED ON PROVIDER TABLE --------------------------
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;
                // BeginTrans returns the nesting level, and a non-zero value means a transaction
                // was started; commit and rollback below run only in that case.
                t_iBeginTrans = t_oConnection.BeginTrans();

                t_oCommand.CommandText = "SELECT COUNT(*) AS CNT FROM CYVOVOCONFIG WHERE PROVIDER = 'AFTERBANKS'";
                // The count query is executed twice: this first run discards its result, and the
                // next run returns the CNT row that is read.
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                if (!t_Records.EOF)
                {
                    if (t_Records["CNT"] > 0) t_bProviderExists = true;
                }
                t_Records.Close();
                t_Records = null;

                // Only one CYVOVOCONFIG row per provider is created, because the insert runs only
                // when none exists; an existing row just gets its VPNAME updated.
                if (t_bProviderExists)
                {
                    t_oCommand.CommandText = "UPDATE CYVOVOCONFIG SET VPNAME = ? WHERE PROVIDER = 'AFTERBANKS'";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strOrigin));
                    t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    // The command object is reused, so its parameters must be cleared in reverse
                    // order after each statement, or the old parameters would bind to the next
                    // statement's placeholders.
                    for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        t_oCommand.Parameters.Delete(i);
                    }
                }
                else
                {
                    t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIG (PROVIDER,VPNAME) VALUES ('AFTERBANKS',?)";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("VPNAME", ADODB.DataTypeEnum.adWChar, ADODB.ParameterDirectionEnum.adParamInput, 128, p_strOrigin));
                    t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        t_oCommand.Parameters.Delete(i);
                    }
                }

                // Removes the previous settings element so that the new one inserted below can be
                // found again by its RECDATE and RANDOM pair.
                t_oCommand.CommandText = "DELETE FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'AFTERBANKS' AND ELTPOS = 1";
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                // The insert does not supply CONFIGELMNTID, so the new row is located again by the
                // pair (t_dtDate, t_iRandom). Next returns a value from 0 up to the hash minus 1,
                // or 0 when the hash is 0.
                t_iRandom = t_oRandom.Next(t_oRandom.GetHashCode() & int.MaxValue);

                t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNT (RECDATE,RANDOM,PROVIDER,ELTPOS) VALUES (?,?,'AFTERBANKS',1)";
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                // Parameter 1 is RANDOM, sent as a whole number with scale 0 and precision 16.
                t_oCommand.Parameters[1].NumericScale = 0;
                t_oCommand.Parameters[1].Precision = 16;
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                // The subquery finds the id of the element inserted just before; this depends on
                // RECDATE and RANDOM matching exactly that one row.
                t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID,CONFIGDATANAME,TVARCHAR) VALUES ((SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE RECDATE = ? AND RANDOM = ?),'BASEURL',?)";
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                t_oCommand.Parameters[1].NumericScale = 0;
                t_oCommand.Parameters[1].Precision = 16;
                // VARCHAR of up to 4000 characters, the same size used for every data value in
                // this file.
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("TVARCHAR", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 4000, p_strBaseUrl));
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID,CONFIGDATANAME,TVARCHAR) VALUES ((SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE RECDATE = ? AND RANDOM = ?),'SERVICEKEY',?)";
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                t_oCommand.Parameters[1].NumericScale = 0;
                t_oCommand.Parameters[1].Precision = 16;
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("TVARCHAR", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 4000, p_strServiceKey));
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                // The LOGINID row is written only for a non-empty list. With no LOGINID row,
                // GetConfig returns a null list and the request methods report incomplete
                // settings.
                if (p_oListId != null && p_oListId.Count > 0)
                {
                    t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID,CONFIGDATANAME,TVARCHAR) VALUES ((SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE RECDATE = ? AND RANDOM = ?),'LOGINID',?)";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                    t_oCommand.Parameters[1].NumericScale = 0;
                    t_oCommand.Parameters[1].Precision = 16;
                    // The list is stored as JSON exactly as given, so every pwd must already be
                    // Base64 of the UTF-8 password, because readers decode it before use.
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("TVARCHAR", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 4000, Newtonsoft.Json.JsonConvert.SerializeObject(p_oListId)));
                    t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                }
                // The parameters are cleared whether or not the LOGINID insert ran; with nothing
                // appended the loop does nothing.
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                // The transaction is committed only after every statement has succeeded, so the
                // settings are never left half-written.
                if (t_iBeginTrans != 0) t_oConnection.CommitTrans();

                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("Afterbanks SetConfig error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                // Rollback runs only while the connection is still open and a transaction was
                // started, then the connection is closed before the exception is rethrown.
                if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    if (t_iBeginTrans != 0) t_oConnection.RollbackTrans();
                    t_oConnection.Close();
                }
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }
        }

        /// <summary>
        /// List Available Products
        /// </summary>
        /// <returns></returns>
        public AFTERBANKSPRODUCTSLIST ProductsList(string p_strSrvcName)
        {
            // Asks the service for the products of one subscription using its stored login,
            // sending products=GLOBAL and get_iban=1. The result has the same AFTERBANKSPRODUCTS
            // shape that ManageSrvcInfo stores.
            AFTERBANKSPRODUCTSLIST t_oProductList = new AFTERBANKSPRODUCTSLIST();
            String t_strData = "";
            String t_strUrl = "";
            String t_strKey = "";
            List<AfterBankId> t_oListId = new List<AfterBankId>();

            try
            {
                var t_oData = GetConfig();
                t_strUrl = t_oData.Item1;
                t_strKey = t_oData.Item2;
                t_oListId = t_oData.Item3;

                // Same settings check as AfterbanksV3Request: the URL, key and login list must be
                // present and the list must contain this service.
                if (t_strUrl == "" || t_strKey == "" || t_oListId == null || t_oListId.FindIndex(p => p.srvc == p_strSrvcName) == -1)
                {
                    throw new Exception("Afterbanks settings incomplete. Please check your configuration.");
                }
                // Same login rules and URL-encoded form body as in AfterbanksV3Request.
                t_strData = "servicekey=" + Uri.EscapeDataString(t_strKey) + "&service=" + Uri.EscapeDataString(p_strSrvcName) + "&user=" + Uri.EscapeDataString(t_oListId.Find(p => p.srvc == p_strSrvcName).usr) + "&pass=" + Uri.EscapeDataString(Encoding.UTF8.GetString(Convert.FromBase64String((t_oListId.Find(p => p.srvc == p_strSrvcName).pwd)))) + "&products=GLOBAL&get_iban=1";

                using (WebClientEx t_oWebClient = new WebClientEx())
                {
                    t_oWebClient.UseDefaultCredentials = true;
                    t_oWebClient.Timeout = 120000;
                    t_oWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded");
                    System.Net.Cache.RequestCachePolicy t_oPolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.CacheIfAvailable);
                    t_oWebClient.CachePolicy = t_oPolicy;

                    try
                    {
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} SendRequest -> Url=[{0}]", t_strUrl + "/V3/", DateTime.Now));
                        // The request goes to the same /V3/ endpoint as transaction requests; only
                        // the form fields differ.
                        string t_strResult = t_oWebClient.UploadString(t_strUrl + "/V3/", "POST", t_strData);
                        if (Debug) Console.WriteLine(string.Format("{2:HH:mm:ss.fffffff} GetResponse -> Url=[{0}], Data=[{1}]", t_strUrl + "/V3/", t_strResult, DateTime.Now));
                        try
                        {
                            // A bare JSON array reply is wrapped to bind to productslist; as in
                            // AfterbanksV3Request, a non-empty reply that fails to bind becomes
                            // the exception message.
                            t_oProductList = JsonConvert.DeserializeObject<AFTERBANKSPRODUCTSLIST>("{\"productslist\":" + t_strResult + "}");
                        }
                        catch (Exception t_oJsonException)
                        {
                            if (Debug) Console.WriteLine(string.Format("ProductsList -> DeserializeObject Json Exception=[{0}]", t_oJsonException.Message));
                            if (t_strResult != "")
                            {
                                throw new Exception(t_strResult);
                            }
                            else
                            {
                                throw t_oJsonException;
                            }
                        }
                    }
                    catch (System.Net.WebException t_oWebException)
                    {
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} ProductsList -> WebException=[{0}]", t_oWebException.Message, DateTime.Now));
                        // Only the WebException message is kept, so the status code and response
                        // body are lost.
                        throw new Exception(t_oWebException.Message);
                    }
                    catch (Exception e)
                    {
                        if (Debug) Console.WriteLine(string.Format("ProductsList -> Exception=[{0}]", e.Message));
                        throw e;
                    }
                }
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("SupportedBanks error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            return t_oProductList;
        }

        /// <summary>
        /// Request to get list of Bank supported by Afterbanks Webservice
        /// </summary>
        /// <returns></returns>
        public List<String> SupportedBanks()
        {
            // Lists the service names the remote service offers. It needs only the base URL and
            // service key, and the login list is neither read nor checked.
            List<String> t_oSupportedBanks = new List<string>();
            String t_strData = "";
            String t_strUrl = "";
            String t_strKey = "";
            List<AfterBankId> t_oListId = new List<AfterBankId>();

            try
            {
                var t_oData = GetConfig();
                t_strUrl = t_oData.Item1;
                t_strKey = t_oData.Item2;

                if (t_strUrl == "" || t_strKey == "")
                {
                    throw new Exception("Afterbanks settings incomplete. Please check your configuration.");
                }

                // The forms endpoint receives only the service key, with no user or password.
                t_strData = "servicekey=" + Uri.EscapeDataString(t_strKey);

                using (WebClientEx t_oWebClient = new WebClientEx())
                {
                    t_oWebClient.UseDefaultCredentials = true;
                    t_oWebClient.Timeout = 120000;
                    t_oWebClient.Headers.Add("Content-Type", "application/x-www-form-urlencoded");
                    System.Net.Cache.RequestCachePolicy t_oPolicy = new System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.CacheIfAvailable);
                    t_oWebClient.CachePolicy = t_oPolicy;

                    try
                    {
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} SendRequest -> Url=[{0}]", t_strUrl + "/V3/forms/", DateTime.Now));
                        string t_strResult = t_oWebClient.UploadString(t_strUrl + "/V3/forms/", "POST", t_strData);
                        if (Debug) Console.WriteLine(string.Format("{2:HH:mm:ss.fffffff} GetResponse -> Url=[{0}], Data=[{1}]", t_strUrl + "/V3/forms/", t_strResult, DateTime.Now));

                        // Unlike the other request methods, a reply that is not a JSON array fails
                        // here without putting the reply text in the message: the JSON error
                        // reaches the generic catch below.
                        AFTERBANKSFORMSLIST t_oAfterBanksFormsList = JsonConvert.DeserializeObject<AFTERBANKSFORMSLIST>("{\"formslist\":" + t_strResult + "}");
                        for (int i = 0; i < t_oAfterBanksFormsList.formslist.Count; i++)
                        {
                            // Each form's service name is added in reply order, and duplicates are
                            // kept.
                            t_oSupportedBanks.Add(t_oAfterBanksFormsList.formslist[i].service);
                        }
                    }
                    catch (System.Net.WebException t_oWebException)
                    {
                        if (Debug) Console.WriteLine(string.Format("{1:HH:mm:ss.fffffff} SupportedBanks -> WebException=[{0}]", t_oWebException.Message, DateTime.Now));
                        throw new Exception(t_oWebException.Message);
                    }
                    catch (Exception e)
                    {
                        if (Debug) Console.WriteLine(string.Format("SupportedBanks -> Exception=[{0}]", e.Message));
                        throw e;
                    }
                }
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("SupportedBanks error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            return t_oSupportedBanks;
        }

        /// <summary>
        /// Return list of Banks configured for Afterbanks
        /// </summary>
        /// <returns></returns>
        public List<String> ConfiguretedBanks()
        {
            // Returns the srvc of each stored login in stored order, without any HTTP call. The
            // URL and key must still be set, and an empty or missing login list counts as
            // incomplete.
            List<String> t_oConfiguredBanks = new List<string>();
            String t_strUrl = "";
            String t_strKey = "";
            List<AfterBankId> t_oListId = new List<AfterBankId>();

            try
            {
                var t_oData = GetConfig();
                t_strUrl = t_oData.Item1;
                t_strKey = t_oData.Item2;
                t_oListId = t_oData.Item3;

                if (t_strUrl == "" || t_strKey == "" || t_oListId == null || t_oListId.Count == 0)
                {
                    throw new Exception("Afterbanks settings incomplete. Please check your configuration.");
                }

                for (int i = 0; i < t_oListId.Count; i++)
                {
                    t_oConfiguredBanks.Add(t_oListId[i].srvc);
                }
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("SupportedBanks error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            return t_oConfiguredBanks;
        }

        /// <summary>
        /// Delete a Bank Subscription
        /// </summary>
        /// <param name="p_arrSrvcName"></param>
        public void SrvcDelete(string[] p_arrSrvcName)
        {
            // Deletes the ELTPOS 2 data rows named after each given subscription in one
            // transaction, so any failure rolls back every delete. The element row itself is kept,
            // an empty array commits nothing, and a name with no row deletes nothing.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Object t_oMissing = Type.Missing;
            int t_iBeginTrans = 0;

            try
            {
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;
                t_iBeginTrans = t_oConnection.BeginTrans();

                for (int i = 0; i < p_arrSrvcName.Length; i++)
                {
                    // The statement matches the data row by CONFIGDATANAME, the column in which
                    // ManageSrvcInfo stores the subscription name.
                    t_oCommand.CommandText = "DELETE FROM CYVOVOCONFIGELMNTDATA WHERE CONFIGELMNTID IN (SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'AFTERBANKS' AND ELTPOS = 2) AND CONFIGDATANAME = ?";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGDATANAME", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_arrSrvcName[i]));
                    t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    // Parameters are cleared on each pass so that each delete binds only its own
                    // name.
                    for (int j = t_oCommand.Parameters.Count - 1; j >= 0; j--)
                    {
                        t_oCommand.Parameters.Delete(j);
                    }
                }

                // Nothing is removed until this commit, and any error before it rolls back all the
                // names in the array.
                if (t_iBeginTrans != 0) t_oConnection.CommitTrans();

                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("Afterbanks SetConfig error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    if (t_iBeginTrans != 0) t_oConnection.RollbackTrans();
                    t_oConnection.Close();
                }
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }
        }

        /// <summary>
        /// Get product list for a specified subscription
        /// </summary>
        /// <param name="p_oProductList"></param>
        /// <param name="p_strSrvcName"></param>
        private void m_GetProductList(ref AFTERBANKSPRODUCTSLIST p_oProductList, string p_strSrvcName)
        {
            // Reads the stored product$iban list of one subscription into p_oProductList. A new
            // list is assigned first, so even when no row exists the caller ends up with an empty,
            // non-null list.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;

            try
            {
                p_oProductList.productslist = new List<AFTERBANKSPRODUCTS>();
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;

                //------------------------ SEARCH CONFIG INFORMATION IN DATABASE ---------------------------
                //------------------------- CONFIGURATION BASED ON PROVIDER TABLE --------------------------
                t_oCommand.CommandText = "SELECT TVARCHAR FROM CYVOVOCONFIGELMNTDATA WHERE CONFIGELMNTID IN (SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'AFTERBANKS' AND ELTPOS = 2) AND CONFIGDATANAME = ?";
                // The subscription name is bound as VARCHAR(50) to match CONFIGDATANAME.
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGDATANAME", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strSrvcName));
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                // The parameters are removed after Execute has produced the recordset, which is
                // read below.
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                // Only the first matching row is read; ManageSrvcInfo deletes before inserting, so
                // each name normally has one row.
                if (!t_Records.EOF)
                {
                    // Every entry must contain a '$'. An entry without one makes index 1 out of
                    // range, and the whole call fails. An empty list gives no product.
                    String[] t_arrProductList = ((string)t_Records["TVARCHAR"]).Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries);
                    for (int i = 0; i < t_arrProductList.Length; i++)
                    {
                        AFTERBANKSPRODUCTS t_oProducts = new AFTERBANKSPRODUCTS();
                        // Splitting "A1$XX12" on "$" gives product "A1" and IBAN "XX12", and "A1$"
                        // gives an empty IBAN. Parts after a second '$' are ignored.
                        String[] t_arrProductIban = t_arrProductList[i].Split(new string[] { "$" }, StringSplitOptions.None);
                        t_oProducts.product = t_arrProductIban[0];
                        t_oProducts.iban = t_arrProductIban[1];
                        p_oProductList.productslist.Add(t_oProducts);
                    }
                }

                t_Records.Close();
                t_Records = null;
                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("Afterbanks m_GetProductList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }
        }

        /// <summary>
        /// Set a new bank subscription
        /// </summary>
        /// <param name="p_oProductList"></param>
        /// <param name="p_strSrvcName"></param>
        public void ManageSrvcInfo(AFTERBANKSPRODUCTSLIST p_oProductList, string p_strSrvcName)
        {
            // Stores one subscription's products under the single ELTPOS 2 element, creating that
            // element on first use. Any existing row with the same name is replaced by deleting it
            // and then inserting, all in one transaction.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;
            int t_iBeginTrans = 0;
            DateTime t_dtDate = DateTime.Now;
            int t_iRandom;
            long t_lConfigElmntId = 0;

            Random t_oRandom = new Random();

            try
            {
                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;
                t_iBeginTrans = t_oConnection.BeginTrans();

                //------------------------ SEARCH CONFIG INFORMATION IN DATABASE ---------------------------
                //------------------------- CONFIGURATION BASED ON PROVIDER TABLE --------------------------
                t_oCommand.CommandText = "SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE PROVIDER = 'AFTERBANKS' AND ELTPOS = 2";
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                if (!t_Records.EOF)
                {
                    t_lConfigElmntId = (long)t_Records["CONFIGELMNTID"];
                }
                t_Records.Close();
                t_Records = null;

                // An id of 0 means no element was found, so one is created and then read back by
                // its RECDATE and RANDOM pair, the same way SetConfig does.
                if (t_lConfigElmntId == 0)
                {
                    // Next returns a value from 0 up to the hash minus 1, or 0 when the hash is 0;
                    // together with t_dtDate it is the only way to find the new row.
                    t_iRandom = t_oRandom.Next(t_oRandom.GetHashCode() & int.MaxValue);

                    t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNT (RECDATE,RANDOM,PROVIDER,ELTPOS) VALUES (?,?,'AFTERBANKS',2)";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                    t_oCommand.Parameters[1].NumericScale = 0;
                    t_oCommand.Parameters[1].Precision = 16;
                    t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        t_oCommand.Parameters.Delete(i);
                    }

                    // The freshly inserted element is read back because the insert does not return
                    // its id; if nothing matches, the id stays 0.
                    t_oCommand.CommandText = "SELECT CONFIGELMNTID FROM CYVOVOCONFIGELMNT WHERE RECDATE = ? AND RANDOM = ?";
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RECDATE", ADODB.DataTypeEnum.adDBTimeStamp, ADODB.ParameterDirectionEnum.adParamInput, 50, t_dtDate));
                    t_oCommand.Parameters.Append(t_oCommand.CreateParameter("RANDOM", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_iRandom));
                    t_oCommand.Parameters[1].NumericScale = 0;
                    t_oCommand.Parameters[1].Precision = 16;
                    t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                    for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                    {
                        t_oCommand.Parameters.Delete(i);
                    }
                    if (!t_Records.EOF)
                    {
                        t_lConfigElmntId = (long)t_Records["CONFIGELMNTID"];
                    }
                    t_Records.Close();
                    t_Records = null;
                }

                // Deleting first makes repeated calls for the same subscription leave exactly one
                // data row.
                t_oCommand.CommandText = "DELETE FROM CYVOVOCONFIGELMNTDATA WHERE CONFIGELMNTID = ? AND CONFIGDATANAME = ?";
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGELMNTID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_lConfigElmntId));
                // Parameter 0 is CONFIGELMNTID, sent as a whole number with scale 0 and precision
                // 16.
                t_oCommand.Parameters[0].NumericScale = 0;
                t_oCommand.Parameters[0].Precision = 16;
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGDATANAME", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strSrvcName));
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                String t_strProductIban = "";
                for (int i = 0; i < p_oProductList.productslist.Count; i++)
                {
                    // Builds the stored text: products A1/XX1 and B2/XX2 give "A1$XX1;B2$XX2".
                    // Product codes and IBANs must not contain ';' or '$', or the readers split
                    // them wrongly. An empty list stores "".
                    t_strProductIban += (t_strProductIban != "" ? ";" : "") + p_oProductList.productslist[i].product + "$" + p_oProductList.productslist[i].iban;
                }

                t_oCommand.CommandText = "INSERT INTO CYVOVOCONFIGELMNTDATA (CONFIGELMNTID,CONFIGDATANAME,TVARCHAR) VALUES (?,?,?)";
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGELMNTID", ADODB.DataTypeEnum.adNumeric, ADODB.ParameterDirectionEnum.adParamInput, 50, t_lConfigElmntId));
                t_oCommand.Parameters[0].NumericScale = 0;
                t_oCommand.Parameters[0].Precision = 16;
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("CONFIGDATANAME", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 50, p_strSrvcName));
                // The joined text must fit in 4000 characters, the size of the TVARCHAR parameter.
                t_oCommand.Parameters.Append(t_oCommand.CreateParameter("TVARCHAR", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 4000, t_strProductIban));
                t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                for (int i = t_oCommand.Parameters.Count - 1; i >= 0; i--)
                {
                    t_oCommand.Parameters.Delete(i);
                }

                if (t_iBeginTrans != 0) t_oConnection.CommitTrans();

                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("Afterbanks ManageSrvcInfo error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    if (t_iBeginTrans != 0) t_oConnection.RollbackTrans();
                    t_oConnection.Close();
                }
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }
        }

        /// <summary>
        /// Return Bank Subscription information
        /// </summary>
        /// <param name="p_oSrvcParams"></param>
        /// <param name="p_itotalRecords"></param>
        /// <returns></returns>
        public LISTDATASRVC SrvcList(SrvcParams p_oSrvcParams, ref int p_itotalRecords)
        {
            // Returns one page of subscriptions with their product codes, and sets p_itotalRecords
            // to the count of all subscriptions so the caller can page through them.
            Connection t_oConnection = new ADODB.Connection();
            Command t_oCommand = new ADODB.Command();
            Recordset t_Records = new Recordset();
            Object t_oMissing = Type.Missing;

            LISTDATASRVC t_oListDataSrvc = new LISTDATASRVC();

            String t_strOrderBy = "";
            String t_strWhere = "";
            String t_strQuery = "";

            try
            {
                t_oListDataSrvc.srvcs = new List<DATASRVC>();
                // The total is reset first, so a subscription-free database returns 0 with an
                // empty list.
                p_itotalRecords = 0;

                // Only the literal words DESC or ASC reach the SQL text, never the caller's
                // sortOrder string.
                String t_strSortOrder = String.Equals(p_oSrvcParams.sortOrder, "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
                if (p_oSrvcParams.sortedColumn == "SRVCNAME") { t_strOrderBy = "T.CONFIGDATANAME " + t_strSortOrder; }
                else { t_strOrderBy = "T.CONFIGDATANAME " + t_strSortOrder; }

                t_oConnection.Open(DsnFi, "", "", -1);
                t_oCommand.ActiveConnection = t_oConnection;

                // t_strWhere stays empty here, so String.Format returns the query unchanged and no
                // WHERE clause is ever appended.
                t_strQuery = "SELECT CYVOVOCONFIGELMNTDATA.CONFIGDATANAME, CYVOVOCONFIGELMNTDATA.TVARCHAR FROM CYVOVOCONFIGELMNT,CYVOVOCONFIGELMNTDATA WHERE CYVOVOCONFIGELMNT.PROVIDER = 'AFTERBANKS' AND CYVOVOCONFIGELMNT.CONFIGELMNTID = CYVOVOCONFIGELMNTDATA.CONFIGELMNTID AND CYVOVOCONFIGELMNT.ELTPOS = 2";
                // The count covers all subscriptions and ignores paging, so it can exceed the page
                // size.
                t_oCommand.CommandText = "SELECT COUNT(*) AS NB FROM (" + String.Format(t_strQuery, t_strWhere) + ") T " + (t_strWhere == "" ? "" : " WHERE " + t_strWhere);
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                if (!t_Records.EOF)
                {
                    p_itotalRecords = (int)t_Records["NB"];
                }
                t_Records.Close();
                t_Records = null;

                // ROW_NUMBER numbers the rows in the chosen order, and BETWEEN keeps one page:
                // currentPage 2 with pageSize 25 keeps rows 26 to 50. A pageSize of 0 gives an
                // empty range.
                t_oCommand.CommandText = "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY " + t_strOrderBy + ") SQLROWNUM, T.* from (" + t_strQuery + ") T " + (t_strWhere == "" ? "" : " WHERE " + t_strWhere) +
                    ") TAB  WHERE TAB.SQLROWNUM BETWEEN " + (((p_oSrvcParams.currentPage - 1) * p_oSrvcParams.pageSize) + 1) + " AND " + (p_oSrvcParams.currentPage * p_oSrvcParams.pageSize);
                t_Records = t_oCommand.Execute(out t_oMissing, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (!t_Records.EOF)
                {
                    DATASRVC t_oDataSrvc = new DATASRVC();

                    t_oDataSrvc.srvcname = t_Records["CONFIGDATANAME"];
                    t_oDataSrvc.products = new List<string>();
                    // Null or empty product text gives an empty products list and does not stop
                    // the listing.
                    if (!DBNull.Value.Equals(t_Records["TVARCHAR"]) && !String.IsNullOrEmpty(t_Records["TVARCHAR"]))
                    {
                        // Splitting with StringSplitOptions.None keeps empty entries, so the text
                        // must have no leading, trailing or doubled ';', because an empty entry
                        // has no '$' to cut at.
                        String[] t_arrProducts = ((string)t_Records["TVARCHAR"]).Split(new string[] { ";" }, StringSplitOptions.None);
                        for (int i = 0; i < t_arrProducts.Length; i++)
                        {
                            // Keeps the text before the first '$': "A1$XX1;B2$XX2" gives A1 and
                            // B2. An entry without '$' makes IndexOf return -1, and Substring then
                            // throws.
                            t_oDataSrvc.products.Add(t_arrProducts[i].Substring(0, t_arrProducts[i].IndexOf("$")));
                        }
                    }

                    // Rows are added in page order, because the outer query filters an already
                    // numbered result.
                    t_oListDataSrvc.srvcs.Add(t_oDataSrvc);
                    t_Records.MoveNext();
                }

                t_Records.Close();
                t_Records = null;
                t_oCommand = null;

                t_oConnection.Close();
                t_oConnection = null;
            }
            catch (Exception e)
            {
                if (Debug) Console.WriteLine("SrvcList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                throw new Exception(e.Message);
            }
            finally { if (t_oConnection != null && t_oConnection.State == (int)ObjectStateEnum.adStateOpen) t_oConnection.Close(); }

            // The list is returned only after the connection has been closed; on any error the
            // method throws instead of returning a partial page.
            return t_oListDataSrvc;
        }
    }
}

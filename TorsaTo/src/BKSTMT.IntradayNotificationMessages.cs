/*
 * Defines the request and response contracts for the BKSTMT service's REST methods that list
 * intraday details, read and save intraday options, and list consolidated and per-bank operation
 * notifications with their history. Each request carries an optional filter object plus paging,
 * sorting and count flags. DataAnnotations and EnsureElementInList attributes bound the values,
 * and SwaggerWcfProperty attributes supply the published descriptions and examples. Each response
 * carries an Erreur, a list of INTRASTMT or OPESTMT item types, a record count and, for the list
 * methods, string lists of filter values.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Web;
using System.Xml.Xsl;
using System.Net.Mail;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.ServiceModel.Web;
using System.IO.Compression;
using System.Linq;
using System.Linq.Expressions;
using System.Configuration;
using DTSCOMMONPAY;
using ZALDALIN;
using System.Security.Cryptography.X509Certificates;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using SwaggerWcf.Attributes;
using SwaggerWcf.Extensions;
using DevTrends.WCFDataAnnotations;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using DALLEMEX;
using System.Web.Configuration;
using System.Net.NetworkInformation;
using ConfigurationManager = System.Configuration.ConfigurationManager;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region REST intraday details list

        public partial class IntradayDetailsListFilter
        {

            #region Amount2

            /// <summary>
            /// Comparator for the second instructed amount. It accepts only "&lt;" or "&lt;=", so
            /// this pair can only set an upper limit, for example "&lt;=" with 4000.44.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Instructed Amount 2 type")]
            public string searchinstramount2type { get; set; }

            /// <summary>
            /// The amount is held as a string, so 4000.44 arrives as text. DataType(Currency) only
            /// marks the field as a currency and does not turn it into a decimal.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Instructed Amount 2")]
            public string searchinstramount2 { get; set; }

            #endregion

            #region Counter Value Amount 1

            /// <summary>
            /// Unlike the second-amount comparators, this one takes all five operators "=", "&lt;",
            /// "&lt;=", "&gt;" and "&gt;=". With searchcontramount2type it can describe a window,
            /// such as "&gt;" 2000.32 together with "&lt;" 4000.44.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "CounterValue Amount 1 type")]
            public string searchcontramount1type { get; set; }

            /// <summary>
            /// Lower or exact counter-value amount, given as text and paired with
            /// searchcontramount1type.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "CounterValue Amount 1")]
            public string searchcontramount1 { get; set; }

            #endregion

            #region Counter Value Amount 2

            /// <summary>
            /// Limited to "&lt;" or "&lt;=", like searchinstramount2type, so the second
            /// counter-value amount can only cap the range.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "CounterValue Amount 2 type")]
            public string searchcontramount2type { get; set; }

            /// <summary>
            /// Upper counter-value limit as text, read together with searchcontramount2type.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "CounterValue Amount 2")]
            public string searchcontramount2 { get; set; }

            #endregion

            #region Currency fields

            /// <summary>
            /// StringLength(3) sets only a maximum, so "US" or an empty string still pass. A null
            /// value also passes, because StringLength treats null as valid.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Transaction Amount Currency")]
            public string searchtrnamountcurr { get; set; }

            /// <summary>
            /// Same three-character cap as searchtrnamountcurr, applied to the instructed amount's
            /// currency.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Instructed Amount Currency")]
            public string searchinstramountcurr { get; set; }

            /// <summary>
            /// Same three-character cap, applied to the counter-value amount's currency.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "CounterValue Amount Currency")]
            public string searchcontramountcurr { get; set; }

            #endregion

        }

        // Data contract for Web service method IntradayDetailsList input
        public class IntradayDetailsListReq
        {
            /// <summary>
            /// Optional filter. When the request body leaves it out, the property stays null rather
            /// than holding an empty filter.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public IntradayDetailsListFilter filter { get; set; }

            /// <summary>
            /// Defaults to false because it is a bool with no initializer. Its Swagger description
            /// says true asks for the number of transactions.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// The default "" is itself one of the allowed values, so a request that omits
            /// sortedColumn still passes the list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "", "REFERENCE", "AMOUNT", "TYPE", "DESCRIPTION" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "REFERENCE", Required = false, Description = "Sorted column : REFERENCE, AMOUNT, TYPE, DESCRIPTION")]
            public string sortedColumn { get; set; } = "";

            /// <summary>
            /// Defaults to "DESC". Any other text than "ASC" or "DESC", including lower-case "asc",
            /// is outside the allowed list.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Range accepts 1 to 1000, and the default of 1000 sits at the top of it. A value of 0
            /// or 1001 fails validation.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number from 1 to 100000, defaulting to 1. For example, the third page of 100
            /// rows is pageSize 100 with currentPage 3.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        // Data contract for Web service method IntradayDetailsList output
        public class IntradayDetailsListRep
        {
            /// <summary>
            /// Error holder returned beside the data. These response classes use public fields
            /// instead of the attributed properties the request classes use.
            /// </summary>
            public Erreur error;
            /// <summary>
            /// Rows are typed as INTRASTMT.IntradayDetail, a type declared outside this class.
            /// </summary>
            public List<INTRASTMT.IntradayDetail> accountdetaillist;
            /// <summary>
            /// Count field matching the request's bGetCount flag.
            /// </summary>
            public int totalRecords;
        }

        // Data contract for Web service method IntradayOptionsGet output
        public class IntradayOptionsGetRep
        {
            /// <summary>
            /// Error holder for the options read.
            /// </summary>
            public Erreur error;
            /// <summary>
            /// Holds INTRASTMT.IntradayOption items, not the nested IntradayOption declared below.
            /// The read and save methods therefore use different option types.
            /// </summary>
            public List<INTRASTMT.IntradayOption> options;
            /// <summary>
            /// List of origin values returned alongside the options.
            /// </summary>
            public List<string> originlist;
            /// <summary>
            /// List of entity values returned alongside the options.
            /// </summary>
            public List<string> entitylist;
            /// <summary>
            /// List of bank values returned alongside the options.
            /// </summary>
            public List<string> banklist;
            /// <summary>
            /// A single string, not a list like the three fields above.
            /// </summary>
            public string types;
            /// <summary>
            /// Starts as true for every new instance and stays true unless it is explicitly set to
            /// false.
            /// </summary>
            public bool copyrights = true;
        }

        /// <summary>
        /// Name/value pair sent in IntradayOptionsSaveReq. The value is always text, so flags
        /// travel as "0" or "1" and filter settings travel as their raw string.
        /// </summary>
        public class IntradayOption
        {
            /// <summary>
            /// Required rejects null and, by DataAnnotations default, the empty string.
            /// EnsureElementInList then limits the name to the seven listed option keys, such as
            /// "DIRECTACCOUNT" or "TRNFILTYP".
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "SHOWBALANCEHELP", "DIRECTACCOUNT", "TRNFILENTITY", "TRNFILBANK", "TRNFILPERIODOPE", "TRNFILPERIODVAL", "TRNFILTYP" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "SHOWBALANCEHELP, DIRECTACCOUNT, TRNFILENTITY, TRNFILBANK, TRNFILPERIODOPE, TRNFILPERIODVAL, TRNFILTYP")]
            public string name { get; set; }

            /// <summary>
            /// Required, so an empty value is rejected even for a flag; a false flag must be sent
            /// as "0". A filter option carries its setting here instead of 0 or 1.
            /// </summary>
            [DataMember]
            [Required]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "0 for false, 1 for true or a value for filters")]
            public string value { get; set; } // 0 for false, 1 for true 
        }

        // Data contract for Web service method IntradayDetailsSave output
        public class IntradayOptionsSaveRep
        {
            /// <summary>
            /// Error holder for the save method; there is no data payload.
            /// </summary>
            public Erreur error;
        }

        // Data contract for Web service method IntradayDetailsSave input
        public class IntradayOptionsSaveReq
        {
            /// <summary>
            /// No validation attribute sits on the list itself, so an omitted list arrives as null.
            /// Each IntradayOption inside it carries its own Required and list checks.
            /// </summary>
            [DataMember]
            public List<IntradayOption> options { get; set; }
        }

        #endregion

        #region REST operation consolidate notifications

        /// <summary>
        /// Every field is optional, and each is either length-capped or limited to a fixed set of
        /// values. A null field passes its StringLength check.
        /// </summary>
        public class OperationConsolidatedNotificationsListFilter
        {
            #region Origin

            /// <summary>
            /// Capped at 128 characters, for example "SXA".
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            #endregion

            #region Bank

            /// <summary>
            /// Capped at 128 characters, for example "BNP".
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            #endregion

            #region Group

            /// <summary>
            /// Group code capped at 128 characters. This field exists here and not in the
            /// bank-notification filter.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "GRPSAGE", Required = false, Description = "Group")]
            public string group { get; set; }

            #endregion

            #region Credit indicator

            /// <summary>
            /// Accepts "0" or "1", plus the literal text "&lt;NONE&gt;" as a third allowed value.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            #endregion

            #region Account number

            /// <summary>
            /// Up to 34 characters. The description allows a partial number such as "30001" as well
            /// as a full account number.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            #endregion

            #region Account currency

            /// <summary>
            /// Account currency with the usual three-character maximum and no minimum.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            #endregion

            #region Bank name

            /// <summary>
            /// Bank description capped at 255 characters, the longest text limit in these filters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            #endregion

            #region Type

            /// <summary>
            /// MinimumLength equals the maximum, so a non-null type must be exactly 12 characters,
            /// for example "000500010000". A value of 11 or 13 characters fails, while null passes.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            #endregion

            #region With pending account status

            /// <summary>
            /// Only "0" or "1" is accepted. Words such as "true" are outside the list.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            #endregion

            #region With information account status

            /// <summary>
            /// Same "0"/"1" rule as withpendingstatus, applied to the information status.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            #endregion

        }

        // Data contract for Web service method OperationConsolidatedNotificationsList input
        public class OperationConsolidatedNotificationsListReq
        {
            /// <summary>
            /// Optional filter, null when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationConsolidatedNotificationsListFilter filter { get; set; }

            /// <summary>
            /// Defaults to false. Its description asks for the number of statements.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Defaults to false. Its description says true asks for the filter lists, which are
            /// the list fields of the response below.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Defaults to "GROUP", which is in the allowed list, so an omitted sort column passes.
            /// Unlike the intraday request, "" is not allowed here.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "GROUP", "ORIGIN", "NBACCOUNTS", "CREATIONDATE", "NBTYPE", "NBOPE", "TOTDEBIT", "TOTCREDIT", "CORRDOM" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "GROUP", Required = false, Description = "Sorted column : GROUP (default), ORIGIN, NBACCOUNTS, CREATIONDATE, NBTYPE, NBOPE, TOTDEBIT, TOTCREDIT, CORRDOM")]
            public string sortedColumn { get; set; } = "GROUP";

            /// <summary>
            /// Defaults to "DESC". Only "ASC" or "DESC" is accepted.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Same 1 to 1000 page-size range as the other list requests, defaulting to 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Same 1 to 100000 page-number range, defaulting to 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        // Data contract for Web service method OperationConsolidatedNotificationsList output
        public class OperationConsolidatedNotificationsListRep
        {
            /// <summary>
            /// Error holder for the consolidated list.
            /// </summary>
            public Erreur error;

            /// <summary>
            /// Items are OPESTMT.OperationConsolidatedNotification, a type declared outside this
            /// class.
            /// </summary>
            public List<OPESTMT.OperationConsolidatedNotification> operationnotificationlist;

            /// <summary>
            /// Count field matching the request's bGetCount flag.
            /// </summary>
            public int totalRecords;

            /// <summary>
            /// Origin values, one of the lists requested through bGetFiltersList.
            /// </summary>
            public List<string> originlist;

            /// <summary>
            /// Entity values.
            /// </summary>
            public List<string> entitylist;

            /// <summary>
            /// Bank values.
            /// </summary>
            public List<string> banklist;

            /// <summary>
            /// Group values. This list appears only in the consolidated response, since only this
            /// filter has a group field.
            /// </summary>
            public List<string> grouplist;
        }

        // Request filter for Web service method OperationConsolidatedNotificationsHisto input
        public class OperationConsolidatedNotificationsHistoFilter
        {
            #region Origin

            /// <summary>
            /// Required, so null or "" fails validation. Origin therefore must be given for a
            /// history request, whereas it is optional in the list filter.
            /// </summary>
            [DataMember]
            [Required]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            #endregion

            #region Group

            /// <summary>
            /// Also marked Required, so a missing or empty group fails validation like origin. It
            /// is capped at 128 characters.
            /// </summary>
            [DataMember]
            [Required]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "GRPSAGE", Required = false, Description = "Group")]
            public string group { get; set; }

            #endregion

            #region Creation date

            /// <summary>
            /// Dates are held as strings. DataType(DateTime) marks them without converting, and the
            /// description asks for yyyy-MM-dd.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Creation date from : yyyy-MM-dd for a date")]
            public string searchdatefrom { get; set; }

            /// <summary>
            /// Described as exclusive, so from "2020-11-19" to "2020-11-20" covers the single day
            /// of the 19th.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Creation date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            #endregion

            #region With pending account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            #endregion

            #region With information account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            #endregion
        }

        // Data contract for Web service method OperationConsolidatedNotificationsHisto input
        public class OperationConsolidatedNotificationsHistoReq
        {
            /// <summary>
            /// The filter object itself is not Required, so it may be null even though its origin
            /// and group fields are.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationConsolidatedNotificationsHistoFilter filter { get; set; }

            /// <summary>
            /// Defaults to false. Its description asks for the number of statements.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Page size 1 to 1000, defaulting to 1000. This request has no sort fields.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number 1 to 100000, defaulting to 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        // Data contract for Web service method OperationConsolidatedNotificationsHisto output
        public class OperationConsolidatedNotificationsHistoRep
        {
            /// <summary>
            /// Error holder for the consolidated history.
            /// </summary>
            public Erreur error;

            /// <summary>
            /// History rows are OPESTMT.OperationConsolidatedNotificationHisto, a separate type
            /// from the list rows.
            /// </summary>
            public List<OPESTMT.OperationConsolidatedNotificationHisto> operationnotificationlist;

            /// <summary>
            /// Count field matching bGetCount.
            /// </summary>
            public int totalRecords;
        }

        #endregion

        #region REST operation bank notifications

        /// <summary>
        /// Same fields and limits as the consolidated filter, except that it has neither group nor
        /// creditindicator.
        /// </summary>
        public class OperationBankNotificationsListFilter
        {
            #region Origin

            /// <summary>
            /// Capped at 128 characters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            #endregion

            #region Bank

            /// <summary>
            /// Capped at 128 characters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            #endregion

            #region Account number

            /// <summary>
            /// Exact or partial account number of at most 34 characters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            #endregion

            #region Account currency

            /// <summary>
            /// Three-character maximum for the account currency, with no minimum.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            #endregion

            #region Bank name

            /// <summary>
            /// Bank description of at most 255 characters.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            #endregion

            #region Type

            /// <summary>
            /// Exactly 12 characters when present, as in the consolidated filter; null passes.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            #endregion

            #region With pending account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            #endregion

            #region With information account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            #endregion

        }

        // Data contract for Web service method OperationBankNotificationsList input
        public class OperationBankNotificationsListReq
        {
            /// <summary>
            /// Optional filter, null when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationBankNotificationsListFilter filter { get; set; }

            /// <summary>
            /// Defaults to false.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Defaults to false. When true, the response's originlist, entitylist and banklist are
            /// meant to be filled.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Defaults to "BANK". The allowed columns swap the consolidated list's GROUP for BANK
            /// and LIBBANK.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "BANK", "LIBBANK", "ORIGIN", "NBACCOUNTS", "CREATIONDATE", "NBTYPE", "NBOPE", "TOTDEBIT", "TOTCREDIT", "CORRDOM" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BANK", Required = false, Description = "Sorted column : BANK (default), LIBBANK, ORIGIN, NBACCOUNTS, CREATIONDATE, NBTYPE, NBOPE, TOTDEBIT, TOTCREDIT, CORRDOM")]
            public string sortedColumn { get; set; } = "BANK";

            /// <summary>
            /// Defaults to "DESC". Only "ASC" or "DESC" is accepted.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Page size 1 to 1000, defaulting to 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number 1 to 100000, defaulting to 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        // Data contract for Web service method OperationBankNotificationsList output
        public class OperationBankNotificationsListRep
        {
            /// <summary>
            /// Error holder for the bank list.
            /// </summary>
            public Erreur error;

            /// <summary>
            /// Items are OPESTMT.OperationBankNotification.
            /// </summary>
            public List<OPESTMT.OperationBankNotification> operationnotificationlist;

            /// <summary>
            /// Count field matching bGetCount.
            /// </summary>
            public int totalRecords;

            /// <summary>
            /// Origin filter values.
            /// </summary>
            public List<string> originlist;

            /// <summary>
            /// Entity filter values.
            /// </summary>
            public List<string> entitylist;

            /// <summary>
            /// Bank filter values. There is no grouplist here.
            /// </summary>
            public List<string> banklist;
        }

        // Request filter for Web service method OperationBankNotificationsHisto input
        public class OperationBankNotificationsHistoFilter
        {
            #region Origin

            /// <summary>
            /// Required, so null or "" fails validation.
            /// </summary>
            [DataMember]
            [Required]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            #endregion

            #region Bank

            /// <summary>
            /// Required, so a history request must name the bank as well as the origin.
            /// </summary>
            [DataMember]
            [Required]
            [System.ComponentModel.DataAnnotations.StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = true, Description = "Bank")]
            public string bank { get; set; }

            #endregion

            #region Account currency

            /// <summary>
            /// Required and capped at three characters, so "" fails validation and "EURO" fails
            /// length.
            /// </summary>
            [DataMember]
            [Required]
            [System.ComponentModel.DataAnnotations.StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr { get; set; }

            #endregion

            #region Creation date

            /// <summary>
            /// yyyy-MM-dd text marked as DateTime but not converted.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Creation date from : yyyy-MM-dd for a date")]
            public string searchdatefrom { get; set; }

            /// <summary>
            /// Exclusive end date, so from "2020-11-19" to "2020-11-20" covers one day.
            /// </summary>
            [DataMember]
            [System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Creation date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            #endregion

            #region With pending account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            #endregion

            #region With information account status

            /// <summary>
            /// Only "0" or "1".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            #endregion
        }

        // Data contract for Web service method OperationBankNotificationsHisto input
        public class OperationBankNotificationsHistoReq
        {
            /// <summary>
            /// The filter may be null even though origin, bank and accountcurr are Required inside
            /// it.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationBankNotificationsHistoFilter filter { get; set; }

            /// <summary>
            /// Defaults to false.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Page size 1 to 1000, defaulting to 1000. This request has no sorting fields.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number 1 to 100000, defaulting to 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        #endregion
    }
}

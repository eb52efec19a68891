/*
 * Declares the request, filter and response classes for three operation-notification queries
 * (types, list and history), a response for bank-notification history, and a transaction-list
 * filter, all nested in the partial BKSTMT class. Each request class carries paging, a bGetCount
 * flag and a nested filter object. Each response class pairs an Erreur with totalRecords and a
 * result list. Validation is declared entirely through attributes: Range, Required and
 * StringLength from DataAnnotations, plus EnsureElementInList value lists, while
 * SwaggerWcfProperty supplies examples and descriptions for the API documentation. There are no
 * methods, so the classes share no state and need no call order.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO.Compression;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel.Activation;
using System.Xml.Serialization;
using System.ServiceModel.Channels;
using System.ServiceModel.Web;
using System.Security.Cryptography;
using DevTrends.WCFDataAnnotations;
using System.ServiceModel;
using DALLEMEX;
using static DALLEMEX.OPESTMT;
using SwaggerWcf.Attributes;


namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        /// <summary>
        /// Request for the types query. The initializers set pageSize to 1000 and currentPage to 1,
        /// which match the defaults named in the Swagger descriptions.
        /// </summary>
        public class OperationNotificationsTypesReq
        {
            /// <summary>
            /// Plain bool, so it is false unless the client sets it.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// The property has no Required attribute, so the attributes alone do not reject a
            /// request with no filter; the filter type declares its own rules.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationNotificationsTypesFilter filter { get; set; }

            /// <summary>
            /// Range is inclusive: 1 and 1000 pass, while 0 or 1001 fail with 'Value for pageSize
            /// must be between 1 and 1000.', because {0} takes the member name and {1} and {2} take
            /// the bounds.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Same inclusive check with bounds 1 and 100000; the initializer value 1 sits exactly
            /// on the lower bound.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }
        /// <summary>
        /// Criteria for the types query. origin, account, accountcurr and creationdate are all
        /// Required, so this filter always names one account, its currency and one creation date;
        /// type and the two status flags are optional.
        /// </summary>
        public class OperationNotificationsTypesFilter
        {
            /// <summary>
            /// Required on a string rejects null and, because AllowEmptyStrings stays false, also
            /// empty or whitespace-only text; StringLength then caps the value at 128 characters.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage ="The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            [DataMember]
            [Required]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "10107004710034071228731", Required = true, Description = "Account number")]
            public string account { get; set; }

            /// <summary>
            /// The maximum is 3 characters with no minimum, so a one- or two-letter value passes
            /// these attributes.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// The date is kept as a string. DataType only tags it as a date-time and does not
            /// parse it, so these attributes do not check the yyyy-MM-dd shape given in the
            /// description; Required still rejects null or blank text.
            /// </summary>
            [DataMember]
            [Required]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = true, Description = "Creation date : yyyy-MM-dd for a date")]
            public string creationdate { get; set; }

            /// <summary>
            /// A MinimumLength equal to the maximum makes this an exact-length check: a
            /// 12-character value such as 000500010000 passes and an 11-character one fails, while
            /// null passes because StringLength accepts null.
            /// </summary>
            [DataMember]
            [StringLength(12, MinimumLength = 12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            /// <summary>
            /// The accepted values are the strings '0' and '1', not a bool, so values such as
            /// 'true' or 'yes' are not on the list.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            /// <summary>
            /// Uses the same '0'/'1' list as the pending flag; unlike that flag, its description
            /// names no default.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }
        }
        /// <summary>
        /// Response for the types query. Unlike the request classes, its members are public fields
        /// with no DataMember or Swagger attributes.
        /// </summary>
        public class OperationNotificationsTypesRep
        {
            public Erreur error;

            public int totalRecords;

            public List<OperationNotificationType> operationnotificationlist;
        }
        /// <summary>
        /// Request for the notification list. Besides paging and the count flag, it adds
        /// bGetFiltersList, a sort column and a sort order. No member of its filter is Required,
        /// unlike the types and history filters.
        /// </summary>
        public class OperationNotificationsListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Independent of bGetCount, and both default to false. The response type has
            /// originlist, entitylist and banklist fields next to the notification list.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationNotificationsListFilter filter { get; set; }

            /// <summary>
            /// A list of ten allowed column names. The initializer 'ACCOUNT' is on the list, so an
            /// untouched request already holds an allowed value.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ACCOUNT", "DESCRIPTION", "ENTITY", "BANK", "CREATIONDATE", "NBTYPE", "NBOPE", "TOTDEBIT", "TOTCREDIT", "CORRDOM" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), DESCRIPTION, ENTITY, BANK, CREATIONDATE, NBTYPE, NBOPE, TOTDEBIT, TOTCREDIT, CORRDOM")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            /// <summary>
            /// The initializer is 'DESC', which matches the default named in the description even
            /// though the Swagger example shows 'ASC'. Only these two upper-case tokens are listed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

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
        /// Every criterion here is optional. With no Required attribute, null properties pass the
        /// length and exact-length checks, and the text fields only have their length capped.
        /// </summary>
        public class OperationNotificationsListFilter
        {
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "FABRIKAM", Required = false, Description = "Entity")]
            public string entity { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "GRPFABRIKAM", Required = false, Description = "Group")]
            public string group { get; set; }

            /// <summary>
            /// Capped at 34 characters. The description allows an exact or partial account number,
            /// so a short prefix such as the example '30001' is within the rules.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP FABRIKAM Account", Required = false, Description = "Account description")]
            public string libaccount { get; set; }

            /// <summary>
            /// Same exact 12-character rule as the type field in the types filter.
            /// </summary>
            [DataMember]
            [StringLength(12, MinimumLength = 12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            /// <summary>
            /// The first creation-date condition accepts any of the five comparison operators and
            /// is paired with searchdate1.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Creation date 1 type")]
            public string searchdate1type { get; set; }

            /// <summary>
            /// An unparsed date string, like the other DataType.DateTime fields; the attribute does
            /// not check its format.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Creation date 1")]
            public string searchdate1 { get; set; }

            /// <summary>
            /// The second condition accepts only '&lt;' or '&lt;=', so it can express only an upper
            /// bound. A pair such as '&gt;' 2020-11-19 with '&lt;=' 2020-11-20 fits both lists,
            /// while '&gt;=' in this slot is refused.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Creation date 2 type")]
            public string searchdate2type { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Creation date 2")]
            public string searchdate2 { get; set; }
        }
        /// <summary>
        /// Response for the list query. Besides the error, the count and the notification list, it
        /// has three string lists for origins, entities and banks, named like the filter fields
        /// origin, entity and bank.
        /// </summary>
        public class OperationNotificationsListRep
        {
            public Erreur error;

            public int totalRecords;

            public List<OperationNotification> operationnotificationlist;

            public List<string> originlist;
            public List<string> entitylist;
            public List<string> banklist;
        }
        /// <summary>
        /// Request for the history query. Paging comes first here, but the members and their rules
        /// match the types request.
        /// </summary>
        public class OperationNotificationsHistoReq
        {
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationNotificationsHistoFilter filter { get; set; }
        }
        /// <summary>
        /// History criteria. origin, account and accountcurr are Required, as in the types filter,
        /// but the creation date is optional and given as a from/to pair instead of a single
        /// required date.
        /// </summary>
        public class OperationNotificationsHistoFilter
        {
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage ="The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            [DataMember]
            [Required]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "10107004710034071228731", Required = true, Description = "Account number")]
            public string account { get; set; }

            [DataMember]
            [Required]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Creation date from : yyyy-MM-dd for a date")]
            public string searchdatefrom { get; set; }

            /// <summary>
            /// Both ends are optional, unparsed strings. According to the descriptions, 'from' is
            /// included and 'to' is excluded, so from 2020-11-19 to 2020-11-20 covers only the day
            /// 2020-11-19.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Creation date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }
        }
        /// <summary>
        /// History response whose list holds OperationNotificationHisto entries.
        /// </summary>
        public class OperationNotificationsHistoRep
        {
            public Erreur error;

            public int totalRecords;

            public List<OperationNotificationHisto> operationnotificationlist;
        }
        /// <summary>
        /// Same three-member shape as the history response, but its list holds
        /// OperationBankNotificationHisto entries.
        /// </summary>
        public class OperationBankNotificationsHistoRep
        {
            public Erreur error;

            public int totalRecords;

            public List<OperationBankNotificationHisto> operationnotificationlist;
        }
        public partial class OperationTransactionsListFilter
        {
            /// <summary>
            /// Transaction-list criteria. No member is Required, so as far as these attributes go
            /// each one may be left null; the text and identifier fields only have their length
            /// capped.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "FABRIKAM", Required = false, Description = "Entity")]
            public string entity { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// The list adds '&lt;NONE&gt;' to '0' (debtor) and '1' (creditor), although the
            /// description mentions only the two digits.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// The status must be one of the three upper-case tokens BOOK, PDNG or INFO. It is a
            /// separate field from the two '0'/'1' status flags that follow.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "BOOK", "PDNG", "INFO" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BOOK", Required = false, Description = "Status : BOOK, PDNG or INFO")]
            public string status { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With pending status : 1 for true or 0 for false (default)")]
            public string withpendingstatus { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "With information status : 1 for true or 0 for false")]
            public string withinfostatus { get; set; }

            /// <summary>
            /// Same exact 12-character rule as the other type fields; a null value passes.
            /// </summary>
            [DataMember]
            [StringLength(12, MinimumLength = 12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Plain bool with an initializer, so it is true when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Operation in filter must match exactly : true (default) or false")]
            public bool bMatchExactAccount { get; set; } = true;

            /// <summary>
            /// Bank description, capped at 255 characters like libaccount in the list filter.
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            /// <summary>
            /// Booking-date window. According to the descriptions, 'from' is included and 'to' is
            /// excluded; both values are unparsed strings.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Booking date from : yyyy-MM-dd for a date")]
            public string searchbookingdatefrom { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Booking date to (excluded) : yyyy-MM-dd for a date")]
            public string searchbookingdateto { get; set; }

            /// <summary>
            /// A second window over the statement creation date, separate from the booking-date
            /// pair and following the same included/excluded rule.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Statement creation date from : yyyy-MM-dd for a date")]
            public string searchcreationdatefrom { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Statement creation date to (excluded) : yyyy-MM-dd for a date")]
            public string searchcreationdateto { get; set; }

            /// <summary>
            /// The amount conditions follow the same pattern as the date pair in the list filter:
            /// the first slot takes any of five operators, the second only '&lt;' or '&lt;='.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Amount 1 type")]
            public string searchamount1type { get; set; }

            /// <summary>
            /// The amount is a string. DataType.Currency is only a tag and does not parse the
            /// value; the example is negative, and no attribute restricts the sign or the number of
            /// decimals.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "-2000.32", Required = false, Description = "Amount 1")]
            public string searchamount1 { get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string searchamount2type { get; set; }

            /// <summary>
            /// With '&gt;' -2000.32 in the first slot and '&lt;=' 4000.54 here, both operators are
            /// on their lists and the pair states a bounded amount range.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string searchamount2 { get; set; }

            /// <summary>
            /// This field and each search field after it share a 35-character cap, and each is
            /// described as an exact or partial match.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "01", Required = false, Description = "Exact or partial Bank transaction code")]
            public string searchdescription { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "XCW-723132Z", Required = false, Description = "Exact or partial Reference")]
            public string searchreference { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "0001", Required = false, Description = "Exact or partial Check number")]
            public string searchchecknum { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "INSTRID", Required = false, Description = "Exact or partial Instruction Id")]
            public string searchinstrid { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ENDID", Required = false, Description = "Exact or partial EndToEnd Id")]
            public string searchendid { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "TRNID", Required = false, Description = "Exact or partial Transaction Id")]
            public string searchtrnid { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "REMREF", Required = false, Description = "Exact or partial Batch Reference")]
            public string searchpayinfoid { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BKREF", Required = false, Description = "Exact or partial Bank Reference")]
            public string searchaccsrvref { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "MDTEID", Required = false, Description = "Exact or partial Mandate Id")]
            public string searchmdteid { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "DEBNAME", Required = false, Description = "Exact or partial Debtor Name")]
            public string searchdebname { get; set; }

            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "CREDNAME", Required = false, Description = "Exact or partial Creditor Name")]
            public string searchcredname { get; set; }
        }
    }
}

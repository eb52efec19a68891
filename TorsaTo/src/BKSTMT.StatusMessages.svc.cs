/*
 * Declares the request and reply contracts that the bank statement service exchanges for three
 * status listings (files, remittances, transactions) and for a status options lookup, all nested
 * in the partial BKSTMT class. Each listing request carries paging, sorting and a bGetFiltersList
 * flag. The remittance and transaction requests also carry a bGetCount flag and a separate filter
 * object whose properties are optional match criteria. Validation attributes declare the allowed
 * values, maximum lengths and numeric ranges, and the Swagger attributes publish the same rules in
 * the API description. Each reply pairs an Erreur with a result list, a record count and two
 * string lists named for origins and banks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using DALLEMEX;
using static DALLEMEX.STATUSSTMT;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;


namespace TorsaTo
{
    /// <summary>
    /// Bank account statements service
    /// </summary>
    public partial class BKSTMT : IBKSTMT
    {
        public partial class StatusFilesListReq
        {
            /// <summary>
            /// Request for the status files listing. Unlike the remittance and transaction
            /// requests, it has no filter object and no count flag. Being a plain bool,
            /// bGetFiltersList is false whenever it is not supplied.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }
            /// <summary>
            /// The list check accepts exactly seven column names. BANK is also the initializer
            /// value, so an instance built without setting this property sorts by bank.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "BANK", "LIBBANK", "ORIGIN", "MSGID", "REFERENCE", "STATUS", "STATUSDATE" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BANK", Required = false, Description = "Sorted column : BANK (default), LIBBANK, ORIGIN, MSGID, REFERENCE, STATUS, STATUSDATE")]
            public string sortedColumn { get; set; } = "BANK";
            /// <summary>
            /// Only ASC or DESC pass the list check. The initializer makes DESC the default, which
            /// matches the Swagger description even though the Swagger example shows ASC.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            /// <summary>
            /// Range is inclusive at both ends, so 1 and 1000 pass while 0 or 1001 fail. A failure
            /// gives a message such as "Value for pageSize must be between 1 and 1000." The
            /// initializer picks the largest allowed page size.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            /// <summary>
            /// Pages are numbered from 1, not 0. Any value from 1 to 100000 inclusive passes, and
            /// the initializer starts at the first page.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply for the status files listing, built from public fields rather than properties. The
        /// Erreur and the three lists stay null unless the code that builds the reply assigns them.
        /// </summary>
        public class StatusFilesListRep
        {
            public Erreur error;
            public List<StatusFile> statusfilelist;
            /// <summary>
            /// Starts at 0, so a reply whose count was never filled reports zero records.
            /// </summary>
            public int totalRecords = 0;
            /// <summary>
            /// originlist and banklist are separate from the result rows and remain null when not
            /// assigned.
            /// </summary>
            public List<String> originlist;
            public List<String> banklist;
        }

        /// <summary>
        /// Optional criteria for the remittance listing. Every property except laststatus starts
        /// null, so a fresh filter constrains nothing until fields are set. StringLength only
        /// checks a maximum and accepts null, which means an unset field never fails a length
        /// check.
        /// </summary>
        public class StatusRemittancesListFilter
        {
            /// <summary>
            /// Kept as a string of at most 16 characters, although the example value is numeric.
            /// </summary>
            [DataMember]
            [StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "12", Required = false, Description = "Internal message identification")]
            public string idmes { get; set; } = null;
            /// <summary>
            /// Origin code, up to 128 characters.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; } = null;
            /// <summary>
            /// Bank code, up to 128 characters. It has the same limit as origin.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; } = null;
            /// <summary>
            /// Bank label, which allows a longer text of up to 255 characters.
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Exact or partial bank description")]
            public string libbank { get; set; } = null;
            /// <summary>
            /// Limited to 34 characters. The description allows a partial number, such as the
            /// five-digit example.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; } = null;
            /// <summary>
            /// Remittance identifier, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BO-20130", Required = false, Description = "Exact or partial original remittance identification")]
            public string remid { get; set; } = null;
            /// <summary>
            /// Must be one of eight status codes when set. The Swagger description lists the same
            /// eight codes.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ACCP", "ACSP", "ACTC", "ACWC", "PART", "PDNG", "RCVD", "RJCT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCP", Required = false, Description = "Status : ACCP, ACSP, ACTC, ACWC, PART, PDNG, RCVD, RJCT")]
            public string status { get; set; } = null;
            /// <summary>
            /// Comparison applied with amount1. Five operators are accepted: =, &lt;, &lt;=, &gt;
            /// and &gt;=.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Amount 1 type")]
            public string amount1type { get; set; } = null;
            /// <summary>
            /// The amount travels as a string. DataType(Currency) marks the kind of value, but its
            /// base check does not reject malformed text, so a value like "12x" is not caught by
            /// this attribute.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Amount 1")]
            public string amount1 { get; set; } = null;
            /// <summary>
            /// Only &lt; and &lt;= are accepted here, so the second amount can only act as an upper
            /// limit. For example, amount1type "&gt;" with 2000.32 and amount2type "&lt;=" with
            /// 4000.54 describes a band between the two amounts.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string amount2type { get; set; } = null;
            /// <summary>
            /// Also a string. As with amount1, the DataType attribute does not parse it.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string amount2 { get; set; } = null;
            /// <summary>
            /// A date string, described as yyyy-MM-dd. DataType.DateTime marks it but does not
            /// convert or reject the text.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Status date from : yyyy-MM-dd for a date")]
            public string statusdatefrom { get; set; } = null;
            /// <summary>
            /// The description marks this bound as excluded. Selecting the single day 2020-11-19
            /// therefore takes from 2020-11-19 to 2020-11-20, as the two examples show.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Status date to (excluded) : yyyy-MM-dd for a date")]
            public string statusdateto { get; set; } = null;
            /// <summary>
            /// Execution date start, following the same string format as statusdatefrom.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date from : yyyy-MM-dd for a date")]
            public string execdatefrom { get; set; } = null;
            /// <summary>
            /// Exclusive end of the execution date window, paired with execdatefrom in the same way
            /// as the status dates.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Execution date to (excluded) : yyyy-MM-dd for a date")]
            public string execdateto { get; set; } = null;
            /// <summary>
            /// Limited to 105 characters.
            /// </summary>
            [DataMember]
            [StringLength(105, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ULTIMATE", Required = false, Description = "Exact or partial ultimate")]
            public string idultimate { get; set; } = null;
            /// <summary>
            /// Also limited to 105 characters. Its Swagger description repeats the text used for
            /// idultimate.
            /// </summary>
            [DataMember]
            [StringLength(105, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ACCOWNER", Required = false, Description = "Exact or partial ultimate")]
            public string accountowner { get; set; } = null;
            /// <summary>
            /// Status origin text, up to 140 characters.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ORIGIN", Required = false, Description = "Exact or partial origin")]
            public string statusorigin { get; set; } = null;
            /// <summary>
            /// Status information text, up to 140 characters.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "INFOS", Required = false, Description = "Exact or partial informations")]
            public string statusinfos { get; set; } = null;
            /// <summary>
            /// A string flag rather than a bool. Only "0" or "1" pass, and the initializer "0" is
            /// the only non-null default in this filter.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Get only last status : 0 (default) for FALSE, 1 for TRUE")]
            public string laststatus { get; set; } = "0";
        }

        /// <summary>
        /// Request for the remittance listing. filter has no initializer, so it is null when the
        /// caller does not send one.
        /// </summary>
        public class StatusRemittancesListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public StatusRemittancesListFilter filter { get; set; }
            /// <summary>
            /// Plain bool, false when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }
            /// <summary>
            /// Plain bool, false when omitted. It is the same flag as on the status files request.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }
            /// <summary>
            /// Ten sortable columns. The list includes REMID, whereas the transaction request
            /// accepts TRNID in that position.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "BANK", "LIBBANK", "ORIGIN", "REMID", "ACCOUNT", "ACCOUNTOWNER", "STATUS", "STATUSDATE", "EXECDATE", "AMOUNT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BANK", Required = false, Description = "Sorted column : BANK (default), LIBBANK, ORIGIN, REMID, ACCOUNT, ACCOUNTOWNER, STATUS, STATUSDATE, EXECDATE, AMOUNT")]
            public string sortedColumn { get; set; } = "BANK";
            /// <summary>
            /// Same ASC/DESC rule and DESC default as the other requests.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            /// <summary>
            /// Inclusive range from 1 to 1000, defaulting to 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            /// <summary>
            /// Inclusive range from 1 to 100000, starting at page 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply for the remittance listing. It has the same shape as the files reply, with a
        /// remittance result list.
        /// </summary>
        public class StatusRemittancesListRep
        {
            public Erreur error;
            public List<StatusRemittance> statusremittancelist;
            /// <summary>
            /// Zero until assigned.
            /// </summary>
            public int totalRecords = 0;
            public List<String> originlist;
            public List<String> banklist;
        }

        /// <summary>
        /// Optional criteria for the transaction listing, all starting null. It adds remittance and
        /// transaction identifiers, mandate, debtor and creditor fields. It has no laststatus or
        /// statusinfos, so neither can be filtered here.
        /// </summary>
        public class StatusTransactionsListFilter
        {
            [DataMember]
            [StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "12", Required = false, Description = "Internal message identification")]
            public string idmes { get; set; } = null;
            /// <summary>
            /// Internal remittance identifier, limited to 16 characters like idmes.
            /// </summary>
            [DataMember]
            [StringLength(16, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "12", Required = false, Description = "Internal remittance identification")]
            public string idrem { get; set; } = null;
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; } = null;
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; } = null;
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Exact or partial bank description")]
            public string libbank { get; set; } = null;
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; } = null;
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BO-20130", Required = false, Description = "Exact or partial original remittance identification")]
            public string remid { get; set; } = null;
            /// <summary>
            /// Transaction identifier, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BO-20135", Required = false, Description = "Exact or partial original transaction identification")]
            public string trnid { get; set; } = null;
            /// <summary>
            /// Free text of up to 175 characters.
            /// </summary>
            [DataMember]
            [StringLength(175, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Description", Required = false, Description = "Exact or partial description")]
            public string description { get; set; } = null;
            /// <summary>
            /// Same eight status codes as the remittance filter.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ACCP", "ACSP", "ACTC", "ACWC", "PART", "PDNG", "RCVD", "RJCT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCP", Required = false, Description = "Status : ACCP, ACSP, ACTC, ACWC, PART, PDNG, RCVD, RJCT")]
            public string status { get; set; } = null;
            /// <summary>
            /// Same five operators as the remittance filter's amount1type.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Amount 1 type")]
            public string amount1type { get; set; } = null;
            /// <summary>
            /// String amount, not parsed by its DataType attribute.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Amount 1")]
            public string amount1 { get; set; } = null;
            /// <summary>
            /// Restricted to &lt; or &lt;=, as in the remittance filter.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string amount2type { get; set; } = null;
            /// <summary>
            /// String amount, not parsed by its DataType attribute.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string amount2 { get; set; } = null;
            /// <summary>
            /// Date string, yyyy-MM-dd as described.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Status date from : yyyy-MM-dd for a date")]
            public string statusdatefrom { get; set; } = null;
            /// <summary>
            /// Excluded upper bound for the status date, as in the remittance filter.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Status date to (excluded) : yyyy-MM-dd for a date")]
            public string statusdateto { get; set; } = null;
            /// <summary>
            /// Execution date start, kept as a string.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Execution date from : yyyy-MM-dd for a date")]
            public string execdatefrom { get; set; } = null;
            /// <summary>
            /// Excluded upper bound for the execution date.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Execution date to (excluded) : yyyy-MM-dd for a date")]
            public string execdateto { get; set; } = null;
            /// <summary>
            /// Up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Bank reference", Required = false, Description = "Exact or partial bank reference")]
            public string accsrvref { get; set; } = null;
            /// <summary>
            /// Up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Creditor id", Required = false, Description = "Exact or partial creditor id")]
            public string credschid { get; set; } = null;
            /// <summary>
            /// Up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Mandate id", Required = false, Description = "Exact or partial mandate id")]
            public string mdteid { get; set; } = null;
            /// <summary>
            /// Up to 35 characters. Its example text repeats the mandate example.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Mandate id", Required = false, Description = "Exact or partial status id")]
            public string statusid { get; set; } = null;
            /// <summary>
            /// Up to 35 characters, matching credschid.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Original Creditor id", Required = false, Description = "Exact or partial original creditor id")]
            public string origcredschid { get; set; } = null;
            /// <summary>
            /// Up to 35 characters, matching mdteid.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Original mandate id", Required = false, Description = "Exact or partial original mandate id")]
            public string origmdteid { get; set; } = null;
            /// <summary>
            /// Name fields on the debtor side allow up to 140 characters.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Ultimate debtor name", Required = false, Description = "Exact or partial ultimate debtor name")]
            public string ultdebname { get; set; } = null;
            /// <summary>
            /// Up to 140 characters.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Debtor name", Required = false, Description = "Exact or partial debtor name")]
            public string debname { get; set; } = null;
            /// <summary>
            /// Limited to 34 characters. The 27-character example fits, and a shorter fragment is
            /// allowed as a partial match.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "FR7630056000010000000000164", Required = false, Description = "Exact or partial debtor IBAN")]
            public string debiban { get; set; } = null;
            /// <summary>
            /// Limited to 11 characters. The example uses all 11.
            /// </summary>
            [DataMember]
            [StringLength(11, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNPAFRPPXXX", Required = false, Description = "Exact or partial debtor agent id")]
            public string debagid { get; set; } = null;
            /// <summary>
            /// Name fields on the creditor side allow up to 140 characters, the same as on the
            /// debtor side.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Ultimate creditor name", Required = false, Description = "Exact or partial ultimate creditor name")]
            public string ultcredname { get; set; } = null;
            /// <summary>
            /// Up to 140 characters.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Creditor name", Required = false, Description = "Exact or partial creditor name")]
            public string credname { get; set; } = null;
            /// <summary>
            /// Same 34-character limit as debiban.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "FR7630056000010000000000164", Required = false, Description = "Exact or partial creditor IBAN")]
            public string crediban { get; set; } = null;
            /// <summary>
            /// Same 11-character limit as debagid.
            /// </summary>
            [DataMember]
            [StringLength(11, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNPAFRPPXXX", Required = false, Description = "Exact or partial creditor agent id")]
            public string credagid { get; set; } = null;
            /// <summary>
            /// Up to 140 characters, as in the remittance filter.
            /// </summary>
            [DataMember]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "ORIGIN", Required = false, Description = "Exact or partial origin")]
            public string statusorigin { get; set; } = null;
        }

        /// <summary>
        /// Request for the transaction listing. As with remittances, filter is null unless it is
        /// supplied.
        /// </summary>
        public class StatusTransactionsListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public StatusTransactionsListFilter filter { get; set; }
            /// <summary>
            /// Plain bool, false when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }
            /// <summary>
            /// Plain bool, false when omitted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }
            /// <summary>
            /// Same ten-column pattern as the remittance request, with TRNID in place of REMID.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "BANK", "LIBBANK", "ORIGIN", "TRNID", "ACCOUNT", "ACCOUNTOWNER", "STATUS", "STATUSDATE", "EXECDATE", "AMOUNT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BANK", Required = false, Description = "Sorted column : BANK (default), LIBBANK, ORIGIN, TRNID, ACCOUNT, ACCOUNTOWNER, STATUS, STATUSDATE, EXECDATE, AMOUNT")]
            public string sortedColumn { get; set; } = "BANK";
            /// <summary>
            /// Only ASC or DESC, defaulting to DESC.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            /// <summary>
            /// Inclusive range from 1 to 1000, defaulting to 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            /// <summary>
            /// Inclusive range from 1 to 100000, starting at 1.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply for the transaction listing, mirroring the other two replies.
        /// </summary>
        public class StatusTransactionsListRep
        {
            public Erreur error;
            public List<StatusTransaction> statustransactionlist;
            /// <summary>
            /// Zero until assigned.
            /// </summary>
            public int totalRecords = 0;
            public List<String> originlist;
            public List<String> banklist;
        }

        /// <summary>
        /// Reply for the status options lookup. It carries an Erreur, a list of StatusOption
        /// entries (named through their full DALLEMEX.STATUSSTMT path), the origin and bank lists,
        /// and a types string.
        /// </summary>
        public class StatusOptionsGetRep
        {
            public Erreur error;
            public List<DALLEMEX.STATUSSTMT.StatusOption> options;
            /// <summary>
            /// The initializer sets this to true, so it stays true unless the code building the
            /// reply clears it.
            /// </summary>
            public bool copyrights = true;
            public List<String> originlist;
            public List<String> banklist;
            /// <summary>
            /// A single string rather than a list. It is null when not assigned.
            /// </summary>
            public string types;
        }

    }

}

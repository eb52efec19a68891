/*
 * Defines the request and reply shapes for the operation-statement service calls: paged
 * transaction and detail lists, a data-to-control export, saving and reading options, and a
 * status-file list. Each request class carries DataAnnotations and EnsureElementInList attributes,
 * which limit the values a caller may send, and SwaggerWcfProperty attributes, which supply the
 * documented examples and descriptions. The reply classes are plain public fields with no
 * attributes. Most replies pair an Erreur field with the data, and the list replies also carry a
 * record count. The transaction and detail filters repeat the same amount and currency properties
 * with the same rules, so a change to one family must be made in both classes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO.Compression;
using System.Runtime.Serialization;
using System.Web;
using DevTrends.WCFDataAnnotations;

using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        public partial class OperationTransactionsListFilter
        {

            /// <summary>
            /// Amount filters come in three families: transaction, instructed and countervalue.
            /// Each family has a first bound, a second bound and a currency. The first operator may
            /// be any of =, &lt;, &lt;=, &gt; or &gt;=, so a single amount can be matched exactly
            /// or used as either limit. Combined with a second bound, for example "&gt;" 2000.32
            /// and "&lt;" 4000.44, it describes a range between the two amounts.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Transaction Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchtrnamount1type { get; set; }

            /// <summary>
            /// The amount travels as text. DataType(Currency) only labels the value for metadata
            /// and, under standard DataAnnotations validation, does not reject non-numeric text
            /// such as "abc".
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Transaction Amount 1")]
            [DataType(DataType.Currency)]
            public string searchtrnamount1 { get; set; }

            /// <summary>
            /// Only &lt; or &lt;= is accepted here, so the second amount can act only as an upper
            /// limit. It can never be a lower limit or an equality test, which keeps the pair
            /// usable as a range.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Transaction Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchtrnamount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Transaction Amount 2")]
            [DataType(DataType.Currency)]
            public string searchtrnamount2 { get; set; }

            /// <summary>
            /// Uses the same operator list as the first transaction bound, but applies it to the
            /// instructed amount.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Instructed Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchinstramount1type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Instructed Amount 1")]
            [DataType(DataType.Currency)]
            public string searchinstramount1 { get; set; }

            /// <summary>
            /// Like the transaction family, the second instructed bound accepts only the
            /// upper-limit operators &lt; and &lt;=.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Instructed Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchinstramount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Instructed Amount 2")]
            [DataType(DataType.Currency)]
            public string searchinstramount2 { get; set; }

            /// <summary>
            /// The countervalue family follows the same pattern: a free choice of operator for the
            /// first bound.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "CounterValue Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchcontramount1type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "CounterValue Amount 1")]
            [DataType(DataType.Currency)]
            public string searchcontramount1 { get; set; }

            /// <summary>
            /// Only an upper-limit operator is allowed for the second countervalue bound.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "CounterValue Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchcontramount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "CounterValue Amount 2")]
            [DataType(DataType.Currency)]
            public string searchcontramount2 { get; set; }

            /// <summary>
            /// StringLength sets only a maximum of 3. Shorter codes and null therefore pass, while
            /// a four-character value such as "USDX" fails with the message formatted from the
            /// property name and the limit 3.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Transaction Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchtrnamountcurr { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Instructed Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchinstramountcurr { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "CounterValue Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchcontramountcurr { get; set; }
        }

        /// <summary>
        /// Holds the request for the paged transaction list. It combines an optional filter with
        /// the sort column and order, the page size and number, and two flags for extra reply data.
        /// </summary>
        public class OperationTransactionsListReq
        {
            /// <summary>
            /// The filter is not marked Required, so a request without it passes validation.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationTransactionsListFilter filter { get; set; }

            /// <summary>
            /// The initial value ACCOUNT is itself in the allowed list. Any other value must match
            /// one of the eleven listed entries.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), ENTITY, BANK, DESCRIPTION, REFERENCE, AMOUNT, STATUS, BOOKINGDATE, VALUEDATE, TYPE, NBDETAILS")]
            [EnsureElementInList(new string[] { "ACCOUNT", "ENTITY", "BANK", "DESCRIPTION", "REFERENCE", "AMOUNT", "STATUS", "BOOKINGDATE", "CREATIONDATE", "TYPE", "NBDETAILS" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            /// <summary>
            /// The initial value DESC is in the two-entry list, so a default request passes this
            /// check.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Range checks inclusive bounds: 1 and 1000 pass, while 0 and 1001 fail. The initial
            /// value is the largest allowed size.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Inclusive range: 1 and 100000 are accepted, while 0 or any negative page number is
            /// rejected.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            public int currentPage { get; set; } = 1;

            /// <summary>
            /// This is a plain bool with no validation attribute, so any value the serializer
            /// accepts is valid.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; } = false;

            /// <summary>
            /// The reply class has originlist, entitylist, banklist and currencylist fields that
            /// lists of this kind can fill.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; } = false;
        }

        /// <summary>
        /// Carries the transaction-list reply. It has public fields and no validation, so every
        /// field other than totalRecords starts as null until it is assigned.
        /// </summary>
        public class OperationTransactionsListRep
        {
            /// <summary>
            /// Holds the error outcome for the call alongside the data fields.
            /// </summary>
            public Erreur error;
            public List<DALLEMEX.OPESTMT.OperationTransaction> accounttransactionlist;
            /// <summary>
            /// Starts at 0, so a reply that never assigns it reports zero records.
            /// </summary>
            public int totalRecords = 0;
            public List<string> originlist;
            public List<string> entitylist;
            public List<string> banklist;
            /// <summary>
            /// Currencies are kept as objects of the library type Ccy rather than as plain codes.
            /// </summary>
            public List<DTSCOMMONPAY.SERVEROBRLib.Ccy> currencylist;
            /// <summary>
            /// types and retcodes are single strings, unlike the list fields above.
            /// </summary>
            public string types;
            public string retcodes;
        }

        /// <summary>
        /// Filters the detail list. identry is the only required field, and the other fields are
        /// optional text searches capped at 35 characters plus the same amount and currency filters
        /// as the transaction list.
        /// </summary>
        public class OperationDetailsListFilter
        {

            /// <summary>
            /// RegularExpressionAttribute requires the whole value to match. "1534" passes, while
            /// "12a" and a 17-digit value fail. The regex accepts an empty string, but Required
            /// rejects empty or null first.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "1534", Required = true, Description = "Statement Id")]
            [Required]
            [RegularExpression(@"\d{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            public string identry { get; set; }

            /// <summary>
            /// MinimumLength and the maximum are both 12, so the value must be exactly 12
            /// characters, as in "000500010000". Null passes because the field is not required.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            [StringLength(12, MinimumLength = 12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string type { get; set; }

            /// <summary>
            /// This search field and the ones below share a maximum of 35 characters and set no
            /// minimum, so a short partial value such as "01" passes.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "01", Required = false, Description = "Exact or partial Bank transaction code")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchdescription { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "XCW-723132Z", Required = false, Description = "Exact or partial Reference")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchreference { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "0001", Required = false, Description = "Exact or partial Check number")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchchecknum { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "INSTRID", Required = false, Description = "Exact or partial Instruction Id")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchinstrid { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "ENDID", Required = false, Description = "Exact or partial EndToEnd Id")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchendid { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "TRNID", Required = false, Description = "Exact or partial Transaction Id")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchtrnid { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "REMREF", Required = false, Description = "Exact or partial Batch Reference")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchpayinfoid { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "BKREF", Required = false, Description = "Exact or partial Bank Reference")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchaccsrvref { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "MDTEID", Required = false, Description = "Exact or partial Mandate Id")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchmdteid { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "DEBNAME", Required = false, Description = "Exact or partial Debtor Name")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchdebname { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "CREDNAME", Required = false, Description = "Exact or partial Creditor Name")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchcredname { get; set; }

            /// <summary>
            /// These amount rules repeat those of OperationTransactionsListFilter in a separate
            /// class. Editing the allowed operators in one class leaves the other unchanged.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Transaction Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchtrnamount1type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Transaction Amount 1")]
            [DataType(DataType.Currency)]
            public string searchtrnamount1 { get; set; }

            /// <summary>
            /// As in the transaction filter, the second bound accepts only &lt; or &lt;=.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Transaction Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchtrnamount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Transaction Amount 2")]
            [DataType(DataType.Currency)]
            public string searchtrnamount2 { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Instructed Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchinstramount1type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Instructed Amount 1")]
            [DataType(DataType.Currency)]
            public string searchinstramount1 { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Instructed Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchinstramount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Instructed Amount 2")]
            [DataType(DataType.Currency)]
            public string searchinstramount2 { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "CounterValue Amount 1 type")]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchcontramount1type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "CounterValue Amount 1")]
            [DataType(DataType.Currency)]
            public string searchcontramount1 { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "CounterValue Amount 2 type")]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string searchcontramount2type { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "CounterValue Amount 2")]
            [DataType(DataType.Currency)]
            public string searchcontramount2 { get; set; }

            /// <summary>
            /// The currency fields again allow at most 3 characters, with null accepted.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Transaction Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchtrnamountcurr { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Instructed Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchinstramountcurr { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "CounterValue Amount Currency")]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string searchcontramountcurr { get; set; }
        }

        /// <summary>
        /// Holds the request for the paged detail list. It has the same paging and count flag as
        /// the transaction request but no bGetFiltersList flag.
        /// </summary>
        public class OperationDetailsListReq
        {
            /// <summary>
            /// Not marked Required, although the identry inside the filter is required when a
            /// filter is present.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public OperationDetailsListFilter filter { get; set; }

            /// <summary>
            /// The empty string is both the initial value and an entry in the allowed list, so
            /// omitting the sort column still passes validation.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "REFERENCE", Required = false, Description = "Sorted column : REFERENCE, AMOUNT, TYPE, DESCRIPTION")]
            [EnsureElementInList(new string[] { "", "REFERENCE", "AMOUNT", "TYPE", "DESCRIPTION" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortedColumn { get; set; } = "";

            [DataMember]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Same inclusive 1 to 1000 range as the transaction request, with the largest size as
            /// the initial value.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Same inclusive 1 to 100000 range, starting at page 1.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            public int currentPage { get; set; } = 1;

            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; } = false;
        }

        /// <summary>
        /// Carries the detail-list reply, which has the same error and count fields as the
        /// transaction reply but no filter lists.
        /// </summary>
        public class OperationDetailsListRep
        {
            public Erreur error;
            public List<DALLEMEX.OPESTMT.OperationDetail> accountdetaillist;
            /// <summary>
            /// Starts at 0 until it is assigned.
            /// </summary>
            public int totalRecords = 0;
        }

        /// <summary>
        /// Carries the data-to-control reply, which returns its payload as a single string field
        /// named file.
        /// </summary>
        public class OperationGetDataToCtrlRep
        {
            public Erreur error;
            public string file;
        }

        public class OperationGetDataToCtrlReq
        {
            /// <summary>
            /// Required rejects null, empty and whitespace-only text. DataType(DateTime) does not
            /// check the documented yyyy-MM-dd HH:mm:ss pattern, so a badly formatted date passes
            /// these attributes.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "2020-11-19 15:31:20", Required = true, Description = "Last run date : yyyy-MM-dd HH:mm:ss for a date")]
            [DataType(DataType.DateTime)]
            [Required]
            public string lastrun { get; set; }

            /// <summary>
            /// Both Required and the two-entry list apply, so the value must be present and must be
            /// PRELEV or CREDIT.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "PRELEV", Required = true, Description = "data type : PRELEV, CREDIT")]
            [EnsureElementInList(new string[] { "PRELEV", "CREDIT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [Required]
            public string type { get; set; }

        }

        /// <summary>
        /// Carries the options reply, with the saved options and the origin, entity and bank lists.
        /// </summary>
        public class OperationOptionsGetRep
        {
            public Erreur error;
            public List<DALLEMEX.OPESTMT.OperationOption> options;
            public List<string> originlist;
            public List<string> entitylist;
            public List<string> banklist;
            public string types;
            /// <summary>
            /// Initialised to true, so it stays true unless assigned otherwise.
            /// </summary>
            public bool copyrights = true;
        }

        public class OperationOption
        {
            /// <summary>
            /// name must be present and must be one of the nine listed option names.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "DIRECTACCOUNT, WITHWAIT, WITHINFO, TRNFILENTITY, TRNFILBANK, TRNFILPERIODOPE, TRNFILPERIODVAL, TRNFILTYP, TRNFILSTATUS")]
            [EnsureElementInList(new string[] { "DIRECTACCOUNT", "WITHWAIT", "WITHINFO", "TRNFILENTITY", "TRNFILBANK", "TRNFILPERIODCRE", "TRNFILPERIODOPE", "TRNFILTYP", "TRNFILSTATUS" }, ErrorMessage = "Value for {0} is incorrect.")]
            [Required]
            public string name { get; set; }

            /// <summary>
            /// Only Required applies. Any non-empty, non-whitespace string is accepted, whether it
            /// is 0, 1 or a filter value.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "0 for false, 1 for true or a value for filters")]
            [Required]
            public string value { get; set; }
        }

        public class OperationOptionsSaveRep
        {
            public Erreur error;
        }

        /// <summary>
        /// Holds the save request, a list of name and value pairs.
        /// </summary>
        public class OperationOptionsSaveReq
        {
            /// <summary>
            /// The list itself has no Required or length attribute, so these attributes do not
            /// forbid a null or empty list.
            /// </summary>
            [DataMember]
            public List<OperationOption> options { get; set; }
        }

        /// <summary>
        /// Filters the status-file list. It uses text limits of 128 to 255 characters for the
        /// origin and bank fields, a fixed set of status codes, and a date window.
        /// </summary>
        public class StatusFilesListFilter
        {
            [DataMember]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string origin { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string bank { get; set; }

            /// <summary>
            /// Allows longer text than bank, up to 255 characters, for exact or partial
            /// descriptions.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Exact or partial bank description")]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string libbank { get; set; }

            /// <summary>
            /// Only the eight listed status codes are accepted, for example ACCP or RJCT.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "ACCP", Required = false, Description = "Status : ACCP, ACSP, ACTC, ACWC, PART, PDNG, RCVD, RJCT")]
            [EnsureElementInList(new string[] { "ACCP", "ACSP", "ACTC", "ACWC", "PART", "PDNG", "RCVD", "RJCT" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string status { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "BO-2013", Required = false, Description = "Exact or partial original file reference")]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string reference { get; set; }

            /// <summary>
            /// The date fields are strings. DataType(DateTime) does not enforce the yyyy-MM-dd
            /// pattern.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Status date from : yyyy-MM-dd for a date")]
            [DataType(DataType.DateTime)]
            public string statusdatefrom { get; set; }

            /// <summary>
            /// The documented window is half-open: the from date is included and the to date is
            /// excluded, so consecutive days as from and to cover one day.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Status date to (excluded) : yyyy-MM-dd for a date")]
            [DataType(DataType.DateTime)]
            public string statusdateto { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "ORIGIN", Required = false, Description = "Exact or partial origin")]
            [StringLength(140, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            public string statusorigin { get; set; }

            /// <summary>
            /// A string flag rather than a bool. Only "0" or "1" is allowed, and the initial value
            /// is "0".
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Get only last status : 0 (default) for FALSE, 1 for TRUE")]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            public string laststatus { get; set; } = "0";

        }

        public partial class StatusFilesListReq
        {
            /// <summary>
            /// Not marked Required, so a request may omit the filter.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public StatusFilesListFilter filter { get; set; }

            /// <summary>
            /// Plain bool that asks for the statement count. It has no validation attribute.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; } = false;
        }
    }
}

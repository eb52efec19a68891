/*
 * Declares the request and response shapes for several operations of the partial class BKSTMT:
 * reading and saving account options, a paged and filtered list of account details, and three
 * lists of intraday balances whose filters and sort columns are built around group, bank or
 * account. Each request class pairs optional paging, sorting and count flags with a nested filter
 * object whose fields are all optional. Data annotation attributes bound lengths, ranges and
 * accepted tokens, and the SwaggerWcf attributes carry examples and descriptions for the published
 * API description. Each response class opens with an error field, followed by a result list and,
 * for the list operations, a total count and string lists named after the filter fields. The
 * static imports bring the nested types of DALLEMEX.ACCTSTMT and DALLEMEX.INTRASTMT into scope,
 * which is why one type name below needs full qualification.
 */
using static DALLEMEX.ACCTSTMT;
using static DALLEMEX.INTRASTMT;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Runtime.Serialization;
using System.ServiceModel.Activation;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.XPath;
using XRTLogin;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        // *********************** API AccountOptionsGet ************************

        // Returns
        public class AccountOptionsGetRep
        {
            /// <summary>
            /// Error slot of the options response; every response class in this document starts
            /// with an Erreur field named error, so a caller reads the same member whichever
            /// operation it called.
            /// </summary>
            public Erreur error;

            /// <summary>
            /// Fully qualified because BKSTMT declares its own nested AccountOption further down,
            /// and inside BKSTMT that nested type would win over the one brought in by the static
            /// import; reading options therefore returns the DALLEMEX type while saving takes the
            /// nested name/value type.
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountOption> options;

            /// <summary>
            /// Plain string lists sent next to the options, named like the origin, entity and bank
            /// lists of the intraday balance responses below.
            /// </summary>
            public List<string> originlist;

            public List<string> entitylist;

            public List<string> banklist;

            /// <summary>
            /// The initializer makes this true on every instance built through the constructor, so
            /// a producer has to set it to false explicitly.
            /// </summary>
            public bool copyrights = true;

            /// <summary>
            /// Has no initializer, so it stays null unless the producer assigns it.
            /// </summary>
            public string types;


        }

        // *********************** API AccountDetailsListGet ************************

        // Input parameters
        public partial class AccountDetailsListFilter
        {

            // Le type des autres champs filtres sera forcement un texte, et ce meme en cas de type numerique
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "INSTRID", Description = "Exact or partial Instruction Id")]
            public string searchinstrid { get; set; }

            /// <summary>
            /// Capped at 35 characters like the instruction id; StringLength sets only a maximum,
            /// so null and empty text pass, while a 36-character value fails with "The attribute
            /// 'searchendid' must be at max 35 characters long." once {0} and {1} are filled with
            /// the member name and the limit.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "ENDID", Description = "Exact or partial EndToEnd Id")]
            public string searchendid { get; set; }

            /// <summary>
            /// Same 35-character cap; the description allows an exact or partial match, so short
            /// fragments are valid input.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "TRNID", Description = "Exact or partial Transaction Id")]
            public string searchtrnid { get; set; }

            /// <summary>
            /// The description calls this a batch reference, but clients must send it under the
            /// member name searchpayinfoid.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "REMREF", Description = "Exact or partial Batch Reference")]
            public string searchpayinfoid { get; set; }

            /// <summary>
            /// Bank reference search text, 35 characters at most, exact or partial.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "BKREF", Description = "Exact or partial Bank Reference")]
            public string searchaccsrvref { get; set; }

            /// <summary>
            /// Mandate id search text, held to the same 35-character cap as the other references.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "MDTEID", Description = "Exact or partial Mandate Id")]
            public string searchmdteid { get; set; }

            /// <summary>
            /// Party names share the 35-character limit of the references, so a longer name can
            /// only be searched by a fragment of it.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "DEBNAME", Description = "Exact or partial Debtor Name")]
            public string searchdebname { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "CREDNAME", Description = "Exact or partial Creditor Name")]
            public string searchcredname { get; set; }

            /// <summary>
            /// The first operator of a pair accepts all five comparisons, so the first amount can
            /// act alone as an equality, lower bound or upper bound.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = ">", Description = "Transaction Amount 1 type")]
            public string searchtrnamount1type { get; set; }

            /// <summary>
            /// DataType.Currency is only a type hint; nothing in this class checks that the text is
            /// a number. The example shows that negative values and a dot as decimal separator are
            /// expected.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "-2000.32", Description = "Transaction Amount 1")]
            [DataType(DataType.Currency)]
            public string searchtrnamount1 { get; set; }

            /// <summary>
            /// The second operator accepts only &lt; or &lt;=, so the second amount can only be an
            /// upper bound; with the examples, "&gt; -2000.32" and "&lt; 4000.44" together describe
            /// the amounts strictly between the two values.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "<", Description = "Transaction Amount 2 type")]
            public string searchtrnamount2type { get; set; }

            [DataMember(IsRequired = false)]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Required = false, Example = "4000.44", Description = "Transaction Amount 2")]
            public string searchtrnamount2 { get; set; }

            /// <summary>
            /// Instructed amounts follow the same operator and value pair pattern as transaction
            /// amounts.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = ">", Description = "Instructed Amount 1 type")]
            public string searchinstramount1type { get; set; }

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "-2000.32", Description = "Instructed Amount 1")]
            [DataType(DataType.Currency)]
            public string searchinstramount1 { get; set; }

            /// <summary>
            /// Again limited to &lt; or &lt;= so that this second value closes a range opened by
            /// the first.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "<", Description = "Instructed Amount 2 type")]
            public string searchinstramount2type { get; set; }

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "4000.44", Description = "Instructed Amount 2")]
            [DataType(DataType.Currency)]
            public string searchinstramount2 { get; set; }

            /// <summary>
            /// Counter value amounts repeat the same two-operator pattern a third time.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = ">", Description = "CounterValue Amount 1 type")]
            public string searchcontramount1type { get; set; }

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "-2000.32", Description = "CounterValue Amount 1")]
            [DataType(DataType.Currency)]
            public string searchcontramount1 { get; set; }

            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "<", Description = "CounterValue Amount 2 type")]
            public string searchcontramount2type { get; set; }

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "4000.44", Description = "CounterValue Amount 2")]
            [DataType(DataType.Currency)]
            public string searchcontramount2 { get; set; }

            /// <summary>
            /// Three characters at most, the length of a code such as USD in the example; shorter
            /// text is not rejected.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "USD", Description = "Transaction Amount Currency")]
            public string searchtrnamountcurr { get; set; }

            /// <summary>
            /// Currency filter for the instructed amount, with the same three-character cap.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "USD", Description = "Instructed Amount Currency")]
            public string searchinstramountcurr { get; set; }

            /// <summary>
            /// Currency filter for the counter value amount, with the same three-character cap.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "USD", Description = "CounterValue Amount Currency")]
            public string searchcontramountcurr { get; set; }
        }

        /// <summary>
        /// Wraps the detail filter with count, sort and paging controls; every member is optional
        /// and has a default, except the filter itself.
        /// </summary>
        public class AccountDetailsListReq
        {
            /// <summary>
            /// Defaults to false; the response field totalRecords is where a count would be
            /// returned.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; } = false;

            /// <summary>
            /// The empty string is both the default and one of the accepted tokens, so a request
            /// that names no sort column still passes the list check.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "", "REFERENCE", "AMOUNT", "TYPE", "DESCRIPTION" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "REFERENCE", Description = "Sorted column : REFERENCE, AMOUNT, TYPE, DESCRIPTION")]
            public string sortedColumn { get; set; } = "";

            /// <summary>
            /// Only the two exact tokens ASC and DESC are listed; DESC is the default.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "ASC", "DESC" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "ASC", Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Range bounds are inclusive: 1 and 1000 pass, while 0 or 1001 produce "Value for
            /// pageSize must be between 1 and 1000."
            /// </summary>
            [DataMember(IsRequired = false)]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "100", Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Pages start at 1, not 0; with both limits at their maximum, 1000 times 100000 gives
            /// 100,000,000 rows that can be addressed, which still fits in an int.
            /// </summary>
            [DataMember(IsRequired = false)]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "1", Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

            /// <summary>
            /// Has no initializer, so it is null when the caller sends no filter; consumers must
            /// handle that case as well as a filter whose fields are all null.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountDetailsListFilter filter { get; set; }
        }


        // Returns
        public class AccountDetailsListRep
        {
            public Erreur error;

            /// <summary>
            /// Holds one page of AccountDetail items from the imported DALLEMEX namespaces.
            /// </summary>
            public List<AccountDetail> accountdetaillist;

            /// <summary>
            /// Set alongside the page; its value when bGetCount is false is not defined by this
            /// class.
            /// </summary>
            public int totalRecords;
        }

        // *********************** API AccountOptionsUpdate ************************

        // Input parameters
        public class AccountOption
        {
            /// <summary>
            /// Required rejects null, empty and whitespace-only names, and the list attribute names
            /// the eight accepted option tokens.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "SHOWBALANCEHELP", "USEINTRADAY", "DIRECTACCOUNT", "TRNFILENTITY", "TRNFILBANK", "TRNFILPERIODOPE", "TRNFILPERIODVAL", "TRNFILTYP" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = true, Example = "0", Description = "SHOWBALANCEHELP, USEINTRADAY, DIRECTACCOUNT, TRNFILENTITY, TRNFILBANK, TRNFILPERIODOPE, TRNFILPERIODVAL, TRNFILTYP")]
            public string name { get; set; }

            /// <summary>
            /// Also Required, but no list check applies, because the description allows "0", "1" or
            /// a filter value.
            /// </summary>
            [DataMember]
            [Required]
            [SwaggerWcfProperty(Required = true, Example = "0", Description = "0 for false, 1 for true or a value for filters")]
            public string value { get; set; }
        }

        public class AccountOptionsSaveReq
        {
            /// <summary>
            /// Not marked Required, so no attribute here rejects a null or empty list; each item is
            /// still checked by its own attributes.
            /// </summary>
            [DataMember]
            public List<AccountOption> options { get; set; }
        }

        // Returns
        public class AccountOptionsSaveRep
        {
            /// <summary>
            /// The save response carries only the error field and no data.
            /// </summary>
            public Erreur error;
        }

        // *********************** API IntradayConsolidatedBalancesListGet ************************

        // Input parameters
        public class IntradayConsolidatedBalancesListFilter
        {
            // Le type des autres champs filtres sera forcement un texte, et ce meme en cas de type numerique
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "SXA", Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Bank filter text, limited to 128 characters like origin and group.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "BNP", Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Group filter; only this consolidated filter and the account-level filter further
            /// down have it.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "GRPSAGE", Description = "Group")]
            public string group { get; set; }

            /// <summary>
            /// Exactly one of three tokens is accepted; the description maps 0 to debtor and 1 to
            /// creditor, and "&lt;NONE&gt;" is accepted as a third value as it stands.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "0", Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// Account number search text, 34 characters at most, matched exactly or partially.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "30001", Description = "Exact or partial account number")]
            public string account { get; set; }

            /// <summary>
            /// Account currency, capped at three characters like the detail currency filters.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "EUR", Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Free-text bank description with the longest cap in these filters, 255 characters.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "Banque Nationale de Paris", Description = "Bank description")]
            public string libbank { get; set; }

        }

        /// <summary>
        /// Request for the group-based balance list, adding a filter-list flag to the usual count,
        /// sort and paging controls.
        /// </summary>
        public class IntradayConsolidatedBalancesListReq
        {
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; } = false;

            /// <summary>
            /// Defaults to false; the matching response has origin, entity, bank and group lists
            /// that match the filter fields.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; } = false;

            /// <summary>
            /// The accepted tokens are GROUP, NBACCOUNTS, CLOSINGAMOUNT and NEXTCLOSINGAMOUNT; the
            /// default GROUP is among them.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "GROUP", "NBACCOUNTS", "CLOSINGAMOUNT", "NEXTCLOSINGAMOUNT" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "GROUP", Description = "Sorted column : GROUP (default), NBACCOUNTS, BANK, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "GROUP";

            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "ASC", "DESC" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "ASC", Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Same inclusive 1 to 1000 range and default of 1000 as the account detail request.
            /// </summary>
            [DataMember(IsRequired = false)]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "100", Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Same page numbering from 1 to 100000 as the account detail request.
            /// </summary>
            [DataMember(IsRequired = false)]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "1", Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public IntradayConsolidatedBalancesListFilter filter { get; set; }
        }


        // Returns
        public class IntradayConsolidatedBalancesListRep
        {
            public Erreur error;

            /// <summary>
            /// Items are IntradayConsolidatedBalance values from the imported namespaces, one page
            /// at a time.
            /// </summary>
            public List<IntradayConsolidatedBalance> accountbalancelist;

            public int totalRecords;

            public List<string> originlist;

            public List<string> entitylist;

            public List<string> banklist;

            /// <summary>
            /// Group values exist only in this response, matching the group field of its filter.
            /// </summary>
            public List<string> grouplist;
        }

        // *********************** API IntradayBankBalancesListGet ************************

        // Input parameters
        public class IntradayBankBalancesListFilter
        {
            // Le type des autres champs filtres sera forcement un texte, et ce meme en cas de type numerique
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "SXA", Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// The bank-level filter has origin, bank and account fields but no entity or group
            /// field.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "BNP", Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Same three accepted credit indicator tokens as the consolidated filter.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "0", Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "30001", Description = "Exact or partial account number")]
            public string account { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "EUR", Description = "Currency account")]
            public string accountcurr { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "Banque Nationale de Paris", Description = "Bank description")]
            public string libbank { get; set; }

        }

        /// <summary>
        /// Request for the bank-based balance list, shaped like the consolidated request apart from
        /// its filter type and sort columns.
        /// </summary>
        public class IntradayBankBalancesListReq
        {
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; } = false;

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; } = false;

            /// <summary>
            /// The accepted tokens are BANK, LIBBANK, NBACCOUNTS, CLOSINGAMOUNT and
            /// NEXTCLOSINGAMOUNT, with BANK as the default.
            /// </summary>
            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "BANK", "LIBBANK", "NBACCOUNTS", "CLOSINGAMOUNT", "NEXTCLOSINGAMOUNT" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "BANK", Description = "Sorted column : BANK (default), LIBBANK, NBACCOUNTS, BANK, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "BANK";

            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "ASC", "DESC" },
                                 ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "ASC", Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Inclusive 1 to 1000 page size, with 1000 as the default.
            /// </summary>
            [DataMember(IsRequired = false)]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "100", Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            [DataMember(IsRequired = false)]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Required = false, Example = "1", Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public IntradayBankBalancesListFilter filter { get; set; }
        }


        // Returns
        public class IntradayBankBalancesListRep
        {
            public Erreur error;

            /// <summary>
            /// Items are IntradayBankBalance values; the member name matches the one in the
            /// consolidated response, so clients read both lists the same way.
            /// </summary>
            public List<IntradayBankBalance> accountbalancelist;

            public int totalRecords;

            public List<string> originlist;

            public List<string> entitylist;

            /// <summary>
            /// This response has origin, entity and bank lists but no group list.
            /// </summary>
            public List<string> banklist;
        }

        // *********************** API IntradayBalancesListGet ************************

        // Input parameters
        public class IntradayBalancesListFilter
        {
            // Le type des autres champs filtres sera forcement un texte, et ce meme en cas de type numerique
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "SXA", Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Entity appears only in this account-level filter among the intraday filters, capped
            /// at 128 characters.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "SAGE", Description = "Entity")]
            public string entity { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "BNP", Description = "Bank")]
            public string bank { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "GRPSAGE", Description = "Group")]
            public string group { get; set; }

            [DataMember(IsRequired = false)]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Required = false, Example = "0", Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "30001", Description = "Exact or partial account number")]
            public string account { get; set; }

            [DataMember(IsRequired = false)]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "EUR", Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Account description search text, up to 255 characters.
            /// </summary>
            [DataMember(IsRequired = false)]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Required = false, Example = "BNP SAGE Account", Description = "Account description")]
            public string libaccount { get; set; }
        }

        public partial class IntradayBalancesListReq
        {
            /// <summary>
            /// Defaults to false, like the count flags of the other list requests.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; } = false;

            /// <summary>
            /// Defaults to false; asks for the lists of filter values as in the other intraday
            /// requests.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Example = "false", Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; } = false;

            /// <summary>
            /// Null when omitted, as in the other list requests.
            /// </summary>
            [DataMember(IsRequired = false)]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public IntradayBalancesListFilter filter { get; set; }
        }
    }
}

/*
 * Defines the request and reply shapes for three intraday banking queries: a paged, sorted list of
 * account balances, a paged, sorted and filtered list of transactions, and a filtered search of
 * the details under one statement entry. Request members carry data-annotation attributes that
 * bound sort keys, sort orders, page numbers, text lengths and comparison operators, plus Swagger
 * metadata for each member. Replies are plain field containers that pair an Erreur value with a
 * result list, a record count and string lists, and the transaction reply adds currencies and a
 * types string. Every type is nested inside the partial BKSTMT class that implements IBKSTMT.
 */
using DevTrends.WCFDataAnnotations;
using SELLATOR;
using CYVOVO;
using DALLEMEX;
using DTSCOMMONPAY.SERVEROBRLib;
using ZALDALIN;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        public partial class IntradayBalancesListReq
        {
            /// <summary>
            /// The accepted keys include CLOSINGDATE and NEXTCLOSINGDATE as well as the six columns
            /// named in the Swagger text. The initializer supplies ACCOUNT whenever the object is
            /// built through its constructor and the caller leaves the field unset.
            /// </summary>
            [DataMember]
            [EnsureElementInList("ACCOUNT", "DESCRIPTION", "ENTITY", "BANK", "CLOSINGAMOUNT", "CLOSINGDATE", "NEXTCLOSINGAMOUNT", "NEXTCLOSINGDATE", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), DESCRIPTION, ENTITY, BANK, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            /// <summary>
            /// Only the two strings ASC and DESC are listed as accepted. The initializer makes DESC
            /// the direction on a constructed object whose caller sends no value.
            /// </summary>
            [DataMember]
            [EnsureElementInList("ASC", "DESC", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Range bounds are inclusive, so 1 and 1000 pass while 0 and 1001 fail. The default of
            /// 1000 sits at the upper bound, so an unset page size asks for the largest page this
            /// request allows.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Pages count from 1, not 0: a currentPage of 0 fails the inclusive range, and 100000
            /// is the highest value that still passes.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

        } // IntradayBalancesListReq

        /// <summary>
        /// A plain container of public fields with no initializers, so every list stays null and
        /// totalRecords stays 0 until some code assigns them.
        /// </summary>
        public class IntradayBalancesListRep
        {
            public Erreur error;
            /// <summary>
            /// Rows are INTRASTMT.IntradayBalance items, a type whose code does not appear here, so
            /// nothing in this class bounds how many rows the list holds.
            /// </summary>
            public List<INTRASTMT.IntradayBalance> accountbalancelist;
            public int totalRecords;
            /// <summary>
            /// originlist, entitylist and banklist hold plain strings, the same type as the origin,
            /// entity and bank members of IntradayTransactionsListFilter.
            /// </summary>
            public List<string> originlist;
            public List<string> entitylist;
            public List<string> banklist;
        } // IntradayBalancesListRep

        /// <summary>
        /// Every member is optional: none carries Required, and StringLength treats null as valid,
        /// so an empty filter object passes all these checks. Amounts and dates are held as
        /// strings, and no attribute here parses them as numbers or dates. The class is not
        /// partial, so no other code in this class compares one member with another.
        /// </summary>
        public class IntradayTransactionsListFilter
        {
            /// <summary>
            /// Capped at 128 characters with no minimum, so an empty string passes too. The entity
            /// and bank members below follow the same rule.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SAGE", Required = false, Description = "Entity")]
            public string entity { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Held as a string rather than a bool, which leaves room for the third accepted value
            /// &lt;NONE&gt; next to 0 and 1.
            /// </summary>
            [DataMember]
            [EnsureElementInList("<NONE>", "0", "1", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// MinimumLength equals the maximum, so a non-null type must be exactly 12 characters:
            /// 000500010000 passes, while 00050001 (8 characters) fails. Null still passes because
            /// StringLength skips null values.
            /// </summary>
            [DataMember]
            [StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            /// <summary>
            /// The 34-character cap applies to the raw text only, so a short partial value such as
            /// 30001 passes just as a full number does.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            /// <summary>
            /// Capped at 3 with no minimum, so a two-letter value such as EU passes as well as EUR.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// A plain bool initialized to true, so a caller must send false explicitly to leave
            /// exact matching.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Intraday in filter must match exactly : true (default) or false")]
            public bool bMatchExactAccount { get; set; } = true;

            /// <summary>
            /// Allows up to 255 characters, well beyond the 128 allowed for the bank member.
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            /// <summary>
            /// DataType(DateTime) only labels the member and performs no format check, so a value
            /// such as 19/11/2020 is not rejected by any attribute here; the yyyy-MM-dd shape
            /// depends entirely on the caller.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Booking date from : yyyy-MM-dd for a date")]
            public string searchbookingdatefrom { get; set; }

            /// <summary>
            /// No check here ties this bound to searchbookingdatefrom, so a to date earlier than
            /// the from date still passes validation. The value date pair below has the same lack
            /// of cross-checks.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Booking date to (excluded) : yyyy-MM-dd for a date")]
            public string searchbookingdateto { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Value date from : yyyy-MM-dd for a date")]
            public string searchvaluedatefrom { get; set; }

            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Value date to (excluded) : yyyy-MM-dd for a date")]
            public string searchvaluedateto { get; set; }

            /// <summary>
            /// The first operator may be any of five comparisons, while searchamount2type accepts
            /// only &lt; and &lt;=. For example, &gt; with -2000.32 and &lt;= with 4000.54 describe
            /// amounts above -2000.32 up to and including 4000.54.
            /// </summary>
            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Amount 1 type")]
            public string searchamount1type { get; set; }

            /// <summary>
            /// DataType(Currency) does no numeric check and the member stays a string, so a value
            /// like 12,5 or abc passes these attributes. Negative values such as -2000.32 appear in
            /// the Swagger example.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "-2000.32", Required = false, Description = "Amount 1")]
            public string searchamount1 { get; set; }

            /// <summary>
            /// Only the upper-bound operators are listed, so sending = or &gt; for the second
            /// amount fails validation.
            /// </summary>
            [DataMember]
            [EnsureElementInList("<", "<=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string searchamount2type { get; set; }

            /// <summary>
            /// Nothing links this value to searchamount1 or to either operator, so an amount may be
            /// sent without its operator and an operator without its amount.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string searchamount2 { get; set; }

            /// <summary>
            /// All the search text members share the 35-character cap and have no minimum, so
            /// partial values such as 01 are within bounds.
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

            /// <summary>
            /// Transaction, instructed and countervalue amounts repeat the scheme of
            /// searchamount1type and searchamount2type: the first operator may be any of five
            /// comparisons, the second only &lt; or &lt;=.
            /// </summary>
            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Transaction Amount 1 type")]
            public string searchtrnamount1type { get; set; }

            /// <summary>
            /// Kept as a string like the other amounts; the example 2000.32 passes, and so would
            /// any text, because DataType performs no parsing.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Transaction Amount 1")]
            public string searchtrnamount1 { get; set; }

            [DataMember]
            [EnsureElementInList("<", "<=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Transaction Amount 2 type")]
            public string searchtrnamount2type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Transaction Amount 2")]
            public string searchtrnamount2 { get; set; }

            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Instructed Amount 1 type")]
            public string searchinstramount1type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Instructed Amount 1")]
            public string searchinstramount1 { get; set; }

            [DataMember]
            [EnsureElementInList("<", "<=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Instructed Amount 2 type")]
            public string searchinstramount2type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Instructed Amount 2")]
            public string searchinstramount2 { get; set; }

            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "CounterValue Amount 1 type")]
            public string searchcontramount1type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "CounterValue Amount 1")]
            public string searchcontramount1 { get; set; }

            [DataMember]
            [EnsureElementInList("<", "<=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "CounterValue Amount 2 type")]
            public string searchcontramount2type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "CounterValue Amount 2")]
            public string searchcontramount2 { get; set; }

            /// <summary>
            /// The three amount currency members share the accountcurr rule of at most 3 characters
            /// with no minimum.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Transaction Amount Currency")]
            public string searchtrnamountcurr { get; set; }

            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "Instructed Amount Currency")]
            public string searchinstramountcurr { get; set; }

            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "USD", Required = false, Description = "CounterValue Amount Currency")]
            public string searchcontramountcurr { get; set; }

        } // IntradayTransactionsListFilter

        /// <summary>
        /// Wraps the filter with count flags, sorting and paging. The filter itself carries no
        /// Required attribute, so a request that omits it entirely passes these checks.
        /// </summary>
        public class IntradayTransactionsListReq
        {
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public IntradayTransactionsListFilter filter { get; set; }

            /// <summary>
            /// A plain bool with no initializer, so it is false unless the caller sends true;
            /// bGetFiltersList below behaves the same way.
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; }

            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Ten sort keys are accepted, including TYPE and NBDETAILS, which the balance request
            /// does not list.
            /// </summary>
            [DataMember]
            [EnsureElementInList("ACCOUNT", "ENTITY", "BANK", "DESCRIPTION", "REFERENCE", "AMOUNT", "BOOKINGDATE", "VALUEDATE", "TYPE", "NBDETAILS", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), ENTITY, BANK, DESCRIPTION, REFERENCE, AMOUNT, BOOKINGDATE, VALUEDATE, TYPE, NBDETAILS")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            [DataMember]
            [EnsureElementInList("ASC", "DESC", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Follows the paging rules of IntradayBalancesListReq: inclusive ranges, pages counted
            /// from 1, and a default size of 1000 at the upper bound.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

        } // IntradayTransactionsListReq

        /// <summary>
        /// Extends the fields of the balance reply with a currency list and a types string; like
        /// that reply it has no initializers, so unset lists are null.
        /// </summary>
        public class IntradayTransactionsListRep
        {
            public Erreur error;
            public List<INTRASTMT.IntradayTransaction> accounttransactionlist;
            public int totalRecords;
            public List<string> originlist;
            public List<string> entitylist;
            public List<string> banklist;
            /// <summary>
            /// Items come from DTSCOMMONPAY.SERVEROBRLib.Ccy, so this list carries objects rather
            /// than the plain strings of the other three lists.
            /// </summary>
            public List<DTSCOMMONPAY.SERVEROBRLib.Ccy> currencylist;
            /// <summary>
            /// A single string rather than a list, unlike every other collection in this reply.
            /// </summary>
            public string types;
        } // IntradayTransactionsListRep

        public partial class IntradayDetailsListFilter
        {
            /// <summary>
            /// Required rejects null and empty values, and RegularExpression must match the whole
            /// value: 1534 passes, while 12345678901234567 (17 digits) and 15a4 fail. In .NET, \d
            /// also matches non-ASCII Unicode decimal digits.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(@"\d{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Example = "1534", Required = true, Description = "Statement Id")]
            public string identry { get; set; }

            /// <summary>
            /// Same exact-length rule as the transaction filter's type: a non-null value must be
            /// exactly 12 characters long.
            /// </summary>
            [DataMember]
            [StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfProperty(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type { get; set; }

            /// <summary>
            /// The detail search text members reuse the transaction filter's 35-character caps, and
            /// none of them has a minimum length.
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

            /// <summary>
            /// Operators follow the transaction filter's scheme: any of five comparisons for the
            /// first amount, only &lt; or &lt;= for the second.
            /// </summary>
            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Transaction Amount 1 type")]
            public string searchtrnamount1type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Transaction Amount 1")]
            public string searchtrnamount1 { get; set; }

            [DataMember]
            [EnsureElementInList("<", "<=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "<", Required = false, Description = "Transaction Amount 2 type")]
            public string searchtrnamount2type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "4000.44", Required = false, Description = "Transaction Amount 2")]
            public string searchtrnamount2 { get; set; }

            /// <summary>
            /// Accepts all five comparisons, like the other first-amount operators.
            /// </summary>
            [DataMember]
            [EnsureElementInList("=", "<", "<=", ">", ">=", ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = ">", Required = false, Description = "Instructed Amount 1 type")]
            public string searchinstramount1type { get; set; }

            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfProperty(Example = "2000.32", Required = false, Description = "Instructed Amount 1")]
            public string searchinstramount1 { get; set; }

        } // IntradayDetailsListFilter
    } // Class BKSTMT
} // Namespace TorsaTo

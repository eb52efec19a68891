/*
 * Defines the request and reply shapes that the BKSTMT service exchanges for balance history,
 * manual balance corrections, transaction lists and statement details. They are nested inside the
 * partial BKSTMT class. Request and filter types carry DataAnnotations that
 * DevTrends.WCFDataAnnotations can check, plus SwaggerWcf attributes that document examples and
 * descriptions. Reply types expose plain public fields. A list request wraps an optional filter
 * object together with paging (pageSize 1 to 1000, currentPage 1 to 100000) and flags such as
 * bGetCount, and its reply pairs an Erreur with a result list and totalRecords. Most filter
 * criteria, dates and amounts included, are strings, so the attributes only partly enforce their
 * date or numeric form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.ComponentModel.DataAnnotations;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;


namespace TorsaTo
{

    public partial class BKSTMT : IBKSTMT
    {

        public partial class AccountBalancesHistoFilter
        {
            /// <summary>
            /// Lower date bound for the balance history. DataType(DateTime) is metadata only and
            /// runs no format check, so the yyyy-MM-dd form is not enforced here, and the value
            /// stays a string.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Balance date from : yyyy-MM-dd for a date")]
            public string searchdatefrom{ get; set; }
            
            /// <summary>
            /// Upper date bound. The description marks this day as excluded, so 2020-11-19 to
            /// 2020-11-20 selects balances of 2020-11-19 only. Like the lower bound, its format is
            /// not validated by these attributes.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto{ get; set; }
            
            /// <summary>
            /// The long bounds bind to RangeAttribute's double constructor, so the string is
            /// converted to double before it is compared. "-2000" and "-2000.5" both pass, a
            /// non-numeric string fails, and null or empty passes because Range skips them.
            /// </summary>
            [DataMember]
            [Range(long.MinValue, long.MaxValue, ErrorMessage="Please enter valid long Number")]
            [SwaggerWcfPropertyAttribute(Example = "-2000", Required = false, Description = "Balance closing amount from")]
            public string searchclosbalfrom{ get; set; }
            
            /// <summary>
            /// Same double-based Range check as searchclosbalfrom. No attribute here requires this
            /// value to be at least the lower closing-balance bound.
            /// </summary>
            [DataMember]
            [Range(long.MinValue, long.MaxValue, ErrorMessage="Please enter valid long Number")]
            [SwaggerWcfPropertyAttribute(Example = "2000", Required = false, Description = "Balance closing amount to")]
            public string searchclosbalto{ get; set; }
            
            /// <summary>
            /// Initialized to true, so a filter built without setting this property includes
            /// intraday transactions.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
            
        }


        //-----------------------------------------------------------------------------
        public class AccountBalancesHistoReq
        {
            /// <summary>
            /// Has no Required attribute, so the request is valid with a null filter.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Required = false, Description = "Data filter")]
            public AccountBalancesHistoFilter filter { get; set; }
            
            /// <summary>
            /// A plain bool, false unless the caller sends true. The reply's totalRecords field
            /// sits alongside it for the count.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }
            
            /// <summary>
            /// Range on an int is inclusive at both ends: 0 and 1001 fail, while 1 and 1000 pass.
            /// The initializer starts it at the maximum, 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            
            /// <summary>
            /// Pages are numbered from 1, not 0. A value of 0 fails the Range check, as does
            /// anything above 100000.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfPropertyAttribute(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;

        }



		//-----------------------------------------------------------------------------
        public class AccountBalancesHistoRep
        {
            /// <summary>
            /// Error information returned with the balance history result.
            /// </summary>
            public Erreur error;
            /// <summary>
            /// Page of balance history rows, typed with the DALLEMEX.ACCTSTMT model.
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountBalanceHisto> accountbalancelist;
            /// <summary>
            /// Record count field, which the request's bGetCount flag is meant to fill.
            /// </summary>
            public int totalRecords;
        }


        //-----------------------------------------------------------------------------
        public class AccountBalancesCorrectReq
        {   
            /// <summary>
            /// Required rejects null, empty and whitespace-only strings. EnsureElementInList then
            /// checks the value against "0" and "1", which are strings, not numbers.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype{ get; set; }
            
            /// <summary>
            /// StringLength counts characters, so up to 128 are accepted. Required already excludes
            /// null and empty values.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "SXA", Required = true, Description = "Origin")]
            public string origin{ get; set; }

            /// <summary>
            /// Allows up to 34 characters. The example has 23 digits, so it is within the limit,
            /// and no digit-only pattern is imposed.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "10107004710034071228731", Required = true, Description = "Account number")]
            public string account{ get; set; }

            /// <summary>
            /// There is a maximum of 3 but no minimum, so a shorter code such as "EU" also passes.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr{ get; set; }

            /// <summary>
            /// Optional, unlike the other correction fields. The DataType attribute documents the
            /// yyyy-MM-dd form but does not validate it.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Transaction date : yyyy-MM-dd for a date")]
            public string trndate{ get; set; }
            
            /// <summary>
            /// decimal is a value type, so Required never sees null and always passes; an amount
            /// left unset holds 0. DataType(Currency) is metadata only, and the example 1534.22
            /// fits the described #######.##### shape.
            /// </summary>
            [DataMember]
            [Required]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "1534.22", Required = true, Description = "Transaction amount (#######.#####)")]
            public decimal trnamount{ get; set; }
            
            /// <summary>
            /// Free text up to 500 characters. Required rejects empty or whitespace-only text.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(500, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "Correction de solde", Required = true, Description = "Description")]
            public string description{ get; set; }
        }


        //-----------------------------------------------------------------------------
        public class AccountBalancesCorrectRep
        {
            /// <summary>
            /// Error information for the correction call.
            /// </summary>
            public Erreur error;
            /// <summary>
            /// Reports whether the correction changed anything.
            /// </summary>
            public bool bHasChanged;
        }



        //-----------------------------------------------------------------------------
        public class AccountTransactionsListFilter
        {
            /// <summary>
            /// Optional origin criterion, up to 128 characters. StringLength lets null through, so
            /// an unset criterion is valid.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "SXA", Required = false, Description = "Origin")]
            public string origin{ get; set; }

            /// <summary>
            /// Entity criterion, with the same optional 128-character limit as origin.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "ENTITY1", Required = false, Description = "Entity")]
            public string entity{ get; set; }

            /// <summary>
            /// Bank code criterion with the same limit. The bank description is filtered separately
            /// through libbank.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "BNP", Required = false, Description = "Bank")]
            public string bank{ get; set; }

            /// <summary>
            /// Three strings are accepted: "&lt;NONE&gt;", "0" for debtor and "1" for creditor.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// MinimumLength and the maximum are both 12, so a non-null value must be exactly 12
            /// characters. "000500010000" passes, while "00050001" or an empty string fail. Null
            /// passes.
            /// </summary>
            [DataMember]
            [StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfPropertyAttribute(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type{ get; set; }
            
            /// <summary>
            /// Up to 34 characters. bMatchExactAccount controls whether this is an exact number or
            /// a fragment.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account{ get; set; }

            /// <summary>
            /// Account currency, at most 3 characters, with no minimum.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr{ get; set; }

            
            /// <summary>
            /// Initialized to true, so exact account matching applies unless the caller sends
            /// false.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "true", Required = false, Description = "Account in filter must match exactly : true (default) or false")]
            public bool bMatchExactAccount{ get; set; } = true;

            /// <summary>
            /// Bank description criterion, up to 255 characters, which is longer than the 128
            /// allowed for the bank code.
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank{ get; set; }
            
            /// <summary>
            /// Booking date lower bound, as a string. The DataType attribute is metadata only, so
            /// it runs no format validation.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Booking date from : yyyy-MM-dd for a date")]
            public string searchbookingdatefrom{ get; set; }
            
            /// <summary>
            /// The description marks this day as excluded, so 2020-11-19 to 2020-11-20 selects
            /// booking date 2020-11-19 only.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Booking date to (excluded) : yyyy-MM-dd for a date")]
            public string searchbookingdateto{ get; set; }

            /// <summary>
            /// Value date bounds mirror the booking date bounds, but apply to the value date.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-19", Required = false, Description = "Value date from : yyyy-MM-dd for a date")]
            public string searchvaluedatefrom{ get; set; }
            
            /// <summary>
            /// Excluded upper value-date bound. Its format is not checked here.
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfPropertyAttribute(Example = "2020-11-20", Required = false, Description = "Value date to (excluded) : yyyy-MM-dd for a date")]
            public string searchvaluedateto{ get; set; }

            /// <summary>
            /// Operator for searchamount1. All five comparison operators are accepted.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = ">", Required = false, Description = "Amount 1 type")]
            public string searchamount1type { get; set; }

            /// <summary>
            /// The amount is kept as a string. DataType(Currency) does not parse it, so the
            /// attributes accept both "2000.32" and non-numeric text alike.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "2000.32", Required = false, Description = "Amount 1")]
            public string searchamount1{ get; set; }

            /// <summary>
            /// The second operator accepts only &lt; or &lt;=, so amount 2 can act only as an upper
            /// limit, as in &gt; 2000.32 with &lt;= 4000.54.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "<=", Required = false, Description = "Amount 2 type")]
            public string searchamount2type { get; set; }
            
            /// <summary>
            /// Upper amount as a string. It is not parsed or compared with searchamount1 here.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "4000.54", Required = false, Description = "Amount 2")]
            public string searchamount2{ get; set; }
            
            /// <summary>
            /// The text criteria from here through searchcredname share a 35-character cap. Null
            /// passes, and a 36-character value is rejected.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "01", Required = false, Description = "Exact or partial Bank transaction code")]
            public string searchdescription{ get; set; }
            
            /// <summary>
            /// Reference criterion, which may be exact or partial, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "XCW-723132Z", Required = false, Description = "Exact or partial Reference")]
            public string searchreference{ get; set; }
            
            /// <summary>
            /// Check number criterion, kept as text so that leading zeros such as "0001" are
            /// preserved.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "0001", Required = false, Description = "Exact or partial Check number")]
            public string searchchecknum{ get; set; }
            
            /// <summary>
            /// Instruction Id criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "INSTRID", Required = false, Description = "Exact or partial Instruction Id")]
            public string searchinstrid{ get; set; }
            
            /// <summary>
            /// EndToEnd Id criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "ENDID", Required = false, Description = "Exact or partial EndToEnd Id")]
            public string searchendid{ get; set; }
            
            /// <summary>
            /// Transaction Id criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "TRNID", Required = false, Description = "Exact or partial Transaction Id")]
            public string searchtrnid{ get; set; }
            
            /// <summary>
            /// Batch reference criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "REMREF", Required = false, Description = "Exact or partial Batch Reference")]
            public string searchpayinfoid{ get; set; }
            
            /// <summary>
            /// Bank reference criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "BKREF", Required = false, Description = "Exact or partial Bank Reference")]
            public string searchaccsrvref{ get; set; }
            
            /// <summary>
            /// Mandate Id criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "MDTEID", Required = false, Description = "Exact or partial Mandate Id")]
            public string searchmdteid{ get; set; }
            
            /// <summary>
            /// Debtor name criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "DEBNAME", Required = false, Description = "Exact or partial Debtor Name")]
            public string searchdebname{ get; set; }
            
            /// <summary>
            /// Creditor name criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "CREDNAME", Required = false, Description = "Exact or partial Creditor Name")]
            public string searchcredname{ get; set; }

            /// <summary>
            /// The transaction, instructed and countervalue amounts repeat the same operator
            /// pairing. Their first operator takes any of five, and their second only &lt; or
            /// &lt;=.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = ">", Required = false, Description = "Transaction Amount 1 type")]
            public string searchtrnamount1type { get; set; }

            /// <summary>
            /// Transaction amount lower value, as an unparsed string.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "2000.32", Required = false, Description = "Transaction Amount 1")]
            public string searchtrnamount1{ get; set; }

            /// <summary>
            /// Upper operator for the transaction amount, limited to &lt; or &lt;=.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "<", Required = false, Description = "Transaction Amount 2 type")]
            public string searchtrnamount2type { get; set; }

            /// <summary>
            /// Transaction amount upper value, as an unparsed string.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "4000.44", Required = false, Description = "Transaction Amount 2")]
            public string searchtrnamount2{ get; set; }

            /// <summary>
            /// First operator for the instructed amount, with all five comparisons allowed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = ">", Required = false, Description = "Instructed Amount 1 type")]
            public string searchinstramount1type { get; set; }

            /// <summary>
            /// Instructed amount first value, kept as a string.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "2000.32", Required = false, Description = "Instructed Amount 1")]
            public string searchinstramount1{ get; set; }

            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "<", Required = false, Description = "Instructed Amount 2 type")]
            public string searchinstramount2type { get; set; }

            /// <summary>
            /// Instructed amount upper value, paired with searchinstramount2type.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "4000.44", Required = false, Description = "Instructed Amount 2")]
            public string searchinstramount2{ get; set; }

            /// <summary>
            /// First operator for the countervalue amount, with all five comparisons allowed.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "=", "<", "<=", ">", ">=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = ">", Required = false, Description = "CounterValue Amount 1 type")]
            public string searchcontramount1type { get; set; }

            /// <summary>
            /// Countervalue amount first value, kept as a string.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "2000.32", Required = false, Description = "CounterValue Amount 1")]
            public string searchcontramount1{ get; set; }
            
            /// <summary>
            /// Upper operator for the countervalue amount, limited to &lt; or &lt;=.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<", "<=" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "<", Required = false, Description = "CounterValue Amount 2 type")]
            public string searchcontramount2type { get; set; }

            /// <summary>
            /// Countervalue amount upper value, as an unparsed string.
            /// </summary>
            [DataMember]
            [DataType(DataType.Currency)]
            [SwaggerWcfPropertyAttribute(Example = "4000.44", Required = false, Description = "CounterValue Amount 2")]
            public string searchcontramount2{ get; set; }

            /// <summary>
            /// Currency for the transaction amount criteria, at most 3 characters.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "USD", Required = false, Description = "Transaction Amount Currency")]
            public string searchtrnamountcurr{ get; set; }

            /// <summary>
            /// Currency for the instructed amount criteria, at most 3 characters.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "USD", Required = false, Description = "Instructed Amount Currency")]
            public string searchinstramountcurr{ get; set; }

            /// <summary>
            /// Currency for the countervalue amount criteria, at most 3 characters.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "USD", Required = false, Description = "CounterValue Amount Currency")]
            public string searchcontramountcurr{ get; set; }
             
            /// <summary>
            /// Initialized to true, as on the balance history filter.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
            
            /// <summary>
            /// Initialized to "SHOW". Only HIDE, SHOW or ONLY pass the list check.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "HIDE", "SHOW", "ONLY" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "true", Required = false, Description = "Show manual balance corrections : HIDE, SHOW (default) or ONLY")]
            public string showcorrect { get; set; } = "SHOW";

        }


        //-----------------------------------------------------------------------------
        public class AccountTransactionsListReq
        {
            /// <summary>
            /// Optional criteria object, with no Required attribute.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Required = false, Description = "Data filter")]
            public AccountTransactionsListFilter filter { get; set; }

            /// <summary>
            /// Count flag, false unless it is set.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get number of transactions : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// The reply's originlist, entitylist, banklist, currencylist and types fields are
            /// there to carry these filter lists.
            /// </summary>
            [DataMember]
            [SwaggerWcfPropertyAttribute(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// One of ten column names, initialized to "ACCOUNT".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ACCOUNT", "ENTITY", "BANK", "DESCRIPTION", "REFERENCE", "AMOUNT", "BOOKINGDATE", "VALUEDATE", "TYPE", "NBDETAILS" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), ENTITY, BANK, DESCRIPTION, REFERENCE, AMOUNT, BOOKINGDATE, VALUEDATE, TYPE, NBDETAILS")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            /// <summary>
            /// ASC or DESC, initialized to "DESC".
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";
            
            /// <summary>
            /// Inclusive range from 1 to 1000, starting at 1000.
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfPropertyAttribute(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;
            
            /// <summary>
            /// Pages are numbered from 1, inclusive up to 100000.
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfPropertyAttribute(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }


        //-----------------------------------------------------------------------------
        public class AccountTransactionsListRep
        {
            /// <summary>
            /// Error information for the transaction list call.
            /// </summary>
            public Erreur error;
            /// <summary>
            /// Page of transactions, typed with the DALLEMEX.ACCTSTMT model.
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountTransaction> accounttransactionlist;
            /// <summary>
            /// Record count field, tied to the request's bGetCount flag.
            /// </summary>
            public int totalRecords;
            /// <summary>
            /// Origin values for the filter lists.
            /// </summary>
            public List<string> originlist;
            /// <summary>
            /// Entity values for the filter lists.
            /// </summary>
            public List<string> entitylist;
            /// <summary>
            /// Bank values for the filter lists.
            /// </summary>
            public List<string> banklist;
            /// <summary>
            /// Currency entries, typed with DTSCOMMONPAY.SERVEROBRLib.Ccy rather than plain
            /// strings.
            /// </summary>
            public List<DTSCOMMONPAY.SERVEROBRLib.Ccy> currencylist;
            /// <summary>
            /// Type data, returned as a single string rather than a list.
            /// </summary>
            public string types;
        }




        //-----------------------------------------------------------------------------
        public partial class AccountDetailsListFilter
        {
            /// <summary>
            /// Required together with the list check means only the strings "0" or "1" are
            /// accepted.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfPropertyAttribute(Example = "0", Required = true, Description = "Intraday transaction flag (0 for NO, 1 for YES)")]
            public string intra{ get; set; }

            /// <summary>
            /// RegularExpressionAttribute requires the whole string to match, so "1534" passes
            /// while "1534a" or "-5" fail. The .NET \d also matches non-ASCII Unicode digits.
            /// Required rejects null and empty values, which the pattern check alone lets through.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression(@"\d{1,16}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]  // Max integer ! 16 digits
            [SwaggerWcfPropertyAttribute(Example = "1534", Required = true, Description = "Statement Id")]
            public string identry{ get; set; }

            /// <summary>
            /// Exactly 12 characters when present, as on the transaction filter. Null passes.
            /// </summary>
            [DataMember]
            [StringLength(12, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.", MinimumLength = 12)]
            [SwaggerWcfPropertyAttribute(Example = "000500010000", Required = false, Description = "Type (in dts_cbidesc.json)")]
            public string type{ get; set; }

            /// <summary>
            /// Bank transaction code criterion, which may be exact or partial, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "01", Required = false, Description = "Exact or partial Bank transaction code")]
            public string searchdescription{ get; set; }
            
            /// <summary>
            /// Reference criterion, up to 35 characters.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "XCW-723132Z", Required = false, Description = "Exact or partial Reference")]
            public string searchreference{ get; set; }
            
            /// <summary>
            /// Check number criterion, kept as text so that leading zeros are preserved.
            /// </summary>
            [DataMember]
            [StringLength(35, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfPropertyAttribute(Example = "0001", Required = false, Description = "Exact or partial Check number")]
            public string searchchecknum{ get; set; }
        }



    }

}

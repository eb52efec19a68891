using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        public partial class AccountConsolidatedBalancesListFilter
        {
            /// <summary>
            /// Bank description
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            /// <summary>
            /// Balance date to (excluded), yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            /// <summary>
            /// Use intradays
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
        }

        /// <summary>
        /// Request for the consolidated balances list, one row per account group. Property
        /// initializers set the defaults, so any member left out of the request keeps GROUP, DESC,
        /// a page size of 1000 and page 1 rather than an empty string or 0. With pages counted from
        /// 1, page 3 at a size of 100 covers records 201 to 300. Input is capped at page 100000 of
        /// size 1000, which is 100,000,000 records.
        /// </summary>
        public class AccountConsolidatedBalancesListReq
        {
            /// <summary>
            /// Filter data
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountConsolidatedBalancesListFilter filter { get; set; }

            /// <summary>
            /// If true Number of statements will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// If true filters lists for origin and count list will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Column used by sorting, GROUP is default
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "GROUP", "NBACCOUNTS", "CLOSINGAMOUNT", "NEXTCLOSINGAMOUNT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "GROUP", Required = false, Description = "Sorted column : GROUP (default), NBACCOUNTS, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "GROUP";

            /// <summary>
            /// Sort order, possible values are "ASC", "DESC" (By default)
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Page size, 1000 is default
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number, 1 is default
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply to the group list request. The class has no DataContract attribute, so all of its
        /// public fields are serialized. Unlike the bank and account replies, it also carries
        /// grouplist.
        /// </summary>
        public class AccountConsolidatedBalancesListRep
        {
            /// <summary>
            /// Error details for the call. It is declared as a field with no DataMember, next to
            /// the data fields in the same reply.
            /// </summary>
            public BKSTMT.Erreur error;

            /// <summary>
            /// List of account balance
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountConsolidatedBalance> accountbalancelist;

            /// <summary>
            /// Total records found
            /// </summary>
            public int totalRecords;

            /// <summary>
            /// Origin list
            /// </summary>
            public List<string> originlist;

            /// <summary>
            /// Entity list
            /// </summary>
            public List<string> entitylist;

            /// <summary>
            /// Bank list
            /// </summary>
            public List<string> banklist;

            /// <summary>
            /// Group list
            /// </summary>
            public List<string> grouplist;
        }

        /// <summary>
        /// Filter for the history of one account group. The Required attributes cover balancetype,
        /// origin and group, so a null or empty value for any of them fails validation.
        /// searchdateto is exclusive: from 2020-11-19 to 2020-11-20 covers the single day
        /// 2020-11-19. The closing amount bounds are strings checked against the full Int64 range.
        /// useintradays starts as true, so intraday entries count unless the caller sends false.
        /// </summary>
        public class AccountConsolidatedBalancesHistoFilter
        {
            /// <summary>
            /// Type of balance : "0" = transaction date, "1" = value date
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype { get; set; }

            /// <summary>
            /// Origin
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Group
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "GRPSAGE", Required = false, Description = "Group")]
            public string group { get; set; }

            /// <summary>
            /// Balance date from, yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Balance date from : yyyy-MM-dd for a date")]
            public string searchdatefrom { get; set; }

            /// <summary>
            /// Balance date to (excluded), yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            /// <summary>
            /// Balance closing amount from
            /// </summary>
            [DataMember]
            [Range(Int64.MinValue, Int64.MaxValue, ErrorMessage = "Please enter valid long Number")]
            [SwaggerWcfProperty(Example = "-2000", Required = false, Description = "Balance closing amount from")]
            public string searchclosbalfrom { get; set; }

            /// <summary>
            /// Balance closing amount to
            /// </summary>
            [DataMember]
            [Range(Int64.MinValue, Int64.MaxValue, ErrorMessage = "Please enter valid long Number")]
            [SwaggerWcfProperty(Example = "2000", Required = false, Description = "Balance closing amount to")]
            public string searchclosbalto { get; set; }

            /// <summary>
            /// Use intradays
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
        }

        /// <summary>
        /// History request for one account group. It has no sort members, and no bGetFiltersList,
        /// so the caller cannot choose the order of the history rows. The paging rules match the
        /// list requests: size 1 to 1000 with a default of 1000, and page 1 to 100000 with a
        /// default of 1. A value of 0 or below fails the Range check instead of being read as
        /// "all".
        /// </summary>
        public class AccountConsolidatedBalancesHistoReq
        {
            /// <summary>
            /// Filter data
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountConsolidatedBalancesHistoFilter filter { get; set; }

            /// <summary>
            /// If true Number of statements will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Page size, 1000 is default
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number, 1 is default
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply to the group history request. It holds only the error, the rows and totalRecords,
        /// with no filter lists.
        /// </summary>
        public class AccountConsolidatedBalancesHistoRep
        {
            /// <summary>
            /// Error details for the group history call.
            /// </summary>
            public BKSTMT.Erreur error;

            /// <summary>
            /// List of account balance
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountConsolidatedBalanceHisto> accountbalancelist;

            /// <summary>
            /// Total records found
            /// </summary>
            public int totalRecords;
        }

        /// <summary>
        /// Filter for the per-bank balance list. Each member is optional at the attribute level.
        /// creditindicator accepts only "&lt;NONE&gt;", "0" or "1", and any other text, including
        /// an empty string, fails the list check. accountcurr is limited to 3 characters and
        /// account to 34.
        /// </summary>
        public class AccountBankBalancesListFilter
        {
            /// <summary>
            /// Type of balance : "0" = transaction date
            ///                   "1" = value date
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype { get; set; }

            /// <summary>
            /// Origin
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Bank.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Credit/debit indicator : 0 = Debtor, 1 = Creditor
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// Exact or partial account number
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            /// <summary>
            /// Account currency
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Bank description
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "Banque Nationale de Paris", Required = false, Description = "Bank description")]
            public string libbank { get; set; }

            /// <summary>
            /// Balance date to (excluded), yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            /// <summary>
            /// Use intradays
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
        }

        /// <summary>
        /// Request for the per-bank balance list. The default sort is BANK in DESC order.
        /// sortedColumn must match one of the five listed names exactly, and sortOrder must be ASC
        /// or DESC. Setting bGetFiltersList asks for originlist, entitylist and banklist in the
        /// reply, and setting bGetCount asks for totalRecords.
        /// </summary>
        public class AccountBankBalancesListReq
        {
            /// <summary>
            /// Filter data
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountBankBalancesListFilter filter { get; set; }

            /// <summary>
            /// If true Number of statements will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// If true filters lists for origin and count list will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Column used by sorting, BANK is default
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "BANK", "LIBBANK", "NBACCOUNTS", "CLOSINGAMOUNT", "NEXTCLOSINGAMOUNT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "BANK", Required = false, Description = "Sorted column : BANK (default), LIBBANK, NBACCOUNTS, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "BANK";

            /// <summary>
            /// Sort order, possible values are "ASC", "DESC" (By default)
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Page size, 1000 is default
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number, 1 is default
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply to the bank list request. It carries origin, entity and bank lists, and no group
        /// list.
        /// </summary>
        public class AccountBankBalancesListRep
        {
            /// <summary>
            /// Error details for the bank list call.
            /// </summary>
            public BKSTMT.Erreur error;

            /// <summary>
            /// List of account balance
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountBankBalance> accountbalancelist;

            /// <summary>
            /// Total records found
            /// </summary>
            public int totalRecords;

            /// <summary>
            /// Origin list
            /// </summary>
            public List<string> originlist;

            /// <summary>
            /// Entity list
            /// </summary>
            public List<string> entitylist;

            /// <summary>
            /// Bank list
            /// </summary>
            public List<string> banklist;
        }

        /// <summary>
        /// Filter for the balance history of one bank in one currency. balancetype, origin, bank
        /// and accountcurr are all Required. accountcurr allows at most 3 characters, which fits
        /// three-letter codes such as EUR. The date bounds follow the same rule as the other
        /// filters: from is included and to is excluded.
        /// </summary>
        public class AccountBankBalancesHistoFilter
        {
            /// <summary>
            /// Type of balance : "0" = transaction date, "1" = value date
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype { get; set; }

            /// <summary>
            /// Origin
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Bank
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = true, Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Account currency
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Balance date from, yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-19", Required = false, Description = "Balance date from : yyyy-MM-dd for a date")]
            public string searchdatefrom { get; set; }

            /// <summary>
            /// Balance date to (excluded), yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            /// <summary>
            /// Balance closing amount from
            /// </summary>
            [DataMember]
            [Range(Int64.MinValue, Int64.MaxValue, ErrorMessage = "Please enter valid long Number")]
            [SwaggerWcfProperty(Example = "-2000", Required = false, Description = "Balance closing amount from")]
            public string searchclosbalfrom { get; set; }

            /// <summary>
            /// Balance closing amount to
            /// </summary>
            [DataMember]
            [Range(Int64.MinValue, Int64.MaxValue, ErrorMessage = "Please enter valid long Number")]
            [SwaggerWcfProperty(Example = "2000", Required = false, Description = "Balance closing amount to")]
            public string searchclosbalto { get; set; }

            /// <summary>
            /// Use intradays
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
        }

        /// <summary>
        /// History request for one bank and currency. It carries paging and a count flag only, with
        /// no sort or filter-list options.
        /// </summary>
        public class AccountBankBalancesHistoReq
        {
            /// <summary>
            /// Filter data
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountBankBalancesHistoFilter filter { get; set; }

            /// <summary>
            /// If true Number of statements will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// Page size, 1000 is default
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number, 1 is default
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply to the bank history request. It holds the error, the rows and totalRecords.
        /// </summary>
        public class AccountBankBalancesHistoRep
        {
            /// <summary>
            /// Error details for the bank history call.
            /// </summary>
            public BKSTMT.Erreur error;

            /// <summary>
            /// List of account balance
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountBankBalanceHisto> accountbalancelist;

            /// <summary>
            /// Total records found
            /// </summary>
            public int totalRecords;
        }

        /// <summary>
        /// Filter for the per-account balance list. Every criterion is optional, but a value that
        /// is present must pass its check. creditindicator accepts only "&lt;NONE&gt;", "0" or "1".
        /// account takes up to 34 characters and may be exact or partial. Only an upper date,
        /// searchdateto, is given, and it is exclusive. Its Swagger text marks balancetype as
        /// required, yet there is no Required attribute on it, so a null value is not rejected by
        /// that attribute.
        /// </summary>
        public class AccountBalancesListFilter
        {
            /// <summary>
            /// Type of balance : "0" = transaction date, "1" = value date
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype { get; set; }

            /// <summary>
            /// Origin
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = false, Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Entity
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SAGE", Required = false, Description = "Entity")]
            public string entity { get; set; }

            /// <summary>
            /// Bank
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP", Required = false, Description = "Bank")]
            public string bank { get; set; }

            /// <summary>
            /// Group
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "GRPSAGE", Required = false, Description = "Group")]
            public string group { get; set; }

            /// <summary>
            /// Credit/debit indicator : 0 = Debtor, 1 = Creditor
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = false, Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)")]
            public string creditindicator { get; set; }

            /// <summary>
            /// Exact or partial account number
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001", Required = false, Description = "Exact or partial account number")]
            public string account { get; set; }

            /// <summary>
            /// Account currency
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = false, Description = "Currency account")]
            public string accountcurr { get; set; }

            /// <summary>
            /// Account description
            /// </summary>
            [DataMember]
            [StringLength(255, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "BNP SAGE Account", Required = false, Description = "Account description")]
            public string libaccount { get; set; }

            /// <summary>
            /// Balance date to (excluded), yyyy-MM-dd for a date
            /// </summary>
            [DataMember]
            [DataType(DataType.DateTime)]
            [SwaggerWcfProperty(Example = "2020-11-20", Required = false, Description = "Balance date to (excluded) : yyyy-MM-dd for a date")]
            public string searchdateto { get; set; }

            /// <summary>
            /// Use intradays
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "true", Required = false, Description = "Use intraday transactions : true (default) or false")]
            public bool useintradays { get; set; } = true;
        }

        /// <summary>
        /// Request for the per-account balance list. The default sort is ACCOUNT in DESC order. The
        /// allowed columns differ from those of the bank and group requests, so a name valid there,
        /// such as NBACCOUNTS, is rejected here.
        /// </summary>
        public class AccountBalancesListReq
        {
            /// <summary>
            /// Filter data
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Required = false, Description = "Data filter")]
            public AccountBalancesListFilter filter { get; set; }

            /// <summary>
            /// If true Number of statements will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get number of statements : true or false (default)")]
            public bool bGetCount { get; set; }

            /// <summary>
            /// If true filters lists for origin and count list will be returned. False is default
            /// </summary>
            [DataMember]
            [SwaggerWcfProperty(Example = "false", Required = false, Description = "Get filters lists : true or false (default)")]
            public bool bGetFiltersList { get; set; }

            /// <summary>
            /// Column used by sorting, ACCOUNT is default
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ACCOUNT", "DESCRIPTION", "ENTITY", "BANK", "CLOSINGAMOUNT", "NEXTCLOSINGAMOUNT" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ACCOUNT", Required = false, Description = "Sorted column : ACCOUNT (default), DESCRIPTION, ENTITY, BANK, CLOSINGAMOUNT, NEXTCLOSINGAMOUNT")]
            public string sortedColumn { get; set; } = "ACCOUNT";

            /// <summary>
            /// Sort order, possible values are "ASC", "DESC" (By default)
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "ASC", "DESC" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "ASC", Required = false, Description = "Sort order : ASC, DESC (default)")]
            public string sortOrder { get; set; } = "DESC";

            /// <summary>
            /// Page size, 1000 is default
            /// </summary>
            [DataMember]
            [Range(1, 1000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "100", Required = false, Description = "Page size : from 1 to 1000 (default)")]
            public int pageSize { get; set; } = 1000;

            /// <summary>
            /// Page number, 1 is default
            /// </summary>
            [DataMember]
            [Range(1, 100000, ErrorMessage = "Value for {0} must be between {1} and {2}.")]
            [SwaggerWcfProperty(Example = "1", Required = false, Description = "Page number : from 1 (default) to 100000")]
            public int currentPage { get; set; } = 1;
        }

        /// <summary>
        /// Reply to the account list request. It carries the same filter lists as the bank reply.
        /// </summary>
        public class AccountBalancesListRep
        {
            /// <summary>
            /// Error details for the account list call.
            /// </summary>
            public BKSTMT.Erreur error;

            /// <summary>
            /// List of account balance
            /// </summary>
            public List<DALLEMEX.ACCTSTMT.AccountBalance> accountbalancelist;

            /// <summary>
            /// Total records found
            /// </summary>
            public int totalRecords;

            /// <summary>
            /// Origin list
            /// </summary>
            public List<string> originlist;

            /// <summary>
            /// Entity list
            /// </summary>
            public List<string> entitylist;

            /// <summary>
            /// Bank list
            /// </summary>
            public List<string> banklist;
        }

        public partial class AccountBalancesHistoFilter
        {
            /// <summary>
            /// Type of balance : "0" = transaction date, "1" = value date
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Example = "0", Required = true, Description = "Balance type : 0 for transaction date, 1 for value date")]
            public string balancetype { get; set; }

            /// <summary>
            /// Origin
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "SXA", Required = true, Description = "Origin")]
            public string origin { get; set; }

            /// <summary>
            /// Account number
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "30001000010000000000000", Required = true, Description = "Account number")]
            public string account { get; set; }

            /// <summary>
            /// Account currency
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Example = "EUR", Required = true, Description = "Currency account")]
            public string accountcurr { get; set; }
        }
    }
}

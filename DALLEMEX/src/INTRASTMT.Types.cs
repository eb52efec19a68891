/*
 * Declares the plain data shapes nested inside INTRASTMT for intraday statement exchanges: balance
 * and report summaries, paging and filter parameters, transactions, their details, and name/value
 * options. Each type is a bag of public fields with no behavior, so every rule about what a value
 * means lives in the code that fills or reads it. Each parameter type pairs paging fields and a
 * bGetCount flag with a matching filter object: sqlparamsrpt with sqlfilterrpt, sqlparamstrn with
 * sqlfiltertrn, and sqlparamsdet with sqlfilterdet. Transactions and details share the OtherInfos
 * type, which in turn holds lists of Charge and Interest entries. Amounts and dates are carried as
 * strings throughout.
 */
using System.Collections.Generic;
using DTSCOMMONPAY;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        #region REPORTING EXCHANGES
        /// <summary>
        /// Balance summary with no account field; it carries nbaccounts as an integer instead, and
        /// only closing, next-closing and variation amounts, with no dates or debit and credit
        /// totals.
        /// </summary>
        public class IntradayBankBalance
        {
            public string accountcurr;
            public int accountcurrnbdec;
            public int nbaccounts;
            public string description;
            public string origin;
            public string bank;
            /// <summary>
            /// Amounts here are text, not numbers, so any arithmetic or comparison on them needs
            /// parsing first; the only numeric fields in this type are accountcurrnbdec and
            /// nbaccounts.
            /// </summary>
            public string closingamount;
            public string nextclosingamount;
            public string nextvariation;
        }
        /// <summary>
        /// Per-account balance row: compared with IntradayBankBalance it adds account and entity, a
        /// date string beside each closing amount, and debit and credit totals with their integer
        /// counts.
        /// </summary>
        public class IntradayBalance
        {
            public string account;
            public string accountcurr;
            public int accountcurrnbdec;
            public string description;
            public string origin;
            public string entity;
            public string bank;
            public string closingamount;
            public string closingdate;
            public string nextclosingamount;
            public string nextclosingdate;
            /// <summary>
            /// The totals are strings while nbdebit and nbcredit are ints defaulting to 0, so a
            /// zero count and a null or empty total are separate states a reader has to handle on
            /// their own.
            /// </summary>
            public string totaldebit;
            public string totalcredit;
            public int nbdebit;
            public int nbcredit;
        }
        /// <summary>
        /// Report filter with a single criterion; a fresh instance names no statement.
        /// </summary>
        public class sqlfilterrpt
        {
            public string idstmt;
            public sqlfilterrpt()
            {
                // Assigning null here gives the same value C# already gives an unassigned string
                // field.
                idstmt = null;
            }
        }
        /// <summary>
        /// Paging request for reports: pageSize and currentPage have no defaults set here, so both
        /// start at 0, and filter stays null until assigned. Unlike the transaction and detail
        /// parameter types it has no sort column or sort order.
        /// </summary>
        public class sqlparamsrpt
        {
            public int pageSize;
            public int currentPage;
            public sqlfilterrpt filter;
            public bool bGetCount;
        }
        /// <summary>
        /// Report summary row keyed by the integer idrpt; the creation date and all totals are
        /// strings.
        /// </summary>
        public class IntradayReport
        {
            public int idrpt;
            public string creadate;
            public string totamount;
            public string accountcurr;
            public string totaldebit;
            public string totalcredit;
        }
        #endregion
        #region D TRANSACTIONS STATEMENT
        /// <summary>
        /// Transaction filter: statement, account and bank fields narrow the rows, and the search
        /// fields add date-range, text, identifier, name and amount criteria.
        /// </summary>
        public class sqlfiltertrn
        {
            public string idstmt;
            public string origin;
            public string entity;
            public string bank;
            public string creditindicator;
            public string type;
            public string account;
            public string accountcurr;
            /// <summary>
            /// The only non-string criterion in this filter; it sits next to account and defaults
            /// to false.
            /// </summary>
            public bool bMatchExactAccount;
            public string libbank;
            /// <summary>
            /// Booking and value date ranges come as from/to string pairs, and either end may be
            /// left null.
            /// </summary>
            public string searchbookingdatefrom;
            public string searchbookingdateto;
            public string searchvaluedatefrom;
            public string searchvaluedateto;
            /// <summary>
            /// Each amount criterion is a pair of a type string and a value string, numbered 1 and
            /// 2; the same pairing repeats for the trn, instr and cont amounts, and those three
            /// families each have their own currency field further down.
            /// </summary>
            public string searchamount1type;
            public string searchamount1;
            public string searchamount2type;
            public string searchamount2;
            public string searchdescription;
            public string searchreference;
            public string searchchecknum;
            public string searchinstrid;
            public string searchendid;
            public string searchtrnid;
            public string searchpayinfoid;
            public string searchaccsrvref;
            public string searchmdteid;
            public string searchdebname;
            public string searchcredname;
            public string searchtrnamount1type;
            public string searchtrnamount1;
            public string searchtrnamount2type;
            public string searchtrnamount2;
            public string searchinstramount1type;
            public string searchinstramount1;
            public string searchinstramount2type;
            public string searchinstramount2;
            public string searchcontramount1type;
            public string searchcontramount1;
            public string searchcontramount2type;
            public string searchcontramount2;
            public string searchtrnamountcurr;
            public string searchinstramountcurr;
            public string searchcontramountcurr;
            //Default filter
            public sqlfiltertrn()
            {
                // Every assignment below matches the value C# gives an unassigned field, so a new
                // filter starts with no criterion filled and bMatchExactAccount false.
                idstmt = null;
                origin = null;
                entity = null;
                bank = null;
                creditindicator = null;
                type = null;
                account = null;
                accountcurr = null;
                bMatchExactAccount = false;
                libbank = null;
                searchbookingdatefrom = null;
                searchbookingdateto = null;
                searchvaluedatefrom = null;
                searchvaluedateto = null;
                searchamount1type = null;
                searchamount1 = null;
                searchamount2type = null;
                searchamount2 = null;
                searchdescription = null;
                searchreference = null;
                searchchecknum = null;
                searchinstrid = null;
                searchendid = null;
                searchtrnid = null;
                searchpayinfoid = null;
                searchaccsrvref = null;
                searchmdteid = null;
                searchdebname = null;
                searchcredname = null;
                searchtrnamount1type = null;
                searchtrnamount1 = null;
                searchtrnamount2type = null;
                searchtrnamount2 = null;
                searchinstramount1type = null;
                searchinstramount1 = null;
                searchinstramount2type = null;
                searchinstramount2 = null;
                searchcontramount1type = null;
                searchcontramount1 = null;
                searchcontramount2type = null;
                searchcontramount2 = null;
                searchtrnamountcurr = null;
                searchinstramountcurr = null;
                searchcontramountcurr = null;
            }
        }
        /// <summary>
        /// Adds sortedColumn and sortOrder, both free strings, to the paging fields; its filter is
        /// a sqlfiltertrn that stays null until assigned.
        /// </summary>
        public class sqlparamstrn
        {
            public string sortedColumn;
            public string sortOrder;
            public int pageSize;
            public int currentPage;
            public sqlfiltertrn filter;
            public bool bGetCount;
        }
        /// <summary>
        /// One charge entry; every field, including the amounts and rates, is held as text.
        /// </summary>
        public class Charge
        {
            public string chgtype;
            public string chgamnt;
            public string chgcurr;
            public string chgtrat;
            public string chgtamnt;
            public string chgtcurr;
            public string chgtotchamnt;
            public string chgtotchcurr;
            public string chgrat;
            public string chgbear;
            public string chgtid;
        }
        /// <summary>
        /// Interest entry as a type, amount and currency triple, all strings.
        /// </summary>
        public class Interest
        {
            public string inttype;
            public string intamnt;
            public string intcurr;
        }
        /// <summary>
        /// Extended information block reused by both IntradayTransaction and IntradayDetail, so any
        /// field added here shows up on both.
        /// </summary>
        public class OtherInfos
        {
            public string otherdesc;
            public string msgident;
            public string etoeid;
            public string instrid;
            public string trnid;
            public string chknum;
            public string mdtid;
            public string revindic;
            public string btcode;
            public string btfamcod;
            public string btsubfamcod;
            public string btloccod;
            public string btloccodiss;
            public string payinfoid;
            public string accsrvref;
            public string subtofee;
            /// <summary>
            /// The instramount, trnamount and contamount families repeat the same eight suffixes:
            /// amount, curr, srccurr, tgtcurr, unicurr, exchrate, exchcont and quotdate, all as
            /// strings.
            /// </summary>
            public string instramount;
            public string instramountcurr;
            public string instramountsrccurr;
            public string instramounttgtcurr;
            public string instramountunicurr;
            public string instramountexchrate;
            public string instramountexchcont;
            public string instramountquotdate;
            public string trnamount;
            public string trnamountcurr;
            public string trnamountsrccurr;
            public string trnamounttgtcurr;
            public string trnamountunicurr;
            public string trnamountexchrate;
            public string trnamountexchcont;
            public string trnamountquotdate;
            public string contamount;
            public string contamountcurr;
            public string contamountsrccurr;
            public string contamounttgtcurr;
            public string contamountunicurr;
            public string contamountexchrate;
            public string contamountexchcont;
            public string contamountquotdate;
            public string netofch;
            public string availdate;
            public string availnbdays;
            /// <summary>
            /// The deb and cred blocks run in parallel as name, addr, id, code, acc and accid, and
            /// the ult variants repeat name, addr, id and code; only ultcred also carries a bic
            /// field.
            /// </summary>
            public string debname;
            public string debaddr;
            public string debid;
            public string debcode;
            public string debacc;
            public string debaccid;
            public string ultdebname;
            public string ultdebaddr;
            public string ultdebid;
            public string ultdebcode;
            public string credname;
            public string credaddr;
            public string credid;
            public string credcode;
            public string credacc;
            public string credaccid;
            public string ultcredname;
            public string ultcredaddr;
            public string ultcredbic;
            public string ultcredid;
            public string ultcredcode;
            public string purpcode;
            public string reminfo;
            public string reminforef;
            public string remid;
            public string intbksettdate;
            /// <summary>
            /// The x-prefixed amounts come in base and target pairs, each with its own currency
            /// string, next to xamount, xtype and xrate.
            /// </summary>
            public string xamount;
            public string xtype;
            public string xrate;
            public string xbamountcurr;
            public string xbamount;
            public string xtamountcurr;
            public string xtamount;
            public string rinfocode;
            public string rinfobic;
            public string rinforcode;
            public string nature;
            public string decimxchgrate;
            public string xchgrate;
            public string seqrep;
            /// <summary>
            /// Neither list has an initializer, so each is null, not empty, until a caller assigns
            /// one, and readers must check before iterating.
            /// </summary>
            public List<Charge> charges;
            public List<Interest> inters;
        }
        /// <summary>
        /// One statement entry with its account context repeated on each row; identry and nbdetails
        /// are ints, and otherinfos stays null unless set, since nothing here creates it.
        /// </summary>
        public class IntradayTransaction
        {
            public string account;
            public string accountcurr;
            public string origin;
            public string entity;
            public string bank;
            public string closingdate;
            public int identry;
            public string type;
            public string reference;
            public string description;
            public string amount;
            public string currency;
            public string bookingdate;
            public string valuedate;
            public int nbdetails;
            public OtherInfos otherinfos;
        }
        #endregion
        #region D DETAILS
        /// <summary>
        /// Detail filter: identry is a string here although IntradayTransaction.identry is an int,
        /// so a value taken from a transaction has to be turned into text before it is set. The
        /// remaining fields repeat the description, reference, identifier, name and amount criteria
        /// of sqlfiltertrn, without its account, bank or date ones.
        /// </summary>
        public class sqlfilterdet
        {
            public string identry;
            public string type;
            public string searchdescription;
            public string searchreference;
            public string searchchecknum;
            public string searchinstrid;
            public string searchendid;
            public string searchtrnid;
            public string searchpayinfoid;
            public string searchaccsrvref;
            public string searchmdteid;
            public string searchdebname;
            public string searchcredname;
            public string searchtrnamount1type;
            public string searchtrnamount1;
            public string searchtrnamount2type;
            public string searchtrnamount2;
            public string searchinstramount1type;
            public string searchinstramount1;
            public string searchinstramount2type;
            public string searchinstramount2;
            public string searchcontramount1type;
            public string searchcontramount1;
            public string searchcontramount2type;
            public string searchcontramount2;
            public string searchtrnamountcurr;
            public string searchinstramountcurr;
            public string searchcontramountcurr;
            public sqlfilterdet()
            {
                // As in sqlfiltertrn, these assignments equal the language defaults, so a new
                // detail filter has no criterion set.
                identry = null;
                type = null;
                searchdescription = null;
                searchreference = null;
                searchchecknum = null;
                searchinstrid = null;
                searchendid = null;
                searchtrnid = null;
                searchpayinfoid = null;
                searchaccsrvref = null;
                searchmdteid = null;
                searchdebname = null;
                searchcredname = null;
                searchtrnamount1type = null;
                searchtrnamount1 = null;
                searchtrnamount2type = null;
                searchtrnamount2 = null;
                searchinstramount1type = null;
                searchinstramount1 = null;
                searchinstramount2type = null;
                searchinstramount2 = null;
                searchcontramount1type = null;
                searchcontramount1 = null;
                searchcontramount2type = null;
                searchcontramount2 = null;
                searchtrnamountcurr = null;
                searchinstramountcurr = null;
                searchcontramountcurr = null;
            }
        }
        /// <summary>
        /// Same shape as sqlparamstrn, including the sort strings, but its filter is a
        /// sqlfilterdet.
        /// </summary>
        public class sqlparamsdet
        {
            public string sortedColumn;
            public string sortOrder;
            public int pageSize;
            public int currentPage;
            public sqlfilterdet filter;
            public bool bGetCount;
        }
        /// <summary>
        /// Detail row with no account or date fields; its key identrydetails is a string, and
        /// otherinfos reuses the OtherInfos shape with its charge and interest lists.
        /// </summary>
        public class IntradayDetail
        {
            public string identrydetails;
            public string type;
            public string reference;
            public string description;
            public string amount;
            public string currency;
            public OtherInfos otherinfos;
        }
        #endregion
        /// <summary>
        /// A single name and value pair, both strings; nothing here stops two options from sharing
        /// a name.
        /// </summary>
        public class IntradayOption
        {
            public string name;
            public string value;
        }
    }
}

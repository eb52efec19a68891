using System.Collections.Generic;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        #region SEARCHED-NOTIFICATION

        /// <summary>
        /// If these types go through Newtonsoft.Json, public fields are written and read under
        /// their exact names. Renaming one changes its JSON key, and values sent under the old key
        /// are silently ignored.
        /// </summary>
        public class sqlfilternotif
        {
            /// <summary>
            /// Every criterion starts as null, so a new filter carries no values until the caller
            /// assigns them.
            /// </summary>
            public string origin = null;
            public string entity = null;
            public string bank = null;
            public string group = null;
            public string account = null;
            public string accountcurr = null;
            /// <summary>
            /// The one criterion that cannot be left unset, since a bool defaults to false rather
            /// than null.
            /// </summary>
            public bool bMatchExactAccount = false;
            public string description = null;
            public string type = null;
            /// <summary>
            /// Dates are plain strings and are not parsed or range-checked here, so a malformed
            /// date or a from later than to is not rejected at this level.
            /// </summary>
            public string searchdatefrom = null;
            public string searchdateto = null;
            public string withpendingstatus = null;
            public string withinfostatus = null;
            /// <summary>
            /// Date criteria come as type and value pairs, so a second pair can give another
            /// condition on the same date. The type strings are not checked here.
            /// </summary>
            public string searchdate1type = null;
            public string searchdate1 = null;
            public string searchdate2type = null;
            public string searchdate2 = null;
        }

        /// <summary>
        /// No initializers: filter starts null and pageSize and currentPage start at 0, so the
        /// caller must set them. Nothing here checks that pageSize is positive or that currentPage
        /// is in range.
        /// </summary>
        public class sqlparamsnotif
        {
            public string sortedColumn;
            public string sortOrder;
            public int pageSize;
            public int currentPage;
            public sqlfilternotif filter;
            /// <summary>
            /// Defaults to false, so a count is requested only when set explicitly.
            /// </summary>
            public bool bGetCount;
        }

        /// <summary>
        /// Totals are strings, so summing rows means parsing them. .NET parsing follows the current
        /// culture unless one is given, so "1,50" and "1.50" can read differently.
        /// </summary>
        public class OperationConsolidatedNotification
        {
            public string group;
            public string accountcurr;
            public int accountcurrnbdec;
            public int nbaccounts;
            public string origin;   //Only for the final list
            public string creationdate;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;     //Only for histo
        }

        /// <summary>
        /// The history rows carry no group, bank or account field, so on its own a history row
        /// cannot be told apart from the rows of another group.
        /// </summary>
        public class OperationConsolidatedNotificationHisto
        {
            public string creationdate;
            public int nbaccounts;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;                     //Only for histo
        }

        public class OperationBankNotification
        {
            public string accountcurr;
            public int accountcurrnbdec;
            public int nbaccounts;
            public string description;
            public string origin;		// <--for global view only
            public string bank;
            public string creationdate;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;                     //Only for histo
        }

        public class OperationBankNotificationHisto
        {
            public string creationdate;
            public int nbaccounts;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;                     //Only for histo
        }

        public class OperationNotification
        {
            public string account;
            public string accountcurr;
            public int accountcurrnbdec;
            public string description;
            public string origin;
            public string entity;
            public string bank;
            public string creationdate;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;                     //Only for histo
        }

        /// <summary>
        /// Holds a single total rather than separate debit and credit totals like the other rows.
        /// </summary>
        public class OperationNotificationType
        {
            public string accountcurr;
            public string type;
            public int nbope;
            public string total;
        }

        /// <summary>
        /// Unlike the other history shapes, this one keeps accountcurr.
        /// </summary>
        public class OperationNotificationHisto
        {
            public string accountcurr;
            public string creationdate;
            public int nbtype;
            public string totdebit;
            public string totcredit;
            public int nbope;
            public int corrdom;                     //Only for histo
        }

        #endregion

        #region SEARCHED-TRANSACTION

        public class sqlfiltertrn
        {
            public string idstmt = null;
            public string origin = null;
            public string entity = null;
            public string bank = null;
            public string creditindicator = null;
            public string status = null;
            public string withpendingstatus = null;
            public string withinfostatus = null;
            public string type = null;
            public string account = null;
            public string accountcurr = null;
            public bool bMatchExactAccount = false;
            public string libbank = null;
            public string searchbookingdatefrom = null;
            public string searchbookingdateto = null;
            public string searchcreationdatefrom = null;
            public string searchcreationdateto = null;
            /// <summary>
            /// Each amount criterion is a type and value pair, with two pairs per amount so a
            /// second bound can be given. Both halves are strings, so a number with a
            /// culture-specific decimal separator is not normalized here.
            /// </summary>
            public string searchamount1type = null;
            public string searchamount1 = null;
            public string searchamount2type = null;
            public string searchamount2 = null;
            public string searchdescription = null;
            public string searchreference = null;
            public string searchchecknum = null;
            public string searchinstrid = null;
            public string searchendid = null;
            public string searchtrnid = null;
            public string searchpayinfoid = null;
            public string searchaccsrvref = null;
            public string searchmdteid = null;
            public string searchdebname = null;
            public string searchcredname = null;
            /// <summary>
            /// The trn, instr and cont amounts repeat the same two-pair pattern. Each has its own
            /// currency criterion further down rather than sharing one.
            /// </summary>
            public string searchtrnamount1type = null;
            public string searchtrnamount1 = null;
            public string searchtrnamount2type = null;
            public string searchtrnamount2 = null;
            public string searchinstramount1type = null;
            public string searchinstramount1 = null;
            public string searchinstramount2type = null;
            public string searchinstramount2 = null;
            public string searchcontramount1type = null;
            public string searchcontramount1 = null;
            public string searchcontramount2type = null;
            public string searchcontramount2 = null;
            public string searchtrnamountcurr = null;
            public string searchinstramountcurr = null;
            public string searchcontramountcurr = null;
        }

        /// <summary>
        /// Same paging shape as sqlparamsnotif with the transaction filter. filter is null and the
        /// page values are 0 unless assigned.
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
            public string chgtid;    // ChargeId
        }

        public class Interest
        {
            public string inttype;
            public string intamnt;
            public string intcurr;
        }

        /// <summary>
        /// Shared by OperationTransaction and OperationDetail, so a field added or renamed here
        /// changes both row shapes. Every value is a string, including dates, rates and amounts, so
        /// nothing here checks their format. The charges and inters lists stay null until assigned,
        /// so check for null before iterating them.
        /// </summary>
        public class OtherInfos
        {
            public string valuedat;
            public string otherdesc;
            public string msgident;
            public string etoeid;
            public string instrid;
            public string trnid;
            public string chknum;
            public string mdtid;		// mandate reference

            public string revindic;
            public string portfolentdat;// entry date on the account

            public string ntrycod; //core code
            public string accept;	// lettre de change acceptée ?
            public string drwerref;		// référence tireur
            public string drweeref;		// référence tiré
            public string creadat;		// Issue date

            public string duedat;

            // Bill Transaction
            public string shlabdom;

            // transaction appariement specialisé  ou non specialisé
            public string btcode;
            public string btfamcod;
            public string btsubfamcod;
            public string btloccod;
            public string btloccodiss;

            // intermediate identification datas
            public string payinfoid;	// payinfoid sepa
            public string accsrvref;
            // Transaction dans sa devise d'origine
            public string instramount;		// instrid amount
            public string instramountcurr;	// instrid amount curr
            public string instramountsrccurr;			// iso src
            public string instramounttgtcurr;			// iso tgt
            public string instramountunicurr;			// iso uni
            public string instramountexchrate;			// rate
            public string instramountexchcont;			// DTS original CONT value in the event of a currency tax
            public string instramountquotdate;			// Quotation date

            // Transaction dans la devise du account
            public string trnamount;		// trn amount
            public string trnamountcurr;	// trn curr
            public string trnamountsrccurr;			// iso src
            public string trnamounttgtcurr;			// iso tgt
            public string trnamountunicurr;			// iso uni
            public string trnamountexchrate;			// rate
            public string trnamountexchcont;			// DTS original CONT value in the event of a currency tax
            public string trnamountquotdate;			// Quotation date

            // Transaction dans la devise de measurement pour totalisationx
            public string contamount;		// cont amount
            public string contamountcurr;	// cont curr
            public string contamountsrccurr;			// iso src
            public string contamounttgtcurr;			// iso tgt
            public string contamountunicurr;			// iso uni
            public string contamountexchrate;			// rate
            public string contamountexchcont;			// DTS original CONT value in the event of a currency tax
            public string contamountquotdate;			// Quotation date

            public string availdate;		// availability date
            public string availnbdays;		// no.  availability date

            // Parties
            public string debname;		// debtor name
            public string debaddr;		// debtor address
            public string debid;		// debtor id
            public string debcode;		// debtor code
            public string debacc;		// debtor account id
            public string ultdebname;		// ultimate debtor name
            public string ultdebaddr;		// ultimate debtor address
            public string ultdebid;		// ultimate debtor id
            public string credname;		// creditor name
            public string credaddr;		// creditor address
            public string credid;		// creditor id
            public string credacc;		// creditor account id
            public string ultcredname;		// ultimate creditor name
            public string ultcredaddr;		// ultimate creditor address
            public string ultcredid;		// ultimate creditor id

            public string purpcode;		// code purpose

            // Relevant information
            public string reminfo;		// free remittance information relationship
            public string reminforef;		// free remittance information reference
            public string remid;		// remittance id:  e.g. SWIFT row 121

            // Interest accrual informations
            public string intbksettdate;	// Interbank settlement date

            // Exchange information
            public string xamount;		// exchange financial instrument financial amount
            public string xtype;		// exchange financial instrument nature
            public string xrate;		// exchange financial instrument exchange rate
            public string xbamountcurr;	// exchange amount in base currency rep Ccy
            public string xbamount;		// exchange amount in base currency
            public string xtamountcurr;	// exchange amount in terms currency rep Ccy
            public string xtamount;		// exchange amount in terms currency

            // Regulatory reporting information
            public string rinfocode;		// remittance information code
            public string rinfobic;		// remittance information reported institution bic
            public string rinforcode;		// remittance information reported institution code
            public string rinfororignam;		// remittance information reported institution original name
            public string rinfororigid;		// remittance information reported institution original identifier
            public string rinforcode2;		// remittance information reported institution code
            public string rinforaddinfo;		// remittance information reported institution additional information
            public string rinfortransinitdat;	// remittance information reported institution initial transmission date

            public string nextremdat;		// next execution date
            public string nbrem;            // number of executions

            // Initiating party ULTIMATE DEBTOR
            public string initpartnam;
            public string initpartaddr;
            public string initpartcntry;
            public string initpartid;

            public string debcntry;		// debtor country
            public string debacccurr;		// debtor account currency
            public string ultdebcntry;		// ultimate debtor country

            public string credcntry;		// creditor country
            public string credacccurr;		// creditor account currency
            public string ultcredcntry;		// ultimate creditor country

            public string debagbic;		// debtor agent bic
            public string credagbic;		// creditor agent bic

            public string strreminfocod;		//structured remittance information: code

            public string addtrninfo;		// additional transaction information

            // identification Chèque ETEBAC, PNC, PNP ou PNV
            // réseau Bankline EUROPE : seuls les 2 chiffres de gauche de z3 sont significatifs 01 = RIB, 02 = IBAN.
            public string cmc7z3;
            public string cmc7z2;

            // Tags télécompensation
            public string telregvaldat;		// date valeur
            public string telregcpop;		// code opération
            public string telregadh;		// adherent
            public string telregindbalpaie;	// indicateur balance paiement
            public string telregbkcent;		// banque centralisatrice

            // SWIFT MT950
            public string corrdebacc;		// correspondant compte débit associé au compte client
            public string shcrednam;		// nom du shadow account crédité

            // Paiements ouvrant de crédits SWIFT mt103-202
            public string corrcredacc;		// current account associated with the client's account to be debited.

            // Transaction rejet SWIFT mt199
            public string refrejic; // SWIFT row 521 rejet de transfert

            // Charges éventuelles
            public List<Charge> charges;

            // Intérêts éventuels
            public List<Interest> inters;
        }

        /// <summary>
        /// otherinfos is null until assigned. nbdetails is a plain count and is not checked here
        /// against any list of OperationDetail rows.
        /// </summary>
        public class OperationTransaction
        {
            public string account;
            public string accountcurr;
            public string origin;
            public string entity;
            public string bank;
            public string creationdate;
            /// <summary>
            /// identry is an int here but travels as a string in sqlfilterdet.identry, so searching
            /// the details of a transaction needs a conversion such as ToString(). As an int it
            /// cannot be null, and an unassigned row reads 0.
            /// </summary>
            public int identry;
            public string type;
            public string status;
            public string reference;
            public string description;
            public string amount;
            public string currency;
            public string bookingdate;
            public int nbdetails;
            public OtherInfos otherinfos;
        }

        #endregion

        #region SEARCHED-TRANSACTION-DETAIL

        public class sqlfilterdet
        {
            //Transaction
            public string identry = null;
            public string type = null;

            //Details
            public string searchdescription = null;
            public string searchreference = null;
            public string searchchecknum = null;
            public string searchinstrid = null;
            public string searchendid = null;
            public string searchtrnid = null;
            public string searchpayinfoid = null;
            public string searchaccsrvref = null;
            public string searchmdteid = null;
            public string searchdebname = null;
            public string searchcredname = null;
            public string searchtrnamount1type = null;
            public string searchtrnamount1 = null;
            public string searchtrnamount2type = null;
            public string searchtrnamount2 = null;
            public string searchinstramount1type = null;
            public string searchinstramount1 = null;
            public string searchinstramount2type = null;
            public string searchinstramount2 = null;
            public string searchcontramount1type = null;
            public string searchcontramount1 = null;
            public string searchcontramount2type = null;
            public string searchcontramount2 = null;
            public string searchtrnamountcurr = null;
            public string searchinstramountcurr = null;
            public string searchcontramountcurr = null;
        }

        /// <summary>
        /// Same paging shape as sqlparamsnotif with the detail filter. filter is null and the page
        /// values are 0 unless assigned.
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
        /// identrydetails is a string, while the parent's identry is an int.
        /// </summary>
        public class OperationDetail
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

        #region SEARCHED-OPTIONS

        /// <summary>
        /// Name and value are both free strings. Nothing here keeps names unique, so a list of
        /// options can hold the same name twice.
        /// </summary>
        public class OperationOption
        {
            public string name;
            public string value;
        }

        #endregion
    }
}

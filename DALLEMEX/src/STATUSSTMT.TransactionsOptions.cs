/*
 * Runs a paged, filtered query over payment-status transactions, and reads and rewrites a user's
 * saved options, each through an ADODB connection opened from the logged-in user's connection
 * string. The nested classes carry request parameters (sort column, order, page size, 1-based
 * page, filter, count flag) and the rows returned for files, remittances and transactions.
 * StatusTransactionsList turns each non-null filter field into an AND clause on the join from
 * m_GetTransactionSQL, numbers the rows with ROW_NUMBER ordered by m_GetTransactionSortedOrder,
 * and keeps one page. It can also count the whole filtered set. Small helpers escape quotes and
 * limit numbers, operators and sort direction before values go into SQL text.
 */
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace DALLEMEX
{
    public partial class STATUSSTMT
    {
        private static string _NULL_ = "#NULL#";

        public class sqlfilterfile
        {
            public string origin = null;
            public string bank = null;
            public string libbank = null;
            public string status = null;
            public string reference = null;
            public string statusdatefrom = null;
            public string statusdateto = null;

            public string statusorigin = null;
            public string laststatus = null;
        }

        public class sqlparamsfile
        {
            public string sortedColumn = null;
            public string sortOrder = null;
            public int pageSize = 0;
            public int currentPage = 0;
            public sqlfilterfile filter = null;
            public bool bGetCount = false;
        }

        /// <summary>
        /// Doubles every single quote so the value can sit inside an N'...' literal, so O'Brien
        /// becomes O''Brien. Null stays null, and String.Format writes null as empty text, so the
        /// literal becomes N''.
        /// </summary>
        private static string m_SqlText(string p_sValue)
        {
            return p_sValue == null ? null : p_sValue.Replace("'", "''");
        }

        /// <summary>
        /// Float style accepts surrounding spaces, a sign, a decimal point and an exponent, but no
        /// thousands separator. So "1e3" becomes "1000" and "12,5" becomes NULL. A comparison such
        /// as IDMES = NULL is never true in SQL, so text that does not parse yields an empty result
        /// rather than an error.
        /// </summary>
        private static string m_SqlNumber(string p_sValue)
        {
            decimal dValue;
            return decimal.TryParse(p_sValue, NumberStyles.Float, CultureInfo.InvariantCulture, out dValue)
                ? dValue.ToString(CultureInfo.InvariantCulture)
                : "NULL";
        }

        /// <summary>
        /// Only the listed comparison operators reach the SQL, after trimming, so " &gt;= " gives
        /// "&gt;=". Any other text, for example "LIKE", falls back to "=".
        /// </summary>
        private static string m_SqlOperator(string p_sOperator)
        {
            switch (p_sOperator.Trim())
            {
                case "=":
                case "<":
                case ">":
                case "<=":
                case ">=":
                case "<>":
                case "!=":
                    return p_sOperator.Trim();
                default:
                    return "=";
            }
        }

        /// <summary>
        /// Trims the input and compares it to DESC ignoring case. "desc" or " Desc " gives DESC.
        /// Null, empty text or any other word gives ASC.
        /// </summary>
        private static string m_SqlSortOrder(string p_sSortedOrder)
        {
            return String.Equals(p_sSortedOrder == null ? null : p_sSortedOrder.Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
        }

        /// <summary>
        /// Maps the column keys used by callers to columns or aliases of the derived table built in
        /// StatusTransactionsList. For example, ("AMOUNT", "desc") gives
        /// "ORIGINALTRNINSTRUCTEDAMOUNT DESC". The BANK key adds newest CREATIONDATETIME as a
        /// tie-breaker within each BIC.
        /// </summary>
        private static string m_GetTransactionSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {       
            p_sSortedOrder = m_SqlSortOrder(p_sSortedOrder);
            // A null column key is treated as BANK. ToUpper makes the key match regardless of
            // case.
            switch ((p_sSortedColumn ?? "BANK").ToUpper())
            {
                case "BANK": 
                    return String.Format("MESSAGEBIC {0}, CREATIONDATETIME DESC", p_sSortedOrder);
                case "LIBBANK": 
                    return String.Format("BANKDESC {0}", p_sSortedOrder);
                case "ORIGIN": 
                    return String.Format("VPNAME {0}", p_sSortedOrder);
                case "TRNID":
                    return String.Format("TRNID {0}", p_sSortedOrder);
                case "ACCOUNT":
                    return String.Format("ACCOUNT {0}", p_sSortedOrder);
                case "ACCOUNTOWNER":
                    return String.Format("ACCOUNTOWNER {0}", p_sSortedOrder);
                case "STATUS":
                    return String.Format("TRANSACTIONSTATUS {0}", p_sSortedOrder);
                case "STATUSDATE":
                    return String.Format("CREATIONDATETIME {0}", p_sSortedOrder);
                case "EXECDATE":
                    return String.Format("EXECDATE {0}", p_sSortedOrder);
                case "AMOUNT":
                    return String.Format("ORIGINALTRNINSTRUCTEDAMOUNT {0}", p_sSortedOrder);
                default: 
                    // An unknown key is used as a column name only if it has letters, digits and
                    // underscores alone. Otherwise it becomes CREATIONDATETIME, so ("foo bar",
                    // null) gives "CREATIONDATETIME ASC".
                    if (!p_sSortedColumn.All(c => char.IsLetterOrDigit(c) || c == '_'))
                        p_sSortedColumn = "CREATIONDATETIME";
                    return String.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
            }       
        }

        /// <summary>
        /// Returns the three-table join with the derived columns BANKDESC, TRNID, ACCOUNT and
        /// EXECDATE. StatusTransactionsList wraps this text as a derived table so its filters and
        /// ORDER BY can refer to those aliases by name.
        /// </summary>
        public string m_GetTransactionSQL(bool p_bOracle)
        {           
            // Drops the first four characters of the IBAN, which by the IBAN standard are the
            // country code and check digits, so FR76 followed by the domestic number yields only
            // the domestic number. Oracle uses SUBSTR and LENGTH, other databases SUBSTRING and
            // LEN.
            string sSubStr = p_bOracle ? "SUBSTR(REM.IBAN, 5, LENGTH(REM.IBAN) - 4)" : "SUBSTRING(REM.IBAN, 5, LEN(REM.IBAN) - 4)";

            // The text of m_strBankDesc is completed with "= MESSAGEBIC" inside parentheses to
            // produce BANKDESC. m_strOriginRights and m_strBankBicRights are placed directly after
            // VPNAME and MESSAGEBIC, so each must hold a whole predicate tail, operator included.
            // TRNID falls back to the instruction id when the end-to-end id is null or empty.
            // EXECDATE falls back to the collection date when the execution date is null.
            string sSql = String.Format(        
                "SELECT TRN.*, MSG.IDMES, MSG.VPNAME, MSG.MESSAGEBIC, " +
                "({0} = MESSAGEBIC) AS BANKDESC, " + 
                "CASE WHEN ORIGINALENDTOENDID IS NULL OR ORIGINALENDTOENDID = '' " +
                "THEN ORIGINALINSTRUCTIONID ELSE ORIGINALENDTOENDID END AS TRNID, " +
                "REM.ORIGINALPAYMENTINFORMATIONIDEN, " +
                sSubStr + " AS ACCOUNT, " + 
                "REM.ACCOUNTCURRENCY, REM.ACCOUNTOWNER, MSG.CREATIONDATETIME, " +
                "CASE WHEN ORIGINALTRNREQEXECUTIONDATE IS NULL " +             
                "THEN ORIGINALTRNREQCOLLECTIONDATE ELSE ORIGINALTRNREQEXECUTIONDATE END AS EXECDATE, " +
                "REM.PAYMENTCURRENCY, REM.ORIGINALCONTROLSUM, REM.ORIGINALNUMBEROFTRANSACTIONS, REM.ULTIMATE " +
                "FROM DTSACCTSTATUS_TRANSACTIONS TRN, DTSACCTSTATUS_REMITTANCE REM, DTSACCTSTATUS_MESSAGE MSG " +
                "WHERE TRN.IDRM = REM.IDRM " +
                "AND REM.IDMES = MSG.IDMES " +
                "AND VPNAME {1} AND MESSAGEBIC {2}", m_strBankDesc, m_strOriginRights, m_strBankBicRights);
            
            return sSql;
        }

        public class StatusFile
        {
            public string idmes;
            public string origin;
            public string bank;
            public string libbank;
            public string msgid;
            public string status;
            public string reference;
            public string statusdate;
            public string reffile;
            public int refnbtrn;
            public string statusreasoncode;
            public string statusorigin;
            public string statusinfos;
            public int nbrem;
            public int nbtrn;
        }

        public class sqlfilterremittance
        {
            public string idmes = null;
            public string origin = null;
            public string bank = null;
            public string libbank = null;
            public string account = null;
            public string status = null;
            public string remid = null;
            public string amount1type = null;
            public string amount1 = null;
            public string amount2type = null;
            public string amount2 = null;
            public string statusdatefrom = null;
            public string statusdateto = null;
            public string execdatefrom = null;
            public string execdateto = null;
            public string idultimate = null;
            public string accountowner = null;

            public string statusorigin = null;
            public string statusinfos = null;
            public string laststatus = null;
        }

        public class sqlparamsremittance
        {
            public string sortedColumn = null;
            public string sortOrder = null;
            public int pageSize = 0;
            public int currentPage = 0;
            public sqlfilterremittance filter = null;
            public bool bGetCount = false;
        }

        public class RemStatus
        {           
            public string status;
            public string nbtrn;
            public string amount;            
        }

        public class StatusRemittance
        {
            public string idrem;
            public string origin;
            public string bank;
            public string libbank;
            public string remid;
            public string account;
            public string accountowner;
            public string status;
            public string statusdate;
            public string execdate;
            public string amount;
            public int idnbtrn;
            public List<RemStatus> idstatus;
            public string idultimate;
            public string statusreasoncode;
            public string statusorigin;
            public string statusinfos;
            public int nbtrn;
        }

        /// <summary>
        /// In StatusTransactionsList each non-null field adds one AND clause. idmes and idrem must
        /// be numeric. origin, bank and status match exactly. Amounts pair an operator with a
        /// value, dates must be yyyy-MM-dd, and the other text fields match as substrings.
        /// </summary>
        public class sqlfiltertransaction
        {
            public string idmes = null;
            public string idrem = null;
            public string origin = null;
            public string bank = null;
            public string libbank = null;
            public string account = null;
            public string status = null;
            public string remid = null;
            public string trnid = null;
            public string description = null;
            public string amount1type = null;
            public string amount1 = null;
            public string amount2type = null;
            public string amount2 = null;
            public string statusdatefrom = null;
            public string statusdateto = null;
            public string execdatefrom = null;
            public string execdateto = null;
            public string accsrvref = null;
            public string credschid = null;
            public string mdteid = null;
            public string statusid = null;
            public string origcredschid = null;
            public string origmdteid = null;
            public string ultdebname = null;
            public string debname = null;
            public string debiban = null;
            public string debagid = null;
            public string ultcredname = null;
            public string credname = null;
            public string crediban = null;
            public string credagid = null;
            public string statusorigin = null;
        }

        /// <summary>
        /// currentPage is 1-based and, together with pageSize, selects a window of row numbers.
        /// bGetCount asks StatusTransactionsList for a second query that returns the total number
        /// of matching rows through its ref count.
        /// </summary>
        public class sqlparamstransaction
        {
            public string sortedColumn = null;
            public string sortOrder = null;
            public int pageSize = 0;
            public int currentPage = 0;
            public sqlfiltertransaction filter = null;
            public bool bGetCount = false;
        }

        public class OtherInfos
        {
            public string accsrvref;
            public string credschid;
            public string instrprio;
            public string seqtyp;
            public string catpurp;
            public string paymeth;
            public string mdteid;
            public string mdtedatsign;
            public string mdtefircolldat;
            public string mdtefincolldat;
            public string mdtefreq;
            public string mdteamendind;
            public string origmdteid;
            public string origcredschid;
            public string origcredagid;
            public string origdebname;
            public string origdebiban;
            public string origdebagid;
            public string origfincolldat;
            public string origfreq;
            public string ultdebname;
            public string debname;
            public string debiban;
            public string debagid;
            public string ultcredname;
            public string credname;
            public string crediban;
            public string credagid;
        }

        /// <summary>
        /// One instance is created and filled per returned row by m_FillStatusTransaction.
        /// otherinfos groups the mandate, debtor and creditor details.
        /// </summary>
        public class StatusTransaction
        {
            public string idtrn;
            public string origin;
            public string bank;
            public string libbank;
            public string trnid;
            public string remid;
            public string description;
            public string account;
            public string accountowner;
            public string status;
            public string statusdate;
            public string execdate;
            public string amount;
            public string idendid;
            public string idinstrid;
            public string iduetr;
            public string statusreasoncode;
            public string statusorigin;
            public string statusinfos;
            public string statusid;
            public string amountequiv;
            public string amountcurrtrn;
            public OtherInfos otherinfos;
        }

        /// <summary>
        /// Builds the filter text first, then opens the connection and runs the paged query. It
        /// runs the count query only when requested. The connection is closed on both success and
        /// failure, and any exception is passed back to the caller.
        /// </summary>
        public List<StatusTransaction> StatusTransactionsList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamstransaction p_oParams, ref int p_iCount) 
        {
            var list = new List<StatusTransaction>();
            ADODB.Connection cnn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rst = new ADODB.Recordset();

            try
            {
                Currency curr = new Currency();                               
                // Picks a locale identifier from the user's Lang code for the currency list. Any
                // code other than 0C or 0A gets 1033.
                List<Ccy> currencies = curr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                // Each clause starts with " AND ", so an empty filter leaves only the fixed IDRM
                // IS NOT NULL condition.
                string sFilter = "";

                // Numeric ids go through m_SqlNumber, so a non-numeric idmes produces "IDMES =
                // NULL" and no rows.
                if (p_oParams.filter.idmes != null) sFilter += String.Format(" AND IDMES = {0}", m_SqlNumber(p_oParams.filter.idmes));
                if (p_oParams.filter.idrem != null) sFilter += String.Format(" AND IDRM = {0}", m_SqlNumber(p_oParams.filter.idrem));
                if (p_oParams.filter.origin != null) sFilter += String.Format(" AND VPNAME = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.bank != null) sFilter += String.Format(" AND MESSAGEBIC = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                // Substring filters wrap the escaped text in % wildcards. Any % or _ typed by the
                // user keeps its LIKE wildcard meaning.
                if (p_oParams.filter.libbank != null) sFilter += String.Format(" AND BANKDESC LIKE N'%{0}%'", p_oParams.filter.libbank.Replace("'", "''"));
                if (p_oParams.filter.account != null) sFilter += String.Format(" AND ACCOUNT LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"));                
                if (p_oParams.filter.remid != null) sFilter += String.Format(" AND ORIGINALPAYMENTINFORMATIONIDEN LIKE N'%{0}%'", p_oParams.filter.remid.Replace("'", "''"));
                if (p_oParams.filter.trnid != null) sFilter += String.Format(" AND TRNID LIKE N'%{0}%'", p_oParams.filter.trnid.Replace("'", "''"));
                if (p_oParams.filter.description != null) sFilter += String.Format(" AND (REMITTANCEINFORMATIONUNSTRUCTU LIKE N'%{0}%' OR REMITTANCEINFORMATIONSTRUCTURE LIKE N'%{0}%')", p_oParams.filter.description.Replace("'", "''"));
                if (p_oParams.filter.status != null) sFilter += String.Format(" AND TRANSACTIONSTATUS = N'{0}'", p_oParams.filter.status.Replace("'", "''"));
                // Two amount conditions allow a range. For example, amount1type ">=" with amount1
                // "100" and amount2type "<" with amount2 "500" add "... >= 100 AND ... < 500".
                // Each condition is added only when both its operator and its value are present.
                if (p_oParams.filter.amount1type != null && p_oParams.filter.amount1 != null) sFilter += String.Format(" AND ORIGINALTRNINSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.amount1), m_SqlOperator(p_oParams.filter.amount1type));
                if (p_oParams.filter.amount2type != null && p_oParams.filter.amount2 != null) sFilter += String.Format(" AND ORIGINALTRNINSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.amount2), m_SqlOperator(p_oParams.filter.amount2type));
                // Dates must match yyyy-MM-dd exactly, or ParseExact throws a FormatException and
                // the method fails. The "from" bounds are inclusive and the "to" bounds exclusive
                // at midnight, so a "to" of day D leaves out rows created on D itself.
                if (p_oParams.filter.statusdatefrom != null) sFilter += String.Format(" AND CREATIONDATETIME >= {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.statusdateto != null) sFilter += String.Format(" AND CREATIONDATETIME < {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.execdatefrom != null) sFilter += String.Format(" AND EXECDATE >= {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.execdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.execdateto != null) sFilter += String.Format(" AND EXECDATE < {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.execdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.accsrvref != null) sFilter += String.Format(" AND ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'", p_oParams.filter.accsrvref.Replace("'", "''"));
                if (p_oParams.filter.credschid != null) sFilter += String.Format(" AND CREDITORSCHEMEIDENTIFICATION LIKE N'%{0}%'", p_oParams.filter.credschid.Replace("'", "''"));
                if (p_oParams.filter.mdteid != null) sFilter += String.Format(" AND MANDATEIDENTIFICATION LIKE N'%{0}%'", p_oParams.filter.mdteid.Replace("'", "''"));
                if (p_oParams.filter.statusid != null) sFilter += String.Format(" AND STATUSIDENTIFICATION LIKE N'%{0}%'", p_oParams.filter.statusid.Replace("'", "''"));
                if (p_oParams.filter.origcredschid != null) sFilter += String.Format(" AND ORIGINALCREDITORSCHEMEIDENTIFI LIKE N'%{0}%'", p_oParams.filter.origcredschid.Replace("'", "''"));
                if (p_oParams.filter.origmdteid != null) sFilter += String.Format(" AND ORIGINALMANDATEIDENTIFICATION LIKE N'%{0}%'", p_oParams.filter.origmdteid.Replace("'", "''"));
                if (p_oParams.filter.ultdebname != null) sFilter += String.Format(" AND ULTIMATEDEBTORNAME LIKE N'%{0}%'", p_oParams.filter.ultdebname.Replace("'", "''"));
                if (p_oParams.filter.debname != null) sFilter += String.Format(" AND DEBTORNAME LIKE N'%{0}%'", p_oParams.filter.debname.Replace("'", "''"));
                if (p_oParams.filter.debiban != null) sFilter += String.Format(" AND DEBTORIBAN LIKE N'%{0}%'", p_oParams.filter.debiban.Replace("'", "''"));
                if (p_oParams.filter.debagid != null) sFilter += String.Format(" AND DEBTORAGENTBIC LIKE N'%{0}%'", p_oParams.filter.debagid.Replace("'", "''"));
                if (p_oParams.filter.ultcredname != null) sFilter += String.Format(" AND ULTIMATECREDITORNAME LIKE N'%{0}%'", p_oParams.filter.ultcredname.Replace("'", "''"));
                if (p_oParams.filter.credname != null) sFilter += String.Format(" AND CREDITORNAME LIKE N'%{0}%'", p_oParams.filter.credname.Replace("'", "''"));
                if (p_oParams.filter.crediban != null) sFilter += String.Format(" AND CREDITORIBAN LIKE N'%{0}%'", p_oParams.filter.crediban.Replace("'", "''"));
                if (p_oParams.filter.credagid != null) sFilter += String.Format(" AND CREDITORAGENTBIC LIKE N'%{0}%'", p_oParams.filter.credagid.Replace("'", "''"));
                // Matches the text against either the originator name or the originator id.
                if (p_oParams.filter.statusorigin != null) sFilter += String.Format(" AND (ORIGINATORNAME LIKE N'%{0}%' OR ORIGINATORID LIKE N'%{0}%')", p_oParams.filter.statusorigin.Replace("'", "''"));

                cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = cnn;
                // The base query becomes derived table T so that the WHERE clause can use its
                // aliases. IDRM IS NOT NULL gives a fixed first condition that every appended AND
                // clause can follow.
                string sql = String.Format("({0}) T WHERE IDRM IS NOT NULL {1}", m_GetTransactionSQL(p_oLoggedUser.IsOracleConnection()), sFilter);

                // ROW_NUMBER numbers the whole filtered set from 1 in sort order, and BETWEEN
                // keeps one page. For example, currentPage 3 with pageSize 25 keeps rows 51 to 75.
                // A pageSize of 0 gives BETWEEN 1 AND 0, which returns no rows.
                cmd.CommandText = String.Format(
                    "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB " +
                    "WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                    m_GetTransactionSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder),
                    sql,
                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                    p_oParams.currentPage * p_oParams.pageSize);

                object nb;
                rst = cmd.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while (!rst.EOF)
                {
                    StatusTransaction cls = new StatusTransaction();
                    // Conversion of the row uses the user's culture and the currency list loaded
                    // at the start.
                    m_FillStatusTransaction(cls, rst, p_oLoggedUser.GetUserLanguageCulture(), currencies);
                    list.Add(cls);
                    rst.MoveNext();
                }
                rst.Close();
                cmd = null;
                
                // The count runs over the same filtered but unpaged text, so it reflects all
                // matches rather than one page. When bGetCount is false, p_iCount keeps the
                // caller's value.
                if (p_oParams.bGetCount)
                {
                    ADODB.Command cmdCount = new ADODB.Command();
                    cmdCount.ActiveConnection = cnn;
                    cmdCount.CommandText = String.Format("SELECT COUNT(*) FROM {0}", sql);
                    rst = cmdCount.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                    if (!rst.EOF)
                    {
                        p_iCount = (int)rst.Fields[0].Value;
                    }
                }
                cnn.Close();
                cnn = null;

            }
            catch (Exception ex)
            {
                // Closes the connection only if it is still open, then passes the exception on.
                if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    cnn.Close();
                throw ex;
            }

            return list;
        }

        /// <summary>
        /// A name and value pair stored as one OPTNAME and OPTVALUE row for the user.
        /// </summary>
        public class StatusOption
        {
            public string name;
            public string value;
        }

        /// <summary>
        /// options is replaced by a new list before the query runs. Because it is passed by ref,
        /// the caller's previous list is dropped even if the read then fails.
        /// </summary>
        public void StatusOptionsGet(UMAPILib.UMAPIUser p_oLoggedUser, ref List<StatusOption> options)
        {
            ADODB.Connection cnn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rst = new ADODB.Recordset();
            options = new List<StatusOption>();

            try
            {
                cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                cmd.ActiveConnection = cnn;
                cmd.CommandText = String.Format
                (
                    "SELECT OPTNAME, OPTVALUE FROM DTSACCTSTATUS_USERPREF WHERE USER_CODE  = N'{0}'",
                    m_SqlText(p_oLoggedUser.Code)
                );
                object nb;
                rst = cmd.Execute(out nb, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdText);
                while (!rst.EOF)
                {
                    StatusOption cls = new StatusOption();
                    // Fields are read by position, so the SELECT must keep OPTNAME first and
                    // OPTVALUE second.
                    cls.name = rst[0];
                    cls.value = rst[1];
                    options.Add(cls);
                    rst.MoveNext();
                }
                cmd = null;
                cnn.Close();
                cnn = null;
            }
            catch (Exception ex)
            {
                if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    cnn.Close();
                throw ex;
            }
        }

        /// <summary>
        /// Replaces all of the user's stored options with the given list. An empty list clears
        /// them. Entries are not merged by name, so each list entry produces its own INSERT. A null
        /// name or value is stored as empty text.
        /// </summary>
        public void StatusOptionsSave(UMAPILib.UMAPIUser p_oLoggedUser, List<StatusOption> options)
        {
            ADODB.Connection cnn = new ADODB.Connection();
            ADODB.Command cmd = new ADODB.Command();
            ADODB.Recordset rst = new ADODB.Recordset();

            object nb = Missing.Value;

            try
            {
                cnn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                // The transaction starts before the DELETE so that the delete and all inserts
                // commit together. A failure midway leaves the previous options in place.
                cnn.BeginTrans();
                cmd.ActiveConnection = cnn;

                cmd.CommandText = String.Format("DELETE FROM DTSACCTSTATUS_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlText(p_oLoggedUser.Code));
                cmd.Execute(out nb, Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);

                for (int i = 0; i < options.Count; i++)
                {
                    cmd.CommandText = String.Format("INSERT INTO DTSACCTSTATUS_USERPREF(USER_CODE, OPTNAME, OPTVALUE) " +
            "VALUES (N'{0}', N'{1}', N'{2}')", m_SqlText(p_oLoggedUser.Code), m_SqlText(options[i].name), m_SqlText(options[i].value));
                    cmd.Execute(out nb, Missing.Value, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                }

                cmd = null;
                cnn.CommitTrans();
                cnn.Close();
                cnn = null;
            }
            catch (Exception ex)
            {
                // Rolls back and closes only if the connection is open. A failure before Open
                // leaves nothing to undo.
                if (cnn != null && cnn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                {
                    cnn.RollbackTrans();
                    cnn.Close();
                }
                throw ex;
            }
        }
    }
}

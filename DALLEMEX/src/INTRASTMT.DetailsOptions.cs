/*
 * Reads intraday statement details with filtering and paging, stores each user's display options,
 * and queues PDF editions of selected entries. Three static helpers turn input into SQL text
 * (quoted strings, checked numbers, listed operators) before filter values, ids and option text
 * are placed into commands. IntradayDetailList and the two option methods each open an ADODB
 * connection from the user's ActiveConnection, close it on success, and close it before rethrowing
 * on failure. The detail list first builds its filter clause, then runs a paged query and, when
 * asked, a count over the same conditions. PublishingPdf opens a DsnFi connection instead and
 * hands the formatter a WHERE clause and a bit-packed work type built by m_UpdateWorkType.
 */
using ADODB;
using CFFMTMODLib;
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Text.RegularExpressions;
using System.Web.Configuration;
using System.Xml.Schema;
using System.Xml.XPath;
using UMAPILib;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {

        public class sqlfilterbal
        {
            public string origin = null;
            public string entity = null;
            public string bank = null;
            public string group = null;
            public string creditindicator = null;
            public string account = null;
            public string accountcurr = null;
            public bool bMatchExactAccount = false;
            public string description = null;
            public string searchdatefrom = null;
            public string searchdateto = null;
            public string searchclosbalfrom = null;
            public string searchclosbalto = null;
        }

        public class sqlparamsbal
        {
            public string sortedColumn;
            public string sortOrder;
            public int pageSize;
            public int currentPage; //Current page chose by user
            public sqlfilterbal filter;
            public bool bGetCount;
        }

        public class IntradayConsolidatedBalance
        {
            public string group;
            public string accountcurr;
            public int accountcurrnbdec;
            public int nbaccounts;
            public string origin;
            public string closingamount;
            public string nextclosingamount;
            public string nextvariation;
        }

        /// <summary>
        /// Turns a value into text for a quoted SQL string by doubling each apostrophe, so O'Brien
        /// becomes O''Brien inside N'...'. A null input stays null, and string.Format then writes
        /// it as an empty string, giving N''. Invariant culture keeps numbers from following the
        /// server's locale.
        /// </summary>
        private static string m_SqlQuote(object p_oValue)
        {
            return p_oValue == null ? null : Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Replace("'", "''");
        }

        /// <summary>
        /// Accepts only an optional sign, digits and an optional dot followed by more digits, after
        /// trimming. "-12.50" passes unchanged, while "1,5", "1e3", "" or null all become the
        /// literal NULL. Because a comparison with NULL is never true in SQL, a bad number makes
        /// its filter match no row instead of breaking the statement.
        /// </summary>
        private static string m_SqlNumber(object p_oValue)
        {
            string strValue = p_oValue == null ? null : Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Trim();
            return strValue != null && Regex.IsMatch(strValue, @"^[+-]?[0-9]+(\.[0-9]+)?$") ? strValue : "NULL";
        }

        /// <summary>
        /// Lets through only the seven listed comparison operators after trimming; anything else,
        /// null included, becomes "=". So " &gt;= " yields "&gt;=", while "LIKE" yields "=".
        /// </summary>
        private static string m_SqlOperator(object p_oValue)
        {
            string strValue = p_oValue == null ? null : Convert.ToString(p_oValue, CultureInfo.InvariantCulture).Trim();
            switch (strValue)
            {
                case "=":
                case "<":
                case ">":
                case "<=":
                case ">=":
                case "<>":
                case "!=":
                    return strValue;
                default:
                    return "=";
            }
        }

        /// <summary>
        /// Builds a WHERE tail from every non-null filter, opens the user's connection, runs one
        /// page of the detail query and, when bGetCount is set, a COUNT over the same joins and
        /// filters. Rows become IntradayDetail objects through m_FillIntradayDetail with the user's
        /// culture and the currency list. p_iCount is written only when a count is asked for and a
        /// row comes back; otherwise it keeps the caller's value.
        /// </summary>
        public List<IntradayDetail> IntradayDetailList(UMAPIUser p_oLoggedUser, sqlparamsdet p_oParams, ref int p_iCount)
        {
            List<IntradayDetail> data = new List<IntradayDetail>();
            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();

            try
            {
                Currency oCurr = new Currency();
                // The currency list is loaded first with a numeric language identifier picked from
                // the user's code. "0C" and "0A" map to their own values, and any other code falls
                // back to 1033.
                List<Ccy> oCurrList = oCurr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                // Each filter adds its own " AND ..." clause, so the string is either empty or
                // starts with AND and can follow the fixed join conditions directly.
                string strWhere = "";

                if(p_oParams.filter.identry != null)
                    strWhere += string.Format(" AND DETAILS.IDENTRY = {0}", m_SqlNumber(p_oParams.filter.identry));
                // The type filter is a prefix match. When the characters after the first four are
                // exactly eight zeros, only the first four are kept; otherwise the first eight are
                // kept. "ABCD00000000" gives LIKE N'ABCD%', and "ABCDEFGH0000" gives LIKE
                // N'ABCDEFGH%'. A type shorter than four characters, or shorter than eight without
                // that zero tail, makes Substring throw.
                if(p_oParams.filter.type != null)
                    strWhere += string.Format(" AND DETAILS.TYPE LIKE N'{0}%'", m_SqlQuote(p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : p_oParams.filter.type.Substring(0, 8)));
                // One free-text reference is matched as a substring against all four reference
                // columns, and a match in any one of them is enough.
                if(p_oParams.filter.searchreference != null)
                    strWhere += string.Format(" AND (DETAILS.ENDTOENDID LIKE N'%{0}%' OR DETAILS.INSTRUCTIONID LIKE N'%{0}%' OR DETAILS.TRANSACTIONID LIKE N'%{0}%' OR DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%')", m_SqlQuote(p_oParams.filter.searchreference));
                if(p_oParams.filter.searchdescription != null)
                    strWhere += string.Format(" AND (DETAILS.REMITTANCEINFORMATION LIKE N'%{0}%' OR DETAILS.REMITTANCEINFORMATIONREF LIKE N'%{0}%' OR DETAILS.REMITTANCEID LIKE N'%{0}%')", m_SqlQuote(p_oParams.filter.searchdescription));
                if(p_oParams.filter.searchchecknum != null)
                    strWhere += string.Format(" AND DETAILS.CHECKNUMBER LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchchecknum));
                if(p_oParams.filter.searchinstrid != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTIONID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchinstrid));
                if(p_oParams.filter.searchendid != null)
                    strWhere += string.Format(" AND DETAILS.ENDTOENDID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchendid));
                if(p_oParams.filter.searchtrnid != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchtrnid));
                if(p_oParams.filter.searchpayinfoid != null)
                    strWhere += string.Format(" AND DETAILS.PAYMENTINFORMATIONID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchpayinfoid));
                if(p_oParams.filter.searchaccsrvref != null)
                    strWhere += string.Format(" AND DETAILS.ACCOUNTSERVICERREFERENCE LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchaccsrvref));
                if(p_oParams.filter.searchmdteid != null)
                    strWhere += string.Format(" AND DETAILS.MANDATEID LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchmdteid));
                if(p_oParams.filter.searchdebname != null)
                    strWhere += string.Format(" AND DETAILS.DEBTORNAME LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchdebname));
                if(p_oParams.filter.searchcredname != null)
                    strWhere += string.Format(" AND DETAILS.CREDITORNAME LIKE N'%{0}%'", m_SqlQuote(p_oParams.filter.searchcredname));
                // Each amount column takes up to two comparisons, and each one is added only when
                // both operator and value are given, so a range such as >= 100 and <= 500 can be
                // built. The format puts the operator ({1}) before the value ({0}).
                if(p_oParams.filter.searchtrnamount1type != null && p_oParams.filter.searchtrnamount1 != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchtrnamount1), m_SqlOperator(p_oParams.filter.searchtrnamount1type));
                if(p_oParams.filter.searchtrnamount2type != null && p_oParams.filter.searchtrnamount2 != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchtrnamount2), m_SqlOperator(p_oParams.filter.searchtrnamount2type));
                if(p_oParams.filter.searchinstramount1type != null && p_oParams.filter.searchinstramount1 != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchinstramount1), m_SqlOperator(p_oParams.filter.searchinstramount1type));
                if(p_oParams.filter.searchinstramount2type != null && p_oParams.filter.searchinstramount2 != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchinstramount2), m_SqlOperator(p_oParams.filter.searchinstramount2type));
                if(p_oParams.filter.searchcontramount1type != null && p_oParams.filter.searchcontramount1 != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchcontramount1), m_SqlOperator(p_oParams.filter.searchcontramount1type));
                if(p_oParams.filter.searchcontramount2type != null && p_oParams.filter.searchcontramount2 != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNT {1} {0}", m_SqlNumber(p_oParams.filter.searchcontramount2), m_SqlOperator(p_oParams.filter.searchcontramount2type));
                // Currency filters test for equality instead of using LIKE.
                if(p_oParams.filter.searchtrnamountcurr != null)
                    strWhere += string.Format(" AND DETAILS.TRANSACTIONAMOUNTCURRENCY = N'{0}'", m_SqlQuote(p_oParams.filter.searchtrnamountcurr));
                if(p_oParams.filter.searchinstramountcurr != null)
                    strWhere += string.Format(" AND DETAILS.INSTRUCTEDAMOUNTCURRENCY = N'{0}'", m_SqlQuote(p_oParams.filter.searchinstramountcurr));
                if(p_oParams.filter.searchcontramountcurr != null)
                    strWhere += string.Format(" AND DETAILS.COUNTERVALUEAMOUNTCURRENCY = N'{0}'", m_SqlQuote(p_oParams.filter.searchcontramountcurr));

                oConn.Open(p_oLoggedUser.ActiveConnection);
                oCmd.ActiveConnection = oConn;

                bool bOracle = p_oLoggedUser.IsOracleConnection();

                // On Oracle the session's decimal separator is set to a dot, and the group
                // separator to a space, before the query runs. This makes the dot-formatted
                // literals from m_SqlNumber and the TO_NCHAR output in the aggregated columns use
                // the same separator.
                if(bOracle)
                {
                    object oRet = System.Type.Missing;

                    var oCmdOracle = new ADODB.Command();
                    oCmdOracle.ActiveConnection = oConn;
                    oCmdOracle.CommandText = "alter session set NLS_NUMERIC_CHARACTERS = '. '";
                    oCmdOracle.Execute(out oRet, System.Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }

                // cree la requete avec acces securise
                string strCmdText = string.Format(@"SELECT IDENTRY, IDENTRYDETAILS, (CASE WHEN ENDTOENDID IS NULL OR ENDTOENDID = N'' THEN CASE WHEN INSTRUCTIONID IS NULL OR INSTRUCTIONID = N'' THEN CASE WHEN TRANSACTIONID IS NULL OR TRANSACTIONID = N'' THEN ACCOUNTSERVICEREFERENCE ELSE TRANSACTIONID END ELSE INSTRUCTIONID END ELSE ENDTOENDID END) AS REFERENCE, (CASE WHEN INSTRUCTEDAMOUNT IS NULL OR INSTRUCTEDAMOUNT = 0 THEN CASE WHEN TRANSACTIONAMOUNT IS NULL OR TRANSACTIONAMOUNT = 0 THEN COUNTERVALUEAMOUNT ELSE TRANSACTIONAMOUNT END ELSE INSTRUCTEDAMOUNT END) AS AMOUNT, (CASE WHEN INSTRUCTEDAMOUNTCURRENCY IS NULL OR INSTRUCTEDAMOUNTCURRENCY = N'' THEN CASE WHEN TRANSACTIONAMOUNTCURRENCY IS NULL OR TRANSACTIONAMOUNTCURRENCY = N'' THEN COUNTERVALUEAMOUNTCURRENCY ELSE TRANSACTIONAMOUNTCURRENCY END ELSE INSTRUCTEDAMOUNTCURRENCY END) AS CURRENCY, BTCINTERNE AS TYPE, (CASE WHEN UNSTRUCTUREDREMITTANCEINFORMAT IS NULL OR UNSTRUCTUREDREMITTANCEINFORMAT = N'' THEN STRUCTUREDREMITTANCEINFOREF ELSE UNSTRUCTUREDREMITTANCEINFORMAT END) AS DESCRIPTION, ENDTOENDID, INSTRUCTIONID, TRANSACTIONID, ACCOUNTSERVICEREFERENCE AS ACCOUNTSERVICERREFERENCE, TRANSACTIONAMOUNT, TRANSACTIONAMOUNTCURRENCY, INSTRUCTEDAMOUNT, INSTRUCTEDAMOUNTCURRENCY, COUNTERVALUEAMOUNT, COUNTERVALUEAMOUNTCURRENCY, TAXTOTALAMOUNT, TAXTOTALCURRENCY, UNSTRUCTUREDREMITTANCEINFORMAT AS REMITTANCEINFORMATION, STRUCTUREDREMITTANCEINFOREF AS REMITTANCEINFORMATIONREF, REMITTANCEID, MESSAGEIDENTIFICATION, CHECKNUMBER, MANDATEID, BTCDOMAINCODE AS BANKTRANSACTIONCODE, BTCFAMILYCODE AS BANKTRANSACTIONFAMILYCODE, BTCSUBFAMILYCODE AS BANKTRANSACTIONSUBFAMILYCODE, BTCLOCALCODE AS BANKTRANSACTIONLOCALCODE, NULL AS BANKTRANSACTIONLOCALCODEISSUER, PAYMENTINFORMATIONIDENTIFICATI AS PAYMENTINFORMATIONID, INSTRUCTEDAMOUNTSOURCECURRENCY, INSTRUCTEDAMOUNTTARGETCURRENCY, INSTRUCTEDAMOUNTUNITCURRENCY, INSTRUCTEDAMOUNTEXCHANGERATE, INSTRUCTEDAMOUNTEXCHANGECONTRA, INSTRUCTEDAMOUNTQUOTATIONDATE, TRANSACTIONAMOUNTSOURCECURRENC, TRANSACTIONAMOUNTTARGETCURRENC, TRANSACTIONAMOUNTUNITCURRENCY, TRANSACTIONAMOUNTEXCHANGERATE, TRANSACTIONAMOUNTEXCHANGECONTR AS TRANSACTIONAMOUNTEXCHANGECONT, TRANSACTIONAMOUNTQUOTATIONDATE, COUNTERVALUEAMOUNTSOURCECURREN, COUNTERVALUEAMOUNTTARGETCURREN, COUNTERVALUEAMOUNTUNITCURRENCY AS COUNTERVALUEAMOUNTUNITCURRENC, COUNTERVALUEAMOUNTEXCHANGERATE, COUNTERVALUEAMOUNTQUOTATIONDAT, COUNTERVALUEAMOUNTEXCHANGECONT AS COUNTERVALUEAMOUNTEXCHANGECON, NULL AS NETOFCHARGES, AVAILABILITYDATE, AVAILABILITYNBOFDAYS, DEBTORNAME, DEBTORADDRESS, DEBTORID, NULL AS DEBTORCODE, DEBTORACCOUNT, NULL AS DEBTORACCOUNTID, ULTIMATEDEBTORNAME, ULTIMATEDEBTORADDRESS, ULTIMATEDEBTORID, NULL AS ULTIMATEDEBTORCODE, CREDITORNAME, CREDITORADDRESS, CREDITORID, NULL AS CREDITORCODE, CREDITORACCOUNT, NULL AS CREDITORACCOUNTID, ULTIMATECREDITORNAME, ULTIMATECREDITORADDRESS, NULL AS ULTIMATECREDITORANYBIC, ULTIMATECREDITORID, NULL AS ULTIMATECREDITORCODE, PURPOSECODE, INTERBANKSETTLEMENTDATE, TAXBASEAMOUNT, TAXBASECURRENCY, NULL AS RETURNINFORMATIONCODE, NULL AS RETURNINFORMATIONANYBIC, RETURNINFORMATIONREASONCODE, NULL AS NATUREOFTHEPAYMENT, NULL AS DECIMALEXCHANGERATE, NULL AS EXCHANGERATE, NULL AS SEQUENCEOFPRESENTATION, " +

             (bOracle ?
             
@"(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'{0}' ELSE TYPE END || N'~' || CASE WHEN AMOUNT IS NULL THEN N'{0}' ELSE TO_NCHAR(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END, 'TM') END || N'~' || CASE WHEN CURRENCY IS NULL THEN N'{0}' ELSE CURRENCY END, N'µ') FROM DTSACCTRPT_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS) AS INTEREST, "
             +
             @"(SELECT LISTAGG(CASE WHEN TYPE IS NULL THEN N'{0}' ELSE TYPE END || N'~' || CASE WHEN AMOUNT IS NULL THEN N'{0}' ELSE TO_NCHAR(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END, 'TM') END || N'~' || CASE WHEN CURRENCY IS NULL THEN N'{0}' ELSE CURRENCY END || N'~' || CASE WHEN TAXRATE IS NULL THEN N'{0}' ELSE TO_NCHAR(TAXRATE, 'TM') END || N'~' || CASE WHEN TAXAMOUNT IS NULL THEN N'{0}' ELSE TO_NCHAR(TAXAMOUNT, 'TM') END || N'~' || CASE WHEN TAXCURRENCY IS NULL THEN N'{0}' ELSE TAXCURRENCY END || N'~' || CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'{0}' ELSE TO_NCHAR(TOTALCHGANDTAXAMOUNT, 'TM') END || N'~' || CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'{0}' ELSE TOTALCHGANDTAXCURRENCY END || N'~' || CASE WHEN RATE IS NULL THEN N'{0}' ELSE TO_NCHAR(RATE, 'TM') END || N'~' || CASE WHEN BEARER IS NULL THEN N'{0}' ELSE BEARER END || N'~' || CASE WHEN TAXID IS NULL THEN N'{0}' ELSE TAXID END, N'µ') FROM DTSACCTRPT_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS) AS CHRGS " :

             @"(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'{0}' ELSE TYPE END + N'~' + CASE WHEN AMOUNT IS NULL THEN N'{0}' ELSE CAST(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END AS NVARCHAR(30)) END + N'~' + CASE WHEN CURRENCY IS NULL THEN N'{0}' ELSE CURRENCY END FROM DTSACCTRPT_ED_INTEREST C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS INTEREST, " +
             @"(SELECT STUFF((SELECT N'µ' + CASE WHEN TYPE IS NULL THEN N'{0}' ELSE TYPE END + N'~' + CASE WHEN AMOUNT IS NULL THEN N'{0}' ELSE CAST(AMOUNT * CASE WHEN CREDITINDICATOR = 0 THEN -1 ELSE 1 END AS NVARCHAR(30)) END + N'~' + CASE WHEN CURRENCY IS NULL THEN N'{0}' ELSE CURRENCY END + N'~' + CASE WHEN TAXRATE IS NULL THEN N'{0}' ELSE CAST(TAXRATE AS NVARCHAR(30)) END + N'~' + CASE WHEN TAXAMOUNT IS NULL THEN N'{0}' ELSE CAST(TAXAMOUNT AS NVARCHAR(30)) END + N'~' + CASE WHEN TAXCURRENCY IS NULL THEN N'{0}' ELSE TAXCURRENCY END + N'~' + CASE WHEN TOTALCHGANDTAXAMOUNT IS NULL THEN N'{0}' ELSE CAST(TOTALCHGANDTAXAMOUNT AS NVARCHAR(30)) END + N'~' + CASE WHEN TOTALCHGANDTAXCURRENCY IS NULL THEN N'{0}' ELSE TOTALCHGANDTAXCURRENCY END + N'~' + CASE WHEN RATE IS NULL THEN N'{0}' ELSE CAST(RATE AS NVARCHAR(30)) END + N'~' + CASE WHEN BEARER IS NULL THEN N'{0}' ELSE BEARER END + N'~' + CASE WHEN TAXID IS NULL THEN N'{0}' ELSE TAXID END FROM DTSACCTRPT_ED_CHRGS C WHERE C.IDENTRYDETAILS = DTSACCTRPT_ENTRYDETAILS.IDENTRYDETAILS FOR XML PATH('')), 1, 1, '')) AS CHRGS ") +
             @" FROM DTSACCTRPT_ENTRYDETAILS", _NULL_);

                // The detail subquery above takes REFERENCE from the first non-empty of the
                // end-to-end, instruction and transaction ids, else the servicer reference. AMOUNT
                // comes from the first non-zero of the instructed, transaction and counter-value
                // amounts, and CURRENCY is chosen in the same order. INTEREST and CHRGS pack child
                // rows into one string, with fields split by ~ and rows by µ. Amounts are negated
                // when CREDITINDICATOR is 0. Oracle uses LISTAGG, while SQL Server uses FOR XML
                // PATH with STUFF to drop the leading µ.
                string strTableCondition = string.Format(@"({5}) DETAILS, {6} ENTRY, {7} STMT, DTSPAYCPTE, DTSPAYAGENCE WHERE DETAILS.IDENTRY = ENTRY.IDENTRY AND ENTRY.{8} = STMT.{8} AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = STMT.LOCALACCOUNTID AND STMT.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3} {4}", m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, strWhere, strCmdText, "DTSACCTRPT_ENTRY", "DTSACCTRPT_REPORT", "IDRPT");

                // The subquery is aliased DETAILS and joined to the entry, report, account and
                // agency tables. Each rights string is placed directly after a column name, so it
                // must carry its own operator and operand. Paging numbers the joined rows with
                // ROW_NUMBER in the requested order and keeps rows (page-1)*size+1 to page*size,
                // so currentPage is 1-based: page 3 with size 20 keeps rows 41 to 60.
                oCmd.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, DETAILS.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", m_GetDetailSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), strTableCondition, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                oRs = oCmd.Execute();

                // remplit le tableau
                while (!oRs.EOF)
                {
                    IntradayDetail det = new IntradayDetail();

                    m_FillIntradayDetail(det, oRs, p_oLoggedUser.GetUserLanguageCulture(), oCurrList);
                    data.Add(det);

                    oRs.MoveNext();
                }

                oRs.Close();
                oCmd = null;

                // The count reuses strTableCondition, so it counts every row that passes the same
                // filters and rights, not just the rows on this page.
                if(p_oParams.bGetCount)
                {
                    oCmd = new ADODB.Command();
                    oCmd.ActiveConnection = oConn;
                    oCmd.CommandText = string.Format(@"SELECT COUNT(*) FROM {0}", strTableCondition);
                    oRs = oCmd.Execute();

                    if(!oRs.EOF)
                        p_iCount = (int)oRs.Fields[0].Value;
                }

                oConn.Close();
                oConn = null;
            }
            catch(Exception e)
            {
                // On any failure the connection is closed if it is still open and the exception is
                // raised again, so the caller gets no partial list.
                if(oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw e;
            }

            return data;
        }

        /// <summary>
        /// This text is written in place of each null child column inside the INTEREST and CHRGS
        /// strings. On SQL Server, adding NULL to a string yields NULL, so a single null field
        /// would otherwise blank that row's whole entry. The marker also keeps every ~ position
        /// filled on both databases.
        /// </summary>
        private static string _NULL_ = "#NULL#";

        /// <summary>
        /// Replaces the caller's list with a fresh one before querying, then adds one name/value
        /// pair for each preference row of the logged user. Because the swap happens first, an
        /// exception leaves the caller holding the new list with only the rows read before the
        /// failure. The rows are read in no set order.
        /// </summary>
        public void IntradayOptionsGet(UMAPIUser p_oLoggedUser, ref List<IntradayOption> options)
        {
            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();

            options = new List<IntradayOption>();

            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection);

                oCmd.ActiveConnection = oConn;
                oCmd.CommandText = string.Format(@"SELECT OPTNAME, OPTVALUE FROM DTSACCTRPT_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlQuote(p_oLoggedUser.Code));
                oRs = oCmd.Execute();

                while (!oRs.EOF)
                {
                    options.Add(new IntradayOption() { name = oRs[0], value = oRs[1] });

                    oRs.MoveNext();
                }

                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw e;
            }
        }

        /// <summary>
        /// Rewrites all of the user's preferences inside one transaction: every existing row is
        /// deleted, then each option is inserted in list order. An empty list therefore just clears
        /// the user's preferences, and duplicate names are inserted as given.
        /// </summary>
        public void IntradayOptionsSave(UMAPIUser p_oLoggedUser, List<IntradayOption> options)
        {
            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            object r;

            try
            {
                oConn.Open(p_oLoggedUser.ActiveConnection);

                // The transaction makes the delete and the inserts one unit, so if any insert
                // fails the rollback below restores the user's previous preferences.
                oConn.BeginTrans();

                oCmd.ActiveConnection = oConn;
                oCmd.CommandText = string.Format(@"DELETE FROM DTSACCTRPT_USERPREF WHERE USER_CODE  = N'{0}'", m_SqlQuote(p_oLoggedUser.Code));
                oCmd.Execute(out r, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);

                for (int i = 0; i < options.Count; ++i)
                {
                    // A null name or value is written as N'' because m_SqlQuote keeps the null and
                    // string.Format prints null as empty.
                    oCmd.CommandText = string.Format(@"INSERT INTO DTSACCTRPT_USERPREF(USER_CODE, OPTNAME, OPTVALUE) VALUES (N'{0}', N'{1}', N'{2}')", m_SqlQuote(p_oLoggedUser.Code), m_SqlQuote(options[i].name), m_SqlQuote(options[i].value));
                    oCmd.Execute(out r, Type.Missing, (int)ExecuteOptionEnum.adExecuteNoRecords);
                }

                oCmd = null;
                oConn.CommitTrans();
                oConn.Close();
                oConn = null;
            }
            catch (Exception e)
            {
                // Rollback runs only on a connection that is still open, so a failure inside Open
                // skips it and goes straight to the rethrow.
                if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen)
                {
                    oConn.RollbackTrans();
                    oConn.Close();
                }

                throw e;
            }
        }

        /// <summary>
        /// Sets one bit in the low byte of workType. The value is split into eight bits starting
        /// with the least significant, the bit at index is overwritten, and the number is rebuilt.
        /// Bits above the eighth are dropped, and an index outside 0..7 makes BitArray throw.
        /// Example: 5 (00000101) with index 1 set true gives 7, and with index 0 set false gives 4.
        /// </summary>
        private void m_UpdateWorkType(ref int workType, int index, bool Value)
        {
            BitArray bArr = new BitArray(8);

            for (int i = 0; i < 8; i++)
            {
                // Each pass takes the lowest remaining bit, so bArr[0] ends up holding the least
                // significant bit.
                bArr[i] = (workType % 2 == 0) ? false : true;
                workType = workType / 2;
            }

            bArr[index] = Value;
            workType = 0;
            // Reading bArr from index 7 down to 0 and doubling each time rebuilds the number with
            // the same bit order.
            for (int i = 0; i < 8; i++)
            {
                workType = workType * 2;
                workType = workType + ((bArr[7 - i] == false) ? 0 : 1);
            }

        }

        /// <summary>
        /// Queues a PDF edition of the chosen intraday entries through the formatter component,
        /// writing to l_strFilePath. Only the TRNINTRADAY type is handled, and at least one id is
        /// required. It opens its own connection from DsnFi, hands it to the formatter, submits one
        /// job and disconnects. A non-zero status becomes an exception that carries the error text
        /// and the trace.
        /// </summary>
        public void PublishingPdf(string p_strType, string[] p_listElmnt, string l_strFilePath)
        {
            ADODB.Connection oConn = new ADODB.Connection();

            string printId = "RDC_EDITION";
            string sFMTTable = "";
            string sFMTWhereClause = "";
            string sOptions = "";
            string sReturn = "";
            string sTrace = "";
            long lStatus = 0;

            if (p_listElmnt.Length == 0)
                throw new Exception("Please select at least one element.");

            if (p_strType == "TRNINTRADAY")
            {
                sFMTWhereClause += " WHERE DTSACCTRPT_ENTRY.IDENTRY IN (";

                // Ids are joined into an IN list through m_SqlNumber, so ["12", "x", "7"] gives IN
                // (12,NULL,7) and the non-numeric id selects nothing.
                for (int i = 0; i < p_listElmnt.Length; i++)
                {
                    if (i == 0)
                        sFMTWhereClause += m_SqlNumber(p_listElmnt[i]);
                    else
                        sFMTWhereClause += "," + m_SqlNumber(p_listElmnt[i]);
                }

                sFMTWhereClause += ")";
                sFMTTable = "INT_MOVEMENT_EDITION";
            }
            else
                throw new Exception("unknown type.");

            // The formatter options are five double-quoted arguments: an empty one, P, the output
            // path, the DSN with its inner quotes escaped by backslashes, and the WHERE clause.
            sOptions += " \"\" \"P\" \"" + l_strFilePath + "\" \"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + sFMTWhereClause + "\"";

            CFFMTMODLib.CFFmtRun objFMT;

            objFMT = new CFFMTMODLib.CFFmtRun();

            oConn.Open(DsnFi);

            objFMT.ActiveConnection = oConn;

            int connectId = objFMT.FMTConnect("DTS");

            int prio = 10; // with a low priority the local connection will be performed
            // workType starts at zero and changes only through m_UpdateWorkType. Both calls below
            // clear bits, so the value passed stays 0.
            int workType = 0;
            object oColl = System.Reflection.Missing.Value;

            m_UpdateWorkType(ref workType, 1, false); // do not send immediatly, send later
            m_UpdateWorkType(ref workType, 3, false); // do not return the file content

            lStatus = objFMT.FMTWorkExecute("DTS", printId, sFMTTable, sOptions, "", false, prio, workType, oColl);

            // On a non-zero status the error text is fetched straight away, before the trace read
            // and the disconnect, and it is printed when Debug is set.
            if (lStatus != 0)
            {
                int iSize;
                objFMT.FMTGetErrorString(out sReturn, out iSize);
                if (Debug)
                    Console.WriteLine("PublishingPdf Error [" + sReturn + "]");
            }

            // The trace is read whatever the status, so it can go along with the error raised
            // below.
            sTrace = objFMT.FMTReadTraceEx();

            if (Debug)
                Console.WriteLine("PublishingPdf Trace [" + sTrace + "]");

            // Disconnect and close come before the status check, so the formatter session and the
            // connection are released even when the job failed.
            objFMT.FMTDisconnect(connectId);
            oConn.Close();

            if (lStatus != 0)
                throw new Exception("PublishingPdf Error[" + sReturn + "] Trace [" + sTrace + "]");
        }
    }
}

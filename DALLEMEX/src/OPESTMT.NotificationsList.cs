/*
 * Builds and runs paged SQL queries that list bank account notifications with their debit, credit
 * and entry totals, and that break one notification down by entry type. The builders
 * m_GetNotificationSQL, m_GetTypesSQL and m_GetHistoSQL return SELECT text whose rights predicates
 * come from the class fields m_strOriginRights, m_strCompanyRights, m_strBankBicRights and
 * m_strCpteRights, which are read on every call. OperationNotificationsList and
 * OperationNotificationsTypes wrap that text as a derived table T and append user filters. They
 * then page it with ROW_NUMBER, map each row to a result object and can run a second COUNT(*) over
 * the same unpaged text. Sort direction, column names and comparison operators pass through small
 * whitelist helpers before they are placed into SQL.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web;
using UMAPILib;
using DTSCOMMONPAY.SERVEROBRLib;
using ADODB;
using Newtonsoft.Json;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        #region Notification script

        /// <summary>
        /// Maps a user-supplied sort direction to one of the two SQL keywords. Null, empty or blank
        /// input yields "", so the ORDER BY uses the database's default direction.
        /// </summary>
        private static string m_GetSortDirection(string p_sSortedOrder)
        {
            if (string.IsNullOrWhiteSpace(p_sSortedOrder))
                return "";

            // Matching ignores case and surrounding spaces, so " desc " gives "DESC". Any other
            // word throws ArgumentException instead of reaching the SQL text.
            switch (p_sSortedOrder.Trim().ToUpperInvariant())
            {
                case "ASC":
                    return "ASC";
                case "DESC":
                    return "DESC";
                default:
                    throw new ArgumentException("Invalid sort order.", nameof(p_sSortedOrder));
            }
        }

        /// <summary>
        /// Returns the column name unchanged only if it is non-empty and made entirely of letters,
        /// digits or underscores. This lets it be pasted into ORDER BY as a bare identifier.
        /// </summary>
        private static string m_GetColumnName(string p_sColumn)
        {
            if (string.IsNullOrEmpty(p_sColumn))
                throw new ArgumentException("Invalid column name.", nameof(p_sColumn));

            foreach (char c in p_sColumn)
            {
                // char.IsLetterOrDigit accepts Unicode letters as well as ASCII, so a name such as
                // "MONTANT_É" passes the check.
                if (!(char.IsLetterOrDigit(c) || c == '_'))
                    throw new ArgumentException("Invalid column name.", nameof(p_sColumn));
            }

            return p_sColumn;
        }

        /// <summary>
        /// Whitelist of the seven comparison operators allowed in the date filters. The trimmed
        /// operator is returned, so " &gt;= " becomes "&gt;=". A null argument fails at Trim with
        /// NullReferenceException, not ArgumentException.
        /// </summary>
        private static string m_GetComparisonOperator(string p_sOperator)
        {
            string l_sOperator = p_sOperator.Trim();

            switch (l_sOperator)
            {
                case "=":
                case "<":
                case ">":
                case "<=":
                case ">=":
                case "<>":
                case "!=":
                    return l_sOperator;
                default:
                    throw new ArgumentException("Invalid comparison operator.", nameof(p_sOperator));
            }
        }

        /// <summary>
        /// Builds the ORDER BY expression for the ROW_NUMBER window in OperationNotificationsList.
        /// Screen column names are translated to the SQL column aliases produced by
        /// m_GetNotificationSQL. For example ("totdebit", "asc") gives "SUMOFDEBITENTRIES ASC".
        /// </summary>
        private static string m_GetNotificationSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            p_sSortedOrder = m_GetSortDirection(p_sSortedOrder);

            // ToUpper uses the current culture, and a null column name throws here before any SQL
            // is built.
            switch (p_sSortedColumn.ToUpper())
            {
                case "ACCOUNT":
                    return string.Format("LOCALACCOUNTID {0}", p_sSortedOrder);

                case "DESCRIPTION":
                    return string.Format("ACCOUNTDESC {0}", p_sSortedOrder);

                case "BANK":
                    return string.Format("LIBBANK {0}", p_sSortedOrder);

                case "CREATIONDATE":
                    return string.Format("CREATIONDATE {0}", p_sSortedOrder);

                case "TOTDEBIT":
                    return string.Format("SUMOFDEBITENTRIES {0}", p_sSortedOrder);

                case "TOTCREDIT":
                    return string.Format("SUMOFCREDITENTRIES {0}", p_sSortedOrder);

                // Any other name is used directly as the column after validation, e.g. ("NBOPE",
                // "") gives "NBOPE " with the default direction.
                default:
                    return string.Format("{1} {0}", p_sSortedOrder, m_GetColumnName(p_sSortedColumn));
            }
        }

        /// <summary>
        /// Returns SELECT text with one row per latest notification for each account, currency and
        /// origin. The row carries summed debits (as positive numbers), summed credits, entry count
        /// and the CORRDOM count, with NULL totals replaced by 0. bForBank replaces ACCOUNTDESC
        /// with N'' and drops the NBTYPE column. m_GetStatusSQL output is inserted into the entry
        /// WHERE clauses, so it has to be text that can follow an existing condition.
        /// </summary>
        public string m_GetNotificationSQL(bool bForBank, string p_sType, string p_sWithPendingStatus, string p_sWithInfoStatus, bool p_bOracle)
        {
            // A row's effective side is CREDITINDICATOR, flipped when REVERSALINDICATOR = 1. Take
            // an entry of AMOUNT 100 with CREDITINDICATOR 1 and REVERSALINDICATOR 1: its side
            // becomes 0, so it adds -100 to SUMOFDEBITENTRIES and nothing to credits. The
            // correlated MAX(CREATIONDATETIME) keeps only the newest notification per account,
            // currency and origin, and ties on that timestamp keep every tied row.
            string l_strSQL = string.Format(@"SELECT NOTIF.IDNTF, LOCALACCOUNTID, ACCOUNTCURRENCY, " + (bForBank ? "N''" : "({0} = LOCALACCOUNTID) ") + @"AS ACCOUNTDESC, ORIGIN, DTSPAYCPTE.VPNAME AS ENTITY, LIBBANK, " +
            m_CastTimeStampFieldToSQLDate("CREATIONDATETIME", p_bOracle) + @" AS CREATIONDATE, " + (bForBank ? "" : @"(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2 WHERE E2.IDNTF = NOTIF.IDNTF AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' {5} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE, ") +
            @"CASE WHEN SUMOFDEBITENTRIES IS NULL THEN 0 ELSE SUMOFDEBITENTRIES END AS SUMOFDEBITENTRIES, " +
            @"CASE WHEN SUMOFCREDITENTRIES IS NULL THEN 0 ELSE SUMOFCREDITENTRIES END AS SUMOFCREDITENTRIES, " +
            @"CASE WHEN NBOPE IS NULL THEN 0 ELSE NBOPE END AS NBOPE, CASE WHEN CORRDOM IS NULL THEN 0 ELSE CORRDOM END AS CORRDOM " +
            @"FROM (SELECT IDNTF, LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME AS ORIGIN, CREATIONDATETIME FROM DTSACCTNTF_NOTIFICATION N3 WHERE N3.CREATIONDATETIME = " +
            @"(SELECT MAX(CREATIONDATETIME) FROM DTSACCTNTF_NOTIFICATION N2 WHERE N2.LOCALACCOUNTID = N3.LOCALACCOUNTID AND N2.ACCOUNTCURRENCY = N3.ACCOUNTCURRENCY " +
            @"AND N2.VPNAME = N3.VPNAME)) NOTIF LEFT OUTER JOIN " +
            @"(SELECT IDNTF, SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -AMOUNT ELSE 0 END) AS SUMOFDEBITENTRIES, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN AMOUNT ELSE 0 END) AS SUMOFCREDITENTRIES, COUNT(IDENTRY) AS NBOPE, " +
            @"SUM(CASE WHEN AMOUNT = 0 AND BTCLOCALCODE IN (N'23', N'63', N'83') THEN 1 ELSE 0 END) AS CORRDOM FROM DTSACCTNTF_ENTRY E WHERE E.BTCINTERNE <> N'_NO_MVT_SAGE_' AND (E.REFERENCE IS NULL OR E.REFERENCE <> N'_NO_MVT_SAGE_') " +
            @"{6} GROUP BY IDNTF) NTRY ON NOTIF.IDNTF = NTRY.IDNTF, DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = NOTIF.LOCALACCOUNTID AND NOTIF.ORIGIN {1} " +
            @"AND DTSPAYCPTE.VPNAME {2} AND DTSPAYAGENCE.LIBBANK {3} AND DTSPAYCPTE.COMPTE {4} ", m_strCpteDesc, m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, m_GetStatusSQL("E2", p_sWithPendingStatus, p_sWithInfoStatus), m_GetStatusSQL("E", p_sWithPendingStatus, p_sWithInfoStatus));

            // Keeps notifications that have an entry, or an entry detail, whose BTCINTERNE starts
            // with the type prefix. A 12-character code such as "ABCD00000000" gives prefix
            // "ABCD", while "ABCDEFGH0000" gives "ABCDEFGH". Codes shorter than eight characters
            // make Substring throw.
            if (p_sType != null)
                l_strSQL += string.Format(" AND (EXISTS (SELECT 1 FROM DTSACCTNTF_ENTRY E WHERE E.IDNTF = NOTIF.IDNTF AND E.BTCINTERNE LIKE N'{0}%' {1}) " +
                "OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, BTCINTERNE FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY IN (SELECT IDENTRY FROM DTSACCTNTF_ENTRY WHERE IDNTF = NOTIF.IDNTF {2}) AND D.BTCINTERNE LIKE N'{0}%'))",
                (p_sType.Substring(4) == "00000000" ? p_sType.Substring(0, 4) : p_sType.Substring(0, 8)).Replace("'", "''"),
                m_GetStatusSQL("E", p_sWithPendingStatus, p_sWithInfoStatus), m_GetStatusSQL("DTSACCTNTF_ENTRY", p_sWithPendingStatus, p_sWithInfoStatus));

            return l_strSQL;
        }

        /// <summary>
        /// Fills one page of notifications for the logged user and, when p_oParams.bGetCount is
        /// set, writes the unpaged row total into p_iCount. Otherwise p_iCount is left unchanged.
        /// Any failure closes an open connection and rethrows.
        /// </summary>
        public List<OperationNotification> OperationNotificationsList(UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {
            List<OperationNotification> l_oOperationNotifications = new List<OperationNotification>();
            Connection l_ADOConn = new Connection();
            Command l_ADOCmd = new Command();
            Recordset l_ADORs = new Recordset();

            try
            {
                Currency oCurr = new Currency();
                // The currency list is loaded for the locale chosen from the user's Lang code:
                // 1036 for "0C", 1034 for "0A" and 1033 for anything else. It is later used per
                // row by m_FillOperationNotification.
                List<Ccy> lst = oCurr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : (p_oLoggedUser.Lang == "0A" ? 1034 : 1033));
                bool bOracle = p_oLoggedUser.IsOracleConnection();
                // Every filter below is appended with a leading AND. The filters refer to output
                // aliases such as ENTITY, ACCOUNTDESC and CREATIONDATE, which exist only once the
                // builder's SELECT is wrapped as table T.
                string l_sFilter = "";

                if (p_oParams.filter.origin != null)
                    l_sFilter += string.Format(@" AND ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));

                if (p_oParams.filter.entity != null)
                    l_sFilter += string.Format(@" AND ENTITY = N'{0}'", p_oParams.filter.entity.Replace("'", "''"));

                if (p_oParams.filter.bank != null)
                    l_sFilter += string.Format(@" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));

                // Accounts belong to the group if their company (subtype 0), their bank label
                // (subtype 1) or the account itself (subtype 2) is listed among the group's
                // elements. Duplicates from UNION ALL do not change the IN test.
                if (p_oParams.filter.group != null)
                    l_sFilter += string.Format(
                        @" AND LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND " +
                        @"G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = N'{0}') UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND " +
                        @"LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND " +
                        @"G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = N'{0}') UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND " +
                        @"G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = N'{0}'))",
                        p_oParams.filter.group.Replace("'", "''"));

                // bMatchExactAccount switches between an equality test and a contains-anywhere
                // LIKE match.
                if (p_oParams.filter.account != null)
                    l_sFilter += string.Format(p_oParams.filter.bMatchExactAccount ? @" AND LOCALACCOUNTID = N'{0}'" : @" AND LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"));

                if (p_oParams.filter.accountcurr != null)
                    l_sFilter += string.Format(@" AND ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));

                if (p_oParams.filter.description != null)
                    l_sFilter += string.Format(@" AND ACCOUNTDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));

                // Same type-prefix rule as in m_GetNotificationSQL, but it refers to T.IDNTF
                // because the builder is called here with a null type.
                if (p_oParams.filter.type != null)
                    l_sFilter += string.Format(@" AND (EXISTS (SELECT 1 FROM DTSACCTNTF_ENTRY E WHERE E.IDNTF = T.IDNTF AND E.BTCINTERNE LIKE N'{0}%' {1}) " +
                        @"OR EXISTS (SELECT 1 FROM (SELECT IDENTRY, BTCINTERNE FROM DTSACCTNTF_ENTRYDETAILS) D WHERE D.IDENTRY IN (SELECT IDENTRY FROM DTSACCTNTF_ENTRY WHERE IDNTF = T.IDNTF {2}) AND D.BTCINTERNE LIKE N'{0}%'))",
                        (p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : p_oParams.filter.type.Substring(0, 8)).Replace("'", "''"),
                        m_GetStatusSQL("E", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus), m_GetStatusSQL("DTSACCTNTF_ENTRY", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus));

                // Each date bound is added only when both its operator and its value are present.
                // The value must be exactly yyyy-MM-dd, otherwise ParseExact throws
                // FormatException, and Schema.SQLDate renders it for the user's workgroup.
                if (p_oParams.filter.searchdate1type != null &&
                    p_oParams.filter.searchdate1 != null)
                    l_sFilter += string.Format(@" AND CREATIONDATE {0} {1}", m_GetComparisonOperator(p_oParams.filter.searchdate1type),
                        Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdate1, @"yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                if (p_oParams.filter.searchdate2type != null &&
                    p_oParams.filter.searchdate2 != null)
                    l_sFilter += string.Format(@" AND CREATIONDATE {0} {1}", m_GetComparisonOperator(p_oParams.filter.searchdate2type),
                        Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdate2, @"yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                l_ADOConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                l_ADOCmd.ActiveConnection = l_ADOConn;

                // The leading LOCALACCOUNTID IS NOT NULL makes a base condition, so every appended
                // filter can start with AND.
                string l_sInitialSQL = string.Format(@"({0}) T WHERE LOCALACCOUNTID IS NOT NULL {1}", this.m_GetNotificationSQL(false, null, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, bOracle), l_sFilter);
                // ROW_NUMBER pages are 1-based and inclusive. With currentPage 3 and pageSize 20
                // the query returns SQLROWNUM 41 through 60.
                l_ADOCmd.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                    m_GetNotificationSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_sInitialSQL, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                l_ADORs = l_ADOCmd.Execute(out object vrtAffected);

                // Rows come back in SQLROWNUM order only if the database keeps it, because the
                // outer SELECT has no ORDER BY of its own.
                while (!l_ADORs.EOF)
                {
                    OperationNotification l_oOperationNotification = new OperationNotification();
                    m_FillOperationNotification(l_oOperationNotification, l_ADORs, p_oLoggedUser.GetUserLanguageCulture(), lst);
                    l_oOperationNotifications.Add(l_oOperationNotification);
                    l_ADORs.MoveNext();
                }

                l_ADORs.Close();
                l_ADOCmd = null;

                // The count reuses the filtered but unpaged T text, so it matches the total that
                // the paging was applied to.
                if (p_oParams.bGetCount)
                {

                    l_ADOCmd = new Command();
                    l_ADOCmd.ActiveConnection = l_ADOConn;
                    l_ADOCmd.CommandText = string.Format(@"SELECT COUNT(*) FROM {0}", l_sInitialSQL);
                    l_ADORs = l_ADOCmd.Execute(out vrtAffected);

                    // The COUNT(*) value is cast straight to int, so the provider must return it
                    // as a 32-bit integer for this unboxing to succeed.
                    if (!l_ADORs.EOF)
                        p_iCount = (int)l_ADORs.Fields[0].Value;
                }

                l_ADOConn.Close();
                l_ADOConn = null;
            }
            catch (Exception ex)
            {
                // The connection is closed only if it is still open. A failure raised before Open
                // leaves nothing to close.
                if (l_ADOConn != null && l_ADOConn.State == (int)ObjectStateEnum.adStateOpen)
                    l_ADOConn.Close();
                throw ex;
            }
            return l_oOperationNotifications;
        }

        #endregion

        #region Notification detail Types script

        /// <summary>
        /// Returns per-notification, per-BTCINTERNE totals. TOTAL is signed (debits negative,
        /// credits positive) and NBOPE is the entry count. Entries whose REFERENCE is
        /// '_NO_MVT_SAGE_' add 0 and are not counted, while a NULL REFERENCE is counted. Unlike
        /// m_GetNotificationSQL, it does not limit rows to the latest notification, so callers
        /// narrow by date themselves.
        /// </summary>
        public string m_GetTypesSQL(string p_sWithPendingStatus, string p_sWithInfoStatus, bool p_bOracle)
        {
            return string.Format(@"SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, NOTIF.VPNAME AS ORIGIN, " + m_CastTimeStampFieldToSQLDate("CREATIONDATETIME", p_bOracle) + @" AS CREATIONDATE,
            BTCINTERNE AS TYPE, TOTAL, NBOPE FROM DTSACCTNTF_NOTIFICATION NOTIF LEFT OUTER JOIN (SELECT IDNTF, BTCINTERNE, 
            SUM(CASE WHEN REFERENCE = N'_NO_MVT_SAGE_' THEN 0 ELSE CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 
            ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -AMOUNT ELSE AMOUNT END END) AS TOTAL, COUNT(CASE WHEN REFERENCE = N'_NO_MVT_SAGE_' THEN NULL 
            ELSE IDENTRY END) AS NBOPE FROM DTSACCTNTF_ENTRY E WHERE E.BTCINTERNE <> N'_NO_MVT_SAGE_' {4}
            GROUP BY IDNTF, BTCINTERNE) NTRY ON NOTIF.IDNTF = NTRY.IDNTF, DTSPAYCPTE, DTSPAYAGENCE 
            WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = NOTIF.LOCALACCOUNTID AND NOTIF.VPNAME {0}
            AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3} ",
            m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, m_GetStatusSQL("E", p_sWithPendingStatus, p_sWithInfoStatus));
        }

        /// <summary>
        /// Copies one recordset row into a type line. TYPE and NBOPE come back as DBNull when the
        /// LEFT OUTER JOIN finds no entries, and they then become "" and 0.
        /// </summary>
        private static void m_FillOperationNotificationType(OperationNotificationType p_oOperationNotificationType, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oOperationNotificationType.accountcurr = p_oRs["ACCOUNTCURRENCY"];
            // The currency's decimal count sets the N format precision. For example 2 decimals
            // with TOTAL -1234.5 under en-US gives "-1,234.50".
            short nbdec = m_GetCurrencynbDec(l_lstCcy, p_oOperationNotificationType.accountcurr);
            p_oOperationNotificationType.type = p_oRs["TYPE"] is DBNull ? "" : p_oRs["TYPE"];
            p_oOperationNotificationType.total = (p_oRs["TOTAL"] is DBNull ? 0m : (decimal)p_oRs["TOTAL"]).ToString(string.Format("N{0}", nbdec), culture);
            p_oOperationNotificationType.nbope = p_oRs["NBOPE"] is DBNull ? 0 : (int)p_oRs["NBOPE"];
        }

        /// <summary>
        /// Pages the entry types of the single notification identified by origin, account, currency
        /// and creation date. Null origin, account or currency turn into empty N'' literals, which
        /// match no rows of those columns. searchdatefrom is required, because ParseExact throws on
        /// null or on any format other than yyyy-MM-dd.
        /// </summary>
        public List<OperationNotificationType> OperationNotificationsTypes(UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {
            List<OperationNotificationType> l_oOperationNotificationTypes = new List<OperationNotificationType>();
            Connection l_ADOConn = new Connection();
            Command l_ADOCmd = new Command();
            Recordset l_ADORs = new Recordset();

            try
            {
                Currency oCurr = new Currency();
                List<Ccy> lst = oCurr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : (p_oLoggedUser.Lang == "0A" ? 1034 : 1033));

                l_ADOConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                l_ADOCmd.ActiveConnection = l_ADOConn;
                bool bOracle = p_oLoggedUser.IsOracleConnection();
                string l_sInitialSQL = string.Format(@"({0}) T WHERE ORIGIN = N'{1}' AND LOCALACCOUNTID = N'{2}' AND ACCOUNTCURRENCY = N'{3}' AND CREATIONDATE = {4}", m_GetTypesSQL(p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, bOracle),
                    p_oParams.filter.origin?.Replace("'", "''"), p_oParams.filter.account?.Replace("'", "''"), p_oParams.filter.accountcurr?.Replace("'", "''"),
                    Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdatefrom, @"yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                if (p_oParams.filter.type != null)
                {
                    // Types are matched by prefix with the same 4-or-8-character rule as the
                    // notification list.
                    l_sInitialSQL += string.Format(@" AND TYPE LIKE N'{0}%'", (p_oParams.filter.type.Substring(4) == "00000000" ? p_oParams.filter.type.Substring(0, 4) : p_oParams.filter.type.Substring(0, 8)).Replace("'", "''"));
                }

                // Type lines are always ordered by TYPE ascending; sortedColumn and sortOrder are
                // not used here.
                l_ADOCmd.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY TYPE ASC) SQLROWNUM, T.* FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}",
                    l_sInitialSQL, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                l_ADORs = l_ADOCmd.Execute(out object vrtAffected);

                while (!l_ADORs.EOF)
                {
                    OperationNotificationType l_oOperationNotificationType = new OperationNotificationType();
                    m_FillOperationNotificationType(l_oOperationNotificationType, l_ADORs, p_oLoggedUser.GetUserLanguageCulture(), lst);
                    l_oOperationNotificationTypes.Add(l_oOperationNotificationType);
                    l_ADORs.MoveNext();
                }

                l_ADORs.Close();
                l_ADOCmd = null;

                // As in OperationNotificationsList, the optional count runs over the same unpaged
                // text on the still-open connection.
                if (p_oParams.bGetCount)
                {
                    l_ADOCmd = new Command();
                    l_ADOCmd.ActiveConnection = l_ADOConn;
                    l_ADOCmd.CommandText = string.Format(@"SELECT COUNT(*) FROM {0}", l_sInitialSQL);
                    l_ADORs = l_ADOCmd.Execute(out vrtAffected);

                    if (!l_ADORs.EOF)
                        p_iCount = (int)l_ADORs.Fields[0].Value;
                }

                l_ADOConn.Close();
                l_ADOConn = null;
            }
            catch (Exception ex)
            {
                if (l_ADOConn != null && l_ADOConn.State == (int)ObjectStateEnum.adStateOpen)
                    l_ADOConn.Close();
                throw ex;
            }

            return l_oOperationNotificationTypes;
        }

        #endregion

        /// <summary>
        /// Returns SELECT text with one row per notification, not just the latest one, together
        /// with TOTDEB, TOTCRED, NBOPE and CORRDOM. These totals are not wrapped in CASE, so they
        /// stay NULL for notifications that have no qualifying entries. bForBank drops the NBTYPE
        /// column and with it the E2 status fragment.
        /// </summary>
        public string m_GetHistoSQL(bool bForBank, string p_sWithPendingStatus, string p_sWithInfoStatus, bool p_bOracle)
        {
            // The debit and credit sums use the same reversal-adjusted side as
            // m_GetNotificationSQL. Entries whose BTCINTERNE or REFERENCE is '_NO_MVT_SAGE_' are
            // excluded before grouping.
            return string.Format(@"SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, NOTIF.VPNAME AS ORIGIN, " +
            m_CastTimeStampFieldToSQLDate("CREATIONDATETIME", p_bOracle) + @" AS CREATIONDATE, " + (bForBank ? "" : @"(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2 WHERE E2.IDNTF = NOTIF.IDNTF AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' {4} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE, ") +
            @"TOTDEB, TOTCRED, NBOPE, CORRDOM " +
            @"FROM DTSACCTNTF_NOTIFICATION NOTIF LEFT OUTER JOIN " +
            @"(SELECT IDNTF, SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -AMOUNT ELSE 0 END) AS TOTDEB, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN AMOUNT ELSE 0 END) AS TOTCRED, COUNT(IDENTRY) AS NBOPE, " +
            @"SUM(CASE WHEN AMOUNT = 0 AND BTCLOCALCODE IN (N'23', N'63', N'83') THEN 1 ELSE 0 END) AS CORRDOM FROM DTSACCTNTF_ENTRY E WHERE E.BTCINTERNE <> N'_NO_MVT_SAGE_' AND (E.REFERENCE IS NULL OR E.REFERENCE <> N'_NO_MVT_SAGE_') " +
            @"{5} GROUP BY IDNTF) NTRY ON NOTIF.IDNTF = NTRY.IDNTF, DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = NOTIF.LOCALACCOUNTID AND NOTIF.VPNAME {0} " +
            @"AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3} ",
            m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, m_GetStatusSQL("E2", p_sWithPendingStatus, p_sWithInfoStatus), m_GetStatusSQL("E", p_sWithPendingStatus, p_sWithInfoStatus));
        }
    }
}

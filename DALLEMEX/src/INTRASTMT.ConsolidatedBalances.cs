/*
 * Builds a paged list of intraday balances, consolidated per group and origin, for the logged-in
 * user by reading a grouped SQL query through ADO. IntradayConsolidatedBalancesList composes the
 * SQL and collects positional string parameters in the same order as the "?" marks it writes. It
 * then runs a ROW_NUMBER page query and, when asked, a COUNT over the same inner query with the
 * same parameters. m_GetConsolidatedBalanceSortedOrder supplies the ORDER BY text,
 * m_AppendStringParameters binds the values, and m_FillIntradayConsolidatedBalance turns each row
 * into an object whose amounts are culture-formatted strings.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Web;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        /// <summary>
        /// Copies the current recordset row into the given object, and the caller advances the
        /// recordset. The decimal count is set before the amounts because each amount's "N" format
        /// string reads it.
        /// </summary>
        private static void m_FillIntradayConsolidatedBalance(IntradayConsolidatedBalance p_oIntradayConsolidatedBalance, ADODB.Recordset p_oRs, CultureInfo culture, List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            IntradayConsolidatedBalance l_oIntradayConsolidatedBalance = p_oIntradayConsolidatedBalance;

            l_oIntradayConsolidatedBalance.group = p_oRs["GRPNAME"].Trim();
            // The query yields a NULL currency when a group's accounts use more than one currency,
            // and the amounts for such a row come back as 0.
            l_oIntradayConsolidatedBalance.accountcurr = DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? null : p_oRs["ACCOUNTCURRENCY"];
            // With no currency the decimal count is 0, so a mixed-currency group shows its amounts
            // as "0". Example: a currency with 2 decimals and a closing balance of 1234.5 under an
            // en-US culture gives "1,234.50".
            l_oIntradayConsolidatedBalance.accountcurrnbdec = (l_oIntradayConsolidatedBalance.accountcurr != null ? m_GetCurrencynbDec(l_lstCcy, l_oIntradayConsolidatedBalance.accountcurr) : 0);
            l_oIntradayConsolidatedBalance.nbaccounts = (int)p_oRs["NBACCOUNTS"];
            l_oIntradayConsolidatedBalance.origin = p_oRs["ORIGIN"].Trim();
            // A NULL amount is shown as a formatted zero rather than left empty.
            l_oIntradayConsolidatedBalance.closingamount = (!DBNull.Value.Equals(p_oRs["CLOSINGBALANCEAMOUNT"]) ? (decimal)p_oRs["CLOSINGBALANCEAMOUNT"] : 0m).ToString("N" + p_oIntradayConsolidatedBalance.accountcurrnbdec, culture);
            l_oIntradayConsolidatedBalance.nextclosingamount = (!DBNull.Value.Equals(p_oRs["NEXTCLOSINGBALANCEAMOUNT"]) ? (decimal)p_oRs["NEXTCLOSINGBALANCEAMOUNT"] : 0m).ToString("N" + p_oIntradayConsolidatedBalance.accountcurrnbdec, culture);
            l_oIntradayConsolidatedBalance.nextvariation = (!DBNull.Value.Equals(p_oRs["NEXTVARIATION"]) ? (decimal)p_oRs["NEXTVARIATION"] : 0m).ToString("N" + p_oIntradayConsolidatedBalance.accountcurrnbdec, culture);
        }

        /// <summary>
        /// Maps a UI column name to ORDER BY text, for example ("closingamount", " desc ") gives
        /// "LST.CLOSINGBALANCEAMOUNT DESC". p_sSortedColumn must not be null, since it is
        /// upper-cased before any check.
        /// </summary>
        private static string m_GetConsolidatedBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // Any value other than DESC after trimming and upper-casing, including null, sorts
            // ascending.
            string l_sSortedOrder = (p_sSortedOrder != null && p_sSortedOrder.Trim().ToUpper() == "DESC") ? "DESC" : "ASC";
            switch (p_sSortedColumn.ToUpper())
            {
                case "GROUP":
                    return string.Format("LST.GRPNAME {0}", l_sSortedOrder);
                case "NBACCOUNTS":
                    return string.Format("LST.NBACCOUNTS {0}", l_sSortedOrder);
                case "CLOSINGAMOUNT":
                    return string.Format("LST.CLOSINGBALANCEAMOUNT {0}", l_sSortedOrder);
                case "NEXTCLOSINGAMOUNT":
                    return string.Format("LST.NEXTCLOSINGBALANCEAMOUNT {0}", l_sSortedOrder);
                default:
                    // Other names are used as written only if they consist solely of letters,
                    // digits, underscores and dots; otherwise sorting falls back to the group
                    // name.
                    return string.Format("{1} {0}", l_sSortedOrder, Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z0-9_\.]+$") ? p_sSortedColumn : "LST.GRPNAME");
            }
        }

        /// <summary>
        /// Appends one input parameter per value, in list order, because the command text uses
        /// unnamed "?" placeholders that are bound by position.
        /// </summary>
        private static void m_AppendStringParameters(ADODB.Command p_oCmd, List<string> p_lstValues)
        {
            foreach (string l_sValue in p_lstValues)
            {
                // The size is at least 1, so an empty string still gets a positive parameter size.
                p_oCmd.Parameters.Append(p_oCmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, l_sValue.Length), l_sValue));
            }
        }

        /// <summary>
        /// Returns one page of consolidated balances. p_iCount is written only when bGetCount is
        /// set and the count query returns a row; otherwise it keeps the caller's value.
        /// </summary>
        public List<IntradayConsolidatedBalance> IntradayConsolidatedBalancesList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamsbal p_oParams, ref int p_iCount)
        {
            List<IntradayConsolidatedBalance> l_oIntradayConsolidatedBalanceList = new List<IntradayConsolidatedBalance>();

            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = new ADODB.Recordset();
            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency l_oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // Maps the user's language code to a locale ID for the currency list, using 1033
                // when the code is neither "0C" nor "0A".
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy = l_oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : (p_oLoggedUser.Lang == "0A" ? 1034 : 1033));
                string l_sWhereClause = "";
                List<string> l_lstWhereClauseParams = new List<string>();
                if (p_oParams.filter.group != null)
                {
                    l_sWhereClause += " AND LST.GRPNAME = ?";
                    l_lstWhereClauseParams.Add(p_oParams.filter.group);
                }
                if (p_oParams.filter.origin != null)
                {
                    l_sWhereClause += " AND LST.ORIGIN = ?";
                    l_lstWhereClauseParams.Add(p_oParams.filter.origin);
                }
                // "0" keeps only groups with a negative consolidated closing balance, and any
                // other non-null value keeps zero or positive ones.
                if (p_oParams.filter.creditindicator != null)
                {
                    if (p_oParams.filter.creditindicator == "0") l_sWhereClause += string.Format(" AND LST.CLOSINGBALANCEAMOUNT < 0");
                    else l_sWhereClause += string.Format(" AND LST.CLOSINGBALANCEAMOUNT >= 0");
                }

                // The user code comes first because the group ownership test is the first
                // placeholder in the SQL. The account, bank and description filters inside the
                // grouped query follow, and the group and origin values from the outer WHERE are
                // added last for the same reason.
                List<string> l_lstParams = new List<string>();
                l_lstParams.Add(string.Concat(p_oLoggedUser.Code));
                if (p_oParams.filter.account != null) l_lstParams.Add(p_oParams.filter.account);
                if (p_oParams.filter.bank != null) l_lstParams.Add(p_oParams.filter.bank);
                if (p_oParams.filter.description != null) l_lstParams.Add(p_oParams.filter.description);
                l_lstParams.AddRange(l_lstWhereClauseParams);

                l_oConn.Open(p_oLoggedUser.ActiveConnection);
                l_oCmd.ActiveConnection = l_oConn;
                // Rows from m_GetBalanceSQL fill the inner source and are grouped per group and
                // origin. When a group spans more than one currency, its currency is NULL and its
                // sums are forced to 0, so amounts in different currencies are never added. A
                // group is visible if it is public or owned by the user. It takes in accounts
                // whose VPNAME is listed as a subtype 0 element, whose bank name is listed as a
                // subtype 1 element, or whose account number is listed as a subtype 2 element.
                string l_sWhereSQL = string.Format("(SELECT GRPNAME, ORIGIN, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN NULL ELSE MIN(ACCOUNTCURRENCY) END AS ACCOUNTCURRENCY, COUNT(*) AS NBACCOUNTS, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(CLOSINGBALANCEAMOUNT) END AS CLOSINGBALANCEAMOUNT, " +
                            "CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(NEXTCLOSINGBALANCEAMOUNT) END AS NEXTCLOSINGBALANCEAMOUNT, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(TOTALCREDIT-TOTALDEBIT) END AS NEXTVARIATION " +
                            "FROM ({0} " + (") T, DTSGROUP WHERE (DTSGROUP.GRPPUBLIC <> 0 OR DTSGROUP.GRPOWNER = ?) AND T.LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT " +
                                   "WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 0) UNION ALL " +
                                   "SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 1) UNION ALL " +
                                   "SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 2))") + 
                            (p_oParams.filter.account == null ? "" : " AND LOCALACCOUNTID LIKE N'%' + ? + N'%'") +
                            (p_oParams.filter.bank == null ? "" : " AND LIBBANK = ?") +
                            (p_oParams.filter.description == null ? "" : string.Format(" AND LIBBANK IN (SELECT LIBBANK FROM DTSPAYAGENCE WHERE ({0} = LIBBANK) LIKE N'%' + ? + N'%')", m_strBankDesc)) +
                            " GROUP BY GRPNAME, ORIGIN) LST WHERE GRPNAME IS NOT NULL {1}", m_GetBalanceSQL(true), l_sWhereClause);

                // Numbers rows in the requested sort order and keeps one page, with pages counted
                // from 1. For example, currentPage 3 with pageSize 20 keeps rows 41 to 60.
                l_oCmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                                            m_GetConsolidatedBalanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_sWhereSQL,
                                            (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);
                m_AppendStringParameters(l_oCmd, l_lstParams);
                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                // Type.Missing is passed instead of a parameter array, so the parameters already
                // appended to the command are used.
                l_oRs = l_oCmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!l_oRs.EOF)
                {
                    IntradayConsolidatedBalance l_oIntradayConsolidatedBalance = new IntradayConsolidatedBalance();
                    m_FillIntradayConsolidatedBalance(l_oIntradayConsolidatedBalance, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy);
                    l_oIntradayConsolidatedBalanceList.Add(l_oIntradayConsolidatedBalance);

                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oCmd = null;

                if (p_oParams.bGetCount)
                {
                    ADODB.Command l_oCmdC = new ADODB.Command();
                    l_oCmdC.ActiveConnection = l_oConn;
                    // The count query wraps the same grouped text without paging, so the same
                    // parameter list in the same order binds to it.
                    l_oCmdC.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_sWhereSQL);
                    m_AppendStringParameters(l_oCmdC, l_lstParams);
                    l_oParameters = Type.Missing;
                    l_oRs = l_oCmdC.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                    if (!l_oRs.EOF) p_iCount = (int)l_oRs.Fields[0].Value;
                }

                l_oConn.Close();
                l_oConn = null;
            }
            catch(Exception ex)
            {
                // Closes the connection only if it is still open, then rethrows the error to the
                // caller.
                if ((l_oConn != null) && (l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)) l_oConn.Close();
                throw ex;
            }
            return l_oIntradayConsolidatedBalanceList;
        }
    }
}

/*
 * Builds one page of account balances consolidated per group and origin, plus a helper that turns
 * consolidated history rows into display objects. A per-account balance query (by operation date
 * or by value date) is wrapped in a query that sums each group visible to the user. The group
 * filters are applied to those totals. The result is wrapped again in ROW_NUMBER paging, and each
 * row is filled through m_FillAccountConsolidatedBalance using the currency list for decimals. One
 * connection serves the page query and the optional count query, and it is closed on success or on
 * error.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using UMAPILib;
using ADODB;
using Newtonsoft.Json;
using DTSCOMMONPAY.SERVEROBRLib;
using System.Web;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        /// <summary>
        /// Returns the requested page. p_iCount is written only when bGetCount is set and the count
        /// query returns a row; otherwise it keeps its incoming value. p_bOpeDate selects the
        /// operation-date SQL and turns on the type counters, while p_bUseIntradays is passed
        /// through to the balance SQL builders.
        /// </summary>
        public List<AccountConsolidatedBalance> AccountConsolidatedBalancesList(UMAPIUser p_oLoggedUser, sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
        {
            List<AccountConsolidatedBalance> l_lstAccountConsolidatedBalance = new List<AccountConsolidatedBalance>();
            Connection l_oDBconn = new Connection();
            Command l_oDBcmd = new Command();
            Recordset l_oRs = new Recordset();

            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency l_oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // "0C" maps to locale 1036, "0A" to 1034, and any other language to 1033. The list
                // gives the number of decimals per currency used when formatting amounts.
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy = l_oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                string l_strGlobalWhere = "";
                string l_strDateYesterday = "";
                string l_strDate = "";

                // Single quotes are doubled so each value stays inside its N'...' literal. The LST
                // alias is the outer aggregated table, so these conditions filter group totals
                // rather than single accounts.
                if (p_oParams.filter.group != null) l_strGlobalWhere += string.Format(" AND LST.GRPNAME = N'{0}'", p_oParams.filter.group.Replace("'", "''"));
                if (p_oParams.filter.origin != null) l_strGlobalWhere += string.Format(" AND LST.ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.creditindicator != null)
                {
                    // A credit indicator of "0" keeps negative totals, and any other non-null
                    // value keeps totals of zero or more. Mixed-currency groups total 0, so they
                    // pass the second branch.
                    if (p_oParams.filter.creditindicator == "0") l_strGlobalWhere += string.Format(" AND LST.CALC_CLOSINGBALANCEAMOUNT < 0");
                    else l_strGlobalWhere += string.Format(" AND LST.CALC_CLOSINGBALANCEAMOUNT >= 0");
                }
                // searchdateto must be exactly yyyy-MM-dd, otherwise ParseExact throws before the
                // connection is opened. AddDays(-1) crosses month and year boundaries correctly.
                DateTime l_oDateBalance = DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture);
                bool l_bOracle = p_oLoggedUser.IsOracleConnection();
                // The date literal syntax depends on whether the user's connection is Oracle.
                l_strDate = m_CastDateTimeToSQLDate(l_oDateBalance, l_bOracle);
                l_strDateYesterday = m_CastDateTimeToSQLDate(l_oDateBalance.AddDays(-1), l_bOracle);

                l_oDBconn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                l_oDBcmd.ActiveConnection = l_oDBconn;
                // When a group holds accounts in more than one currency, MIN differs from MAX, so
                // the currency is NULL and every amount is 0 instead of a sum across currencies.
                // For example, a group with EUR and USD accounts gives ACCOUNTCURRENCY NULL and
                // CALC_CLOSINGBALANCEAMOUNT 0. The TYPE_ columns count accounts whose type is 4 or
                // 3, and only in operation-date mode. An account belongs to a group by its VPNAME
                // (subtype 0), its bank (subtype 1) or its account number (subtype 2), and only
                // public groups or groups owned by the user count. The inner string.Format runs
                // first, so only {0}, the per-account SQL, and {1}, the global filter, remain for
                // the outer call.
                string l_strSQLConsoAccount = string.Format(
                    "(SELECT GRPNAME, ORIGIN, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN NULL ELSE MIN(ACCOUNTCURRENCY) END AS ACCOUNTCURRENCY, COUNT(*) AS NBACCOUNTS, " +
                    (p_bOpeDate ? "SUM(CASE WHEN TYPE_CLOSINGBALANCEAMOUNT = 4 THEN 1 ELSE 0 END)" : "0") + " AS TYPE_CLOSINGBALANCEAMOUNT, " +
                    (p_bOpeDate ? "SUM(CASE WHEN NEXT_TYPE_CLOSINGBALANCEAMOUNT = 4 THEN 1 ELSE 0 END)" : "0") + " AS NEXT_TYPE_CLOSINGBALANCEAMOUNT, " +
                    (p_bOpeDate ? "SUM(CASE WHEN TYPE_VARIATION = 3 THEN 1 ELSE 0 END)" : "0") + " AS TYPE_VARIATION, " +
                    (p_bOpeDate ? "SUM(CASE WHEN NEXT_TYPE_VARIATION = 3 THEN 1 ELSE 0 END)" : "0") + " AS NEXT_TYPE_VARIATION, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(CALC_CLOSINGBALANCEAMOUNT) END AS CALC_CLOSINGBALANCEAMOUNT, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(NEXT_CALC_CLOSINGBALANCEAMOUNT) END AS NEXT_CALC_CLOSINGBALANCEAMOUNT, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(CALC_VARIATION) END AS CALC_VARIATION, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0 ELSE SUM(NEXT_CALC_VARIATION) END AS NEXT_CALC_VARIATION FROM ({0} " + 
                    string.Format(") T, DTSGROUP WHERE (DTSGROUP.GRPPUBLIC <> 0 OR DTSGROUP.GRPOWNER = N'{0}') AND T.LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 0) UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 1) UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 2))", (p_oLoggedUser.Code ?? "").Replace("'", "''")) +
                    (p_oParams.filter.account == null ? "" : string.Format(" AND LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"))) +
                    (p_oParams.filter.bank == null ? "" : string.Format(" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"))) +
                    (p_oParams.filter.description == null ? "" : string.Format(" AND LIBBANK IN (SELECT LIBBANK FROM DTSPAYAGENCE WHERE ({0} = LIBBANK) LIKE N'%{1}%')", m_strBankDesc, p_oParams.filter.description.Replace("'", "''"))) +
                 " GROUP BY GRPNAME, ORIGIN) LST WHERE GRPNAME IS NOT NULL {1}",
                       p_bOpeDate ? m_GetBalanceSQL(l_strDateYesterday, l_strDate, true, l_bOracle, p_bUseIntradays) : m_GetBalanceValueSQL(l_strDateYesterday, l_strDate, true, l_bOracle, p_bUseIntradays),
                       l_strGlobalWhere
                    );

                // currentPage is 1-based. For example, page 3 with a page size of 20 selects rows
                // 41 to 60.
                l_oDBcmd.CommandText = string.Format(
    "SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                    m_GetConsolidatedBalanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder),
                    l_strSQLConsoAccount,
                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                    p_oParams.currentPage * p_oParams.pageSize
                );

                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                l_oRs = l_oDBcmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!l_oRs.EOF)
                {
                    AccountConsolidatedBalance l_oAccountConsolidatedBalance = new AccountConsolidatedBalance();
                    // The user culture is fetched again for each row.
                    m_FillAccountConsolidatedBalance(l_oAccountConsolidatedBalance, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy);
                    l_lstAccountConsolidatedBalance.Add(l_oAccountConsolidatedBalance);
                    l_oRs.MoveNext();
                }
                l_oRs.Close();
                l_oDBcmd = null;

                if (p_oParams.bGetCount)
                {
                    Command l_cmdCount = new Command();
                    l_cmdCount.ActiveConnection = l_oDBconn;
                    // The count reuses the unpaged SQL, so it counts every consolidated row that
                    // matches, not just the page.
                    l_cmdCount.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_strSQLConsoAccount);

                    l_oParameters = Type.Missing;
                    l_oRs = l_cmdCount.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                    if (!l_oRs.EOF)
                        p_iCount = (int)l_oRs.Fields[0].Value;
                }

                l_oDBconn.Close();
                l_oDBconn = null;

            }
            catch (Exception e)
            {
                // The connection is closed only if it is still open, then the original exception
                // is rethrown.
                if (l_oDBconn != null && l_oDBconn.State == (int)ObjectStateEnum.adStateOpen) l_oDBconn.Close();
                throw e;
            }

            return l_lstAccountConsolidatedBalance;
        }

        /// <summary>
        /// Fills one history row. The event date uses the culture's short date pattern. Balance,
        /// variation and their types are set only when the row has a currency, so mixed-currency
        /// rows leave them unset.
        /// </summary>
        private static void m_FillAccountConsolidatedBalanceHisto(AccountConsolidatedBalanceHisto p_oAccountConsolidatedBalanceHisto, ADODB.Recordset p_oRs, System.Globalization.CultureInfo culture , List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            p_oAccountConsolidatedBalanceHisto.evtdate = ((DateTime)p_oRs["EVTDATE"]).ToString("d", culture);
            p_oAccountConsolidatedBalanceHisto.nbaccounts = (int)p_oRs["NBACCOUNTS"];
            if (!!(p_oRs["ACCOUNTCURRENCY"] != null && !p_oRs["ACCOUNTCURRENCY"].Equals(System.DBNull.Value)))
            {
                short l_iCurDec = m_GetCurrencynbDec(l_lstCcy, (string)p_oRs["ACCOUNTCURRENCY"]);
                // The format follows the currency's decimals. With 2 decimals the format is "N2",
                // and 1234.5 prints as "1,234.50" under an English culture.
                p_oAccountConsolidatedBalanceHisto.balance = ((decimal)p_oRs["BALANCE"]).ToString(string.Format("N{0}", l_iCurDec), culture);
                p_oAccountConsolidatedBalanceHisto.typebalance = (int)p_oRs["TYPE_BALANCE"];
                p_oAccountConsolidatedBalanceHisto.variation = ((decimal)p_oRs["VARIATION"]).ToString(string.Format("N{0}", l_iCurDec), culture);
                p_oAccountConsolidatedBalanceHisto.typevariation = (int)p_oRs["TYPE_VARIATION"];
            }
        }
    }
}

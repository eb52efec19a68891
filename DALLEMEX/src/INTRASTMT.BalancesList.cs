/*
 * Builds and runs the SQL that lists intraday balances. For each account's latest closing
 * statement, the report entries created after it are totalled into credits and debits to project a
 * next closing balance. IntradayBalancesList adds the user's filters to the query from
 * m_GetBalanceSQL, then orders and pages it with ROW_NUMBER on the column chosen by
 * m_GetBalanceSortedOrder. Each row becomes an IntradayBalance through m_FillIntradayBalance, and
 * the same filtered query can be counted on the still-open connection for paging totals.
 * m_FillIntradayReport formats a report row's amounts with the decimals of its currency in the
 * user's culture.
 */
using System;
using System.Web;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using ADODB;
using UMAPILib;

namespace DALLEMEX
{
	public partial class INTRASTMT
	{
        #region "Intraday balances"
        private static string m_GetBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // Any value other than DESC, ignoring case and surrounding spaces and including null,
            // falls back to ASC, so only these two keywords reach the SQL.
            p_sSortedOrder = String.Equals((p_sSortedOrder ?? "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
            // Known UI names map to result columns; for example ("closingamount", "desc") gives
            // "CLOSINGBALANCEAMOUNT DESC".
            switch (p_sSortedColumn.ToUpper())
            {
                case "ACCOUNT": return String.Format("LOCALACCOUNTID {0}", p_sSortedOrder);
                case "DESCRIPTION": return String.Format("ACCOUNTDESC {0}", p_sSortedOrder);
                case "BANK": return String.Format("LIBBANK {0}", p_sSortedOrder);
                case "ENTITY": return String.Format("ENTITY {0}", p_sSortedOrder);
                case "CLOSINGAMOUNT": return String.Format("CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
                case "CLOSINGDATE": return String.Format("CLOSINGBALANCEDATETIME {0}", p_sSortedOrder);
                case "NEXTCLOSINGAMOUNT": return String.Format("NEXTCLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
                case "NEXTCLOSINGDATE": return String.Format("NEXTCLOSINGBALANCEDATETIME {0}", p_sSortedOrder);
                // Other names are bracket-quoted with each ] doubled, so "a]b" with ASC becomes
                // "[a]]b] ASC" and stays a single identifier.
                default: return String.Format("[{1}] {0}", p_sSortedOrder, p_sSortedColumn.Replace("]", "]]"));
            }
        }

        /// <summary>
        /// Returns the unfiltered balance query. The rights fields are placed right after their
        /// column names, so each must hold the rest of a condition. With bForBank the description
        /// is an empty literal instead of the m_strCpteDesc lookup on the account.
        /// </summary>
        public string m_GetBalanceSQL(bool bForBank)
        {
            // INTRADAYS keeps each account, currency and origin's latest statement and joins the
            // reports created after it with their entries, so an account with no later report
            // yields no row; the latest report time becomes the next closing date. The closing
            // amount is negated when its credit indicator is 0, and a reversed entry counts on the
            // opposite side. With a debit closing of 100, a credit of 50, a debit of 20 and a
            // reversed credit of 10, credits are 50, debits are 30 and the next closing amount is
            // -100 + 50 - 30 = -80.
            return String.Format(@"SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, " + (bForBank ? "N''" : "({0} = LOCALACCOUNTID) ") + "AS ACCOUNTDESC, " +
            @"ORIGIN, DTSPAYCPTE.VPNAME AS ENTITY, LIBBANK, CLOSINGBALANCEDATETIME, CLOSINGBALANCEAMOUNT, " +
            @"NEXTCLOSINGBALANCEDATETIME, CLOSINGBALANCEAMOUNT + TOTALCREDIT - TOTALDEBIT AS NEXTCLOSINGBALANCEAMOUNT, " +
            @"TOTALDEBIT, TOTALCREDIT, NBDEBIT, NBCREDIT " +
            @"FROM (SELECT S.LOCALACCOUNTID, S.ACCOUNTCURRENCY, S.VPNAME AS ORIGIN, S.CLOSINGBALANCEDATETIME, " +
            @"S.CLOSINGBALANCEAMOUNT * CASE WHEN S.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END AS CLOSINGBALANCEAMOUNT, " +
            @"MAX(R.CREATIONDATETIME) AS NEXTCLOSINGBALANCEDATETIME, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END " +
            @"ELSE CREDITINDICATOR END = 1 THEN AMOUNT ELSE 0 END) AS TOTALCREDIT, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END " +
            @"ELSE CREDITINDICATOR END = 0 THEN AMOUNT ELSE 0 END) AS TOTALDEBIT, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END " +
            @"ELSE CREDITINDICATOR END = 1 THEN 1 ELSE 0 END) AS NBCREDIT, " +
            @"SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END " +
            @"ELSE CREDITINDICATOR END = 0 THEN 1 ELSE 0 END) AS NBDEBIT " +
            @"FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R, DTSACCTSTMT_STATEMENT S " +
            @"WHERE E.IDRPT = R.IDRPT AND R.LOCALACCOUNTID = S.LOCALACCOUNTID AND R.ACCOUNTCURRENCY = S.ACCOUNTCURRENCY " +
            @"AND R.VPNAME = S.VPNAME AND R.CREATIONDATETIME > S.CLOSINGBALANCEDATETIME AND S.CLOSINGBALANCEDATETIME = " +
            @"(SELECT MAX(CLOSINGBALANCEDATETIME) FROM DTSACCTSTMT_STATEMENT STMT2 WHERE STMT2.LOCALACCOUNTID = S.LOCALACCOUNTID " +
            @"AND STMT2.ACCOUNTCURRENCY = S.ACCOUNTCURRENCY AND STMT2.VPNAME = S.VPNAME) " +
            @"GROUP BY S.LOCALACCOUNTID, S.ACCOUNTCURRENCY, S.VPNAME, S.CLOSINGBALANCEDATETIME, " +
            @"S.CLOSINGBALANCEAMOUNT * CASE WHEN S.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END) INTRADAYS, " +
            @"DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = " +
            @"INTRADAYS.LOCALACCOUNTID AND INTRADAYS.ORIGIN {1} AND DTSPAYCPTE.VPNAME {2} AND DTSPAYAGENCE.LIBBANK {3} AND DTSPAYCPTE.COMPTE {4} ", 
            m_strCpteDesc, m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights);
        }

        /// <summary>
        /// Returns one page of the balances the user may see. p_iCount is written only when
        /// bGetCount is set and the count query returns a row; otherwise it keeps the caller's
        /// value.
        /// </summary>
        public List<IntradayBalance> IntradayBalancesList(UMAPIUser p_oLoggedUser, sqlparamsbal p_oParams, ref int p_iCount)
        {
            List<IntradayBalance> oIntradayBalanceList = new List<IntradayBalance>();
            Connection oConn = new Connection();
            Command oCmd = new Command();
            Recordset oRsSet = new Recordset();

            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency oCurrencyTab = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // The currency list is loaded in a locale chosen from the user's language code and
                // supplies the decimals used when each row is filled.
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> lstCcys = oCurrencyTab.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);
                bool bOracleConnection = p_oLoggedUser.IsOracleConnection();

                // Each non-null filter adds an AND clause with single quotes doubled. The clauses
                // act on the aliased columns of the derived table T, so ENTITY or ACCOUNTDESC can
                // be filtered by those names.
                string sFilter = "";
                if (p_oParams.filter.origin != null)
                    sFilter += String.Format(" AND ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.entity != null)
                    sFilter += String.Format(" AND ENTITY = N'{0}'", p_oParams.filter.entity.Replace("'", "''"));
                if (p_oParams.filter.bank != null)
                    sFilter += String.Format(" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                // A group matches accounts in three ways joined by UNION ALL: entities in the
                // group (subtype 0), banks in the group (subtype 1) and accounts listed directly
                // (subtype 2).
                if (p_oParams.filter.group != null)
                    sFilter += String.Format(" AND LOCALACCOUNTID IN (SELECT COMPTE " +
                        "FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G " +
                        "WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = N'{0}') " +
                        "UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE " +
                        "AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME " +
                        "AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = N'{0}') UNION ALL SELECT COMPTE FROM DTSPAYCPTE " +
                        "WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = N'{0}'))",
                        p_oParams.filter.group.Replace("'", "''"));
                // Either an exact account match or a contains match, as chosen by
                // bMatchExactAccount.
                if (p_oParams.filter.account != null)
                    sFilter += String.Format((p_oParams.filter.bMatchExactAccount ? " AND LOCALACCOUNTID = N'{0}'" : " AND LOCALACCOUNTID LIKE N'%{0}%'"), p_oParams.filter.account.Replace("'", "''"));
                if (p_oParams.filter.accountcurr != null)
                    sFilter += String.Format(" AND ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));
                if (p_oParams.filter.description != null)
                    sFilter += String.Format(" AND ACCOUNTDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));
                // "0" keeps negative, debit closing balances; any other non-null value keeps zero
                // and positive ones.
                if (p_oParams.filter.creditindicator != null)
                    sFilter += String.Format(" AND CLOSINGBALANCEAMOUNT {0} 0",
                        p_oParams.filter.creditindicator == "0" ? "<" : ">=");

                oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd.ActiveConnection = oConn;
                // The IS NOT NULL test gives the filter fragments, which all begin with AND, a
                // WHERE clause to attach to.
                string sQuery = string.Format(@"({0}) T WHERE LOCALACCOUNTID IS NOT NULL {1}", m_GetBalanceSQL(false), sFilter);
                // Rows are numbered in the requested order and then sliced by page, with pages
                // counted from 1. For example, page 3 with a page size of 20 keeps rows 41 to 60.
                oCmd.CommandText = String.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB " +
                                                "WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", m_GetBalanceSortedOrder(p_oParams.sortedColumn, 
                                                p_oParams.sortOrder), sQuery, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                                                p_oParams.currentPage * p_oParams.pageSize);
                oRsSet = oCmd.Execute(out _, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                // Each row is filled in the user's culture, using the currency list for decimals.
                while (!oRsSet.EOF)
                {
                    IntradayBalance oIntradayBalance = new IntradayBalance();
                    m_FillIntradayBalance(oIntradayBalance, oRsSet, p_oLoggedUser.GetUserLanguageCulture(), lstCcys);
                    oIntradayBalanceList.Add(oIntradayBalance);
                    oRsSet.MoveNext();
                }
                oRsSet.Close();
                oCmd = null;

                // The count reuses sQuery without ROW_NUMBER or paging, on the same open
                // connection, so it reports every matching row rather than just the current page.
                if (p_oParams.bGetCount)
                {
                    Command oCnt = new Command();
                    oCnt.ActiveConnection = oConn;
                    oCnt.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sQuery);
                    oRsSet = oCnt.Execute(out _, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                    if (!oRsSet.EOF)
                        p_iCount = (int)oRsSet.Fields[0].Value;
                }

                // The connection is closed here on success. On failure the catch closes it if it
                // is still open and rethrows.
                oConn.Close();
                oConn = null;
            }
            catch (Exception e) { if (oConn != null && oConn.State == (int)ObjectStateEnum.adStateOpen) oConn.Close(); throw e; }

            return oIntradayBalanceList;
        }
        #endregion

        #region "Intraday reports"
        private static void m_FillIntradayReport(IntradayReport p_oIntradayReport, ADODB.Recordset p_oRs, CultureInfo culture,
            List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            p_oIntradayReport.idrpt = (int)p_oRs["IDRPT"];
            // The G pattern gives the culture's short date with long time.
            p_oIntradayReport.creadate = ((DateTime)p_oRs["CREATIONDATETIME"]).ToString("G", culture);
            // A null currency defaults to EUR, so the decimal lookup always receives a code.
            p_oIntradayReport.accountcurr = p_oRs["ACCOUNTCURRENCY"].Equals(System.DBNull.Value) ? "EUR" : p_oRs["ACCOUNTCURRENCY"];
            short nNbDec = m_GetCurrencynbDec(l_lstCcy, p_oIntradayReport.accountcurr);
            // Amounts use the N format with the currency's decimals in the user's culture; for
            // example, 1234.5 with 2 decimals in en-US gives 1,234.50. TOTALAMOUNT must be
            // non-null here, while null debit or credit totals become null strings.
            p_oIntradayReport.totamount = ((decimal)p_oRs["TOTALAMOUNT"]).ToString(string.Format("N{0}", nNbDec), culture);
            p_oIntradayReport.totaldebit = p_oRs["TOTALDEBIT"].Equals(System.DBNull.Value) ? 
                null : ((decimal)p_oRs["TOTALDEBIT"]).ToString(string.Format("N{0}", nNbDec), culture);
            p_oIntradayReport.totalcredit = p_oRs["TOTALCREDIT"].Equals(System.DBNull.Value) ? 
                null : ((decimal)p_oRs["TOTALCREDIT"]).ToString(string.Format("N{0}", nNbDec), culture);
        }
        #endregion
    }
}

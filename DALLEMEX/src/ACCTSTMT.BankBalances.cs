/*
 * Builds paged SQL queries over bank balance data through ADODB and turns the rows into result
 * objects. AccountBankBalancesList sums per-account balances by bank, account currency and origin
 * for a search date and the day before. AccountBankBalancesHisto sums per-account balances by
 * event date for one bank, currency and origin. Both methods use p_bOpeDate to choose between two
 * families of SQL builders, add intraday report tables when p_bUseIntradays is set, number the
 * rows with ROW_NUMBER to cut out one page, and can run a COUNT(*) over the same unpaged query to
 * fill p_iCount. Each call opens its own connection and closes it at the end, or in the catch
 * block before rethrowing.
 */
using System;
using System.Collections.Generic;
using System.Web;
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using UMAPILib;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        /// <summary>
        /// Returns one page of balances grouped per bank, account currency and origin.
        /// filter.searchdateto must be a "yyyy-MM-dd" string, or ParseExact throws. p_iCount is
        /// written only when bGetCount is true; otherwise the caller's value is left as it was.
        /// </summary>
        public List<AccountBankBalance> AccountBankBalancesList(UMAPIUser p_oLoggedUser,
            sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
        {
            var l_objectList = new List<AccountBankBalance>();
            ADODB.Connection oCn = null;
            ADODB.Command oCmd = null;
            ADODB.Recordset l_oRs = null;
            try
            {
                var oCurrency = new Currency();
                // Maps the user's Lang code to one of three numeric codes for the currency list.
                // Any code other than "0C" or "0A" falls back to 1033.
                var l_lstCcy = oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C"
                    ? 1036
                    : p_oLoggedUser.Lang == "0A"
                        ? 1034
                        : 1033);

                // Each non-null filter adds an AND clause to the outer WHERE that follows "LIBBANK
                // IS NOT NULL". Those clauses test the grouped LST columns, so they act on totals
                // per bank, currency and origin, not on single accounts. Single quotes are doubled
                // so a value such as O'Neil stays inside its N'...' literal.
                var l_strFilter = "";
                var l_strDateFrom = "";
                var l_strDateTo = "";
                if (p_oParams.filter.origin != null) l_strFilter += string.Format(" AND LST.ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.bank != null) l_strFilter += string.Format(" AND LST.LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                if (p_oParams.filter.creditindicator != null)
                {
                    // "0" keeps groups whose summed closing balance is negative. Any other
                    // non-null value keeps groups whose sum is zero or more.
                    if (p_oParams.filter.creditindicator == "0")
                        l_strFilter += string.Format(" AND LST.CALC_CLOSINGBALANCEAMOUNT < 0");
                    else
                        l_strFilter += string.Format(" AND LST.CALC_CLOSINGBALANCEAMOUNT >= 0");
                }

                if (p_oParams.filter.accountcurr != null) l_strFilter += string.Format(" AND LST.ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));
                if (p_oParams.filter.description != null) l_strFilter += string.Format(" AND LST.BANKDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));

                // The window covers day D, taken from searchdateto, and day D-1. Both dates are
                // turned into SQL date literals in the dialect chosen by IsOracleConnection.
                var l_oCurDateTime = DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);
                var l_bIsOracle = p_oLoggedUser.IsOracleConnection();
                l_strDateTo = m_CastDateTimeToSQLDate(l_oCurDateTime, l_bIsOracle);
                l_strDateFrom = m_CastDateTimeToSQLDate(l_oCurDateTime.AddDays(-1), l_bIsOracle);

                oCn = new ADODB.Connection();
                oCn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCmd = new ADODB.Command();
                oCmd.ActiveConnection = oCn;
                // The inner source {1} comes from m_GetBalanceSQL when p_bOpeDate is set, and from
                // m_GetBalanceValueSQL otherwise. The account filter is applied inside, before
                // GROUP BY, so NBACCOUNTS counts only matching accounts. The four TYPE_ columns
                // count accounts whose type is 4 or 3 only when p_bOpeDate is set, and are the
                // constant 0 otherwise. The whole expression is wrapped in parentheses and aliased
                // LST so it can be reused as a table by both the paging query and the count query.
                var l_strQuery = string.Format(
                    @"(SELECT LIBBANK, ({0} = LIBBANK) AS BANKDESC, ACCOUNTCURRENCY, ORIGIN, COUNT(*) AS NBACCOUNTS, " +
                    @"" + (p_bOpeDate ? "SUM(CASE WHEN TYPE_CLOSINGBALANCEAMOUNT = 4 THEN 1 ELSE 0 END)" : "0") + " AS TYPE_CLOSINGBALANCEAMOUNT, " +
                    @"" + (p_bOpeDate ? "SUM(CASE WHEN NEXT_TYPE_CLOSINGBALANCEAMOUNT = 4 THEN 1 ELSE 0 END)" : "0") + " AS NEXT_TYPE_CLOSINGBALANCEAMOUNT, " +

                    @"" + (p_bOpeDate ? "SUM(CASE WHEN TYPE_VARIATION = 3 THEN 1 ELSE 0 END)" : "0") + " AS TYPE_VARIATION, " +
                    @"" + (p_bOpeDate ? "SUM(CASE WHEN NEXT_TYPE_VARIATION = 3 THEN 1 ELSE 0 END)" : "0") + " AS NEXT_TYPE_VARIATION, " +
                    "SUM(CALC_CLOSINGBALANCEAMOUNT) AS CALC_CLOSINGBALANCEAMOUNT, SUM(NEXT_CALC_CLOSINGBALANCEAMOUNT) AS NEXT_CALC_CLOSINGBALANCEAMOUNT, " +
                    "SUM(CALC_VARIATION) AS CALC_VARIATION, SUM(NEXT_CALC_VARIATION) AS NEXT_CALC_VARIATION FROM ({1}) T" +
                    (p_oParams.filter.account == null ? "" : string.Format(" WHERE T.LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"))) +
                    " GROUP BY LIBBANK, ACCOUNTCURRENCY, ORIGIN) LST WHERE LIBBANK IS NOT NULL " +
                    @"{2}", m_strBankDesc, p_bOpeDate ? m_GetBalanceSQL(l_strDateFrom, l_strDateTo, true, l_bIsOracle, p_bUseIntradays) : m_GetBalanceValueSQL(l_strDateFrom, l_strDateTo, true, l_bIsOracle, p_bUseIntradays), l_strFilter);

                // Rows are numbered in the order from m_GetBankBalanceSortedOrder and then cut to
                // one page. Page 3 with size 20 gives rows 41 to 60. Pages start at 1: page 0
                // gives the range -19 to 0, which matches no rows.
                oCmd.CommandText = string.Format(
                    @"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", 
                    m_GetBankBalanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_strQuery, 
                    ((p_oParams.currentPage - 1) * p_oParams.pageSize) + 1, p_oParams.currentPage * p_oParams.pageSize);

                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                // The query takes no parameters, so Type.Missing is passed for the parameter
                // array.
                l_oRs = oCmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!l_oRs.EOF)
                {
                    var l_oAccountBankBalance = new AccountBankBalance();
                    // Each row is turned into an AccountBankBalance using the user's culture and
                    // the currency list loaded earlier.
                    m_FillAccountBankBalance(l_oAccountBankBalance, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy);
                    l_objectList.Add(l_oAccountBankBalance);
                    l_oRs.MoveNext();
                }
                l_oRs.Close();

                oCmd = null;

                // The count runs over the unpaged l_strQuery on the same connection. The total
                // therefore reflects every filter but not the page bounds.
                if (p_oParams.bGetCount == true)
                {
                    oCmd = new ADODB.Command();
                    oCmd.ActiveConnection = oCn;
                    oCmd.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_strQuery);
                    l_oParameters = Type.Missing;
                    l_oRs = oCmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                    if (!l_oRs.EOF)
                    {
                        p_iCount = (int) l_oRs.Fields[0].Value;
                    }
                }

                // The success path closes the connection and drops the reference. The catch block
                // then sees a null and does not try to close it again.
                oCn.Close();
                oCn = null;
            }
            catch (System.Exception exc)
            {
                // The connection is closed only if it is still open, then the exception is
                // rethrown. The list built so far is not returned.
                if (oCn != null && oCn.State == (int) ADODB.ObjectStateEnum.adStateOpen)
                    oCn.Close();
                throw exc;
            }
            return l_objectList;
        }

        /// <summary>
        /// Copies one grouped history row into p_oAccountBankBalanceHisto as display strings. The
        /// number of decimals comes from m_GetCurrencynbDec for p_oCurr. For example, 2 decimals
        /// gives the format "N2", and 1234.5 shows as "1,234.50" under an en-US culture. Each
        /// column is unboxed directly, so a DBNull value throws InvalidCastException. typebalance
        /// and typevariation receive the counts produced by the grouping query, not single type
        /// codes.
        /// </summary>
        private static void m_FillAccountBankBalanceHisto(AccountBankBalanceHisto p_oAccountBankBalanceHisto, ADODB.Recordset p_oRs,
            System.Globalization.CultureInfo culture, List<Ccy> l_lstCcy, string p_oCurr)
        {
            p_oAccountBankBalanceHisto.evtdate = ((DateTime) p_oRs["EVTDATE"]).ToString("d", culture);
            var cnDec = m_GetCurrencynbDec(l_lstCcy, p_oCurr);
            p_oAccountBankBalanceHisto.balance = ((decimal)p_oRs["BALANCE"]).ToString(string.Format("N{0}", cnDec), culture);
            p_oAccountBankBalanceHisto.typebalance = (int) p_oRs["TYPE_BALANCE"];
            p_oAccountBankBalanceHisto.variation = ((decimal) p_oRs["VARIATION"]).ToString(string.Format("N{0}", cnDec), culture);
            p_oAccountBankBalanceHisto.typevariation = (int) p_oRs["TYPE_VARIATION"];
            p_oAccountBankBalanceHisto.nbaccounts = (int) p_oRs["NBACCOUNTS"];
        }

        /// <summary>
        /// Returns one page of per-date balance totals for the bank, account currency and origin
        /// given in the filter. A null value among those three becomes an empty string literal in
        /// the SQL.
        /// </summary>
        public List<AccountBankBalanceHisto> AccountBankBalancesHisto(UMAPIUser p_oLoggedUser,
            sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
        {
            var l_objectList = new List<AccountBankBalanceHisto>();
            ADODB.Connection oCn = null;
            ADODB.Command oCmd = null;
            ADODB.Recordset l_oRs = null;
            try
            {
                var oCurrency = new Currency();
                var l_lstCcy = oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C"
                    ? 1036
                    : p_oLoggedUser.Lang == "0A"
                        ? 1034
                        : 1033);

                oCn = new ADODB.Connection();
                // This method opens the connection through m_OpenConnection, while the list method
                // calls Open directly.
                m_OpenConnection(oCn, p_oLoggedUser);
                oCmd = new ADODB.Command();
                oCmd.ActiveConnection = oCn;

                var l_bIsOracle = p_oLoggedUser.IsOracleConnection();
                var l_strValueDateTime = m_CastTimeStampFieldToSQLDate("VALUEDATETIME", l_bIsOracle);
                var l_strBookingDateTime = m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", l_bIsOracle);
                // T10 lists the accounts that match the bank, currency and origin. T11 lists the
                // dates on which those accounts have entries. The two are joined with no join
                // condition, so the result pairs every account with every date before it goes to
                // the history SQL builder. With intradays, UNION adds report tables; UNION removes
                // duplicates, so GROUP BY and DISTINCT appear only in the version without
                // intradays. The value-date branch takes accounts from DTSPAYCPTE plus
                // DTSPAYCPTE_CURRENCY, looking up CODEAGENCE by COMPTE. It keeps only accounts
                // with a non-null DATE_SVALEUR and entries whose value date is later than it.
                string l_strFromTable = p_bOpeDate ? string.Format(
                    "(SELECT T10.LOCALACCOUNTID, T10.ACCOUNTCURRENCY, T10.VPNAME, "+ m_CastTimeStampFieldToSQLDate("T11.BOOKINGDATETIME", l_bIsOracle) +" AS BOOKINGDATETIME " +
                        @"FROM (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME FROM DTSACCTSTMT_STATEMENT S, DTSPAYCPTE C, DTSPAYAGENCE A WHERE LOCALACCOUNTID = C.COMPTE AND C.CODEAGENCE = A.CODEAGENCE " +
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND S.VPNAME = N'{2}' " + (p_bUseIntradays ? "" : "GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME") +
                        @"" + (p_bUseIntradays ? " UNION SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, R.VPNAME FROM DTSACCTRPT_REPORT R, DTSPAYCPTE C, DTSPAYAGENCE A WHERE LOCALACCOUNTID = C.COMPTE AND C.CODEAGENCE = A.CODEAGENCE " +
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND R.VPNAME = N'{2}'" : " ") + ") T10, " +
                        @"(SELECT " + (p_bUseIntradays ? "" : "DISTINCT ") + l_strBookingDateTime + " AS BOOKINGDATETIME FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S, DTSPAYCPTE C, DTSPAYAGENCE A " +
                        @"WHERE S.IDSTMT = E.IDSTMT AND LOCALACCOUNTID = C.COMPTE AND C.CODEAGENCE = A.CODEAGENCE AND E.BOOKINGDATETIME IS NOT NULL AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND S.VPNAME = N'{2}' " +
                        @"" + (p_bUseIntradays ? " UNION SELECT " + l_strBookingDateTime + " AS BOOKINGDATETIME FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R, DTSPAYCPTE C, DTSPAYAGENCE A WHERE R.IDRPT = E.IDRPT " +
                        @"AND LOCALACCOUNTID = C.COMPTE AND C.CODEAGENCE = A.CODEAGENCE AND E.BOOKINGDATETIME IS NOT NULL AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND R.VPNAME = N'{2}' " : " ") + ") T11) T1 " 
                    , (p_oParams.filter.bank ?? "").Replace("'", "''"), (p_oParams.filter.accountcurr ?? "").Replace("'", "''"), (p_oParams.filter.origin ?? "").Replace("'", "''"))
                    :
                    string.Format("(SELECT T10.LOCALACCOUNTID, T10.ACCOUNTCURRENCY, T10.VPNAME, "+ m_CastTimeStampFieldToSQLDate("T11.VALUEDATETIME", l_bIsOracle) +" AS VALUEDATETIME " +
                        @" FROM (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME FROM DTSACCTSTMT_STATEMENT S, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, CODEAGENCE FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, (SELECT CODEAGENCE FROM DTSPAYCPTE WHERE DTSPAYCPTE.COMPTE = DTSPAYCPTE_CURRENCY.COMPTE) AS CODEAGENCE FROM DTSPAYCPTE_CURRENCY) C, DTSPAYAGENCE A WHERE S.LOCALACCOUNTID = C.COMPTE AND S.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.CODEAGENCE = A.CODEAGENCE " +
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND S.VPNAME = N'{2}' " + (p_bUseIntradays ? "" : "GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME") +
                        @"" + (p_bUseIntradays ? " UNION SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, R.VPNAME FROM DTSACCTRPT_REPORT R, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, CODEAGENCE FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, (SELECT CODEAGENCE FROM DTSPAYCPTE WHERE DTSPAYCPTE.COMPTE = DTSPAYCPTE_CURRENCY.COMPTE) AS CODEAGENCE FROM DTSPAYCPTE_CURRENCY) C, DTSPAYAGENCE A WHERE R.LOCALACCOUNTID = C.COMPTE AND R.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.CODEAGENCE = A.CODEAGENCE " +
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND R.VPNAME = N'{2}' " : " ") + ") T10, " +
                        @"(SELECT " + (p_bUseIntradays ? "" : "DISTINCT ") + l_strValueDateTime + " AS VALUEDATETIME FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, CODEAGENCE FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, (SELECT CODEAGENCE FROM DTSPAYCPTE WHERE DTSPAYCPTE.COMPTE = DTSPAYCPTE_CURRENCY.COMPTE) AS CODEAGENCE FROM DTSPAYCPTE_CURRENCY) C, DTSPAYAGENCE A " +
                        @"WHERE S.IDSTMT = E.IDSTMT AND S.LOCALACCOUNTID = C.COMPTE AND S.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.CODEAGENCE = A.CODEAGENCE AND E.VALUEDATETIME IS NOT NULL AND "+ m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", l_bIsOracle) +" > C.DATE_SVALEUR " + 
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND S.VPNAME = N'{2}' " +
                        @"" + (p_bUseIntradays ? " UNION SELECT " + l_strValueDateTime + " AS VALUEDATETIME FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, CODEAGENCE FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, (SELECT CODEAGENCE FROM DTSPAYCPTE WHERE DTSPAYCPTE.COMPTE = DTSPAYCPTE_CURRENCY.COMPTE) AS CODEAGENCE FROM DTSPAYCPTE_CURRENCY) C, DTSPAYAGENCE A " +
                        @"WHERE R.IDRPT = E.IDRPT AND R.LOCALACCOUNTID = C.COMPTE AND R.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.CODEAGENCE = A.CODEAGENCE AND E.VALUEDATETIME IS NOT NULL AND "+ m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", l_bIsOracle) +" > C.DATE_SVALEUR " +
                        @"AND LIBBANK = N'{0}' AND ACCOUNTCURRENCY = N'{1}' AND R.VPNAME = N'{2}' " : " ") + ") T11) T1 " 
                    , (p_oParams.filter.bank ?? "").Replace("'", "''"), (p_oParams.filter.accountcurr ?? "").Replace("'", "''"), (p_oParams.filter.origin ?? "").Replace("'", "''"));
                // Rows with a null LOCALACCOUNTID are dropped. The date filters keep EVTDATE from
                // searchdatefrom up to, but not including, searchdateto. The literals come from
                // UMAPILib.Schema.SQLDate for the user's workgroup.
                string l_strQuery = string.Format("SELECT * FROM ({0}) T WHERE LOCALACCOUNTID IS NOT NULL", p_bOpeDate ? m_GetBalanceHistoSQL(l_strFromTable, p_bUseIntradays, l_bIsOracle) : m_GetBalanceValueHistoSQL(l_strFromTable, p_bUseIntradays, l_bIsOracle));

                if(p_oParams.filter.searchdatefrom != null) l_strQuery += string.Format(" AND EVTDATE >= {0}", UMAPILib.Schema.SQLDate(
                    DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if(p_oParams.filter.searchdateto != null) l_strQuery += string.Format(" AND EVTDATE < {0}", UMAPILib.Schema.SQLDate(
                    DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                // Balance bounds are parsed and written back with the invariant culture, so the
                // SQL always uses "." as the decimal point, for example 1500.75. Text that is not
                // a number throws FormatException. The bounds act on each account's row before the
                // sums are taken.
                if(p_oParams.filter.searchclosbalfrom != null) l_strQuery += string.Format(" AND BALANCE >= {0}",
                    Convert.ToDecimal(p_oParams.filter.searchclosbalfrom, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture));
                if(p_oParams.filter.searchclosbalto != null) l_strQuery += string.Format(" AND BALANCE <= {0}",
                    Convert.ToDecimal(p_oParams.filter.searchclosbalto, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture));
                // Groups the filtered rows by EVTDATE. For each date it counts accounts of balance
                // type 4 and of variation type 3, sums balances and variations, and counts the
                // non-null account ids.
                string l_strTableCas = string.Format("(SELECT EVTDATE, SUM(CASE WHEN TYPE_BALANCE = 4 THEN 1 ELSE 0 END) AS TYPE_BALANCE, "+
                    "SUM(CASE WHEN TYPE_VARIATION = 3 THEN 1 ELSE 0 END) AS TYPE_VARIATION, SUM(BALANCE) AS BALANCE, SUM(VARIATION) AS VARIATION, COUNT(LOCALACCOUNTID) AS NBACCOUNTS " + 
                    "FROM ({0}) T GROUP BY EVTDATE) T", l_strQuery);
                // Dates are numbered newest first, and the same page formula as in the list method
                // applies: page p of size n covers rows (p-1)*n+1 to p*n.
                var strReq = string.Format(
                    @"SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY EVTDATE DESC) SQLROWNUM, T.* FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}", 
                    l_strTableCas, (p_oParams.currentPage - 1)*p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                oCmd.CommandText = strReq;
                object l_oRecordsAffected;
                object l_oParameters = Type.Missing;
                l_oRs = oCmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                while (!l_oRs.EOF)
                {
                    var l_oAccountBankBalanceHisto = new AccountBankBalanceHisto();
                    // filter.accountcurr sets the decimals for every row, because the query is
                    // limited to that one currency.
                    m_FillAccountBankBalanceHisto(l_oAccountBankBalanceHisto, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy, p_oParams.filter.accountcurr);
                    l_objectList.Add(l_oAccountBankBalanceHisto);
                    l_oRs.MoveNext();
                }
                l_oRs.Close();

                oCmd = null;

                // The count runs over the grouped table, so p_iCount is the number of distinct
                // dates, not the number of accounts.
                if (p_oParams.bGetCount == true)
                {
                    oCmd = new ADODB.Command();
                    oCmd.ActiveConnection = oCn;
                    oCmd.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_strTableCas);
                    l_oParameters = Type.Missing;
                    l_oRs = oCmd.Execute(out l_oRecordsAffected, ref l_oParameters, -1);
                    if (!l_oRs.EOF)
                    {
                        p_iCount = (int) l_oRs.Fields[0].Value;
                    }
                }

                oCn.Close();
                oCn = null;
            }
            catch (System.Exception exc)
            {
                // Closes the connection only if it is still open, then rethrows. The caller gets
                // the exception instead of a partial list.
                if (oCn != null && oCn.State == (int) ADODB.ObjectStateEnum.adStateOpen)
                    oCn.Close();
                throw exc;
            }

            return l_objectList;
        }
    }
}

/*
 * Builds and runs a paged, sortable SQL query that yields balance rows per account, currency and
 * origin, and turns each row into an AccountBalance. AccountBalancesList assembles filters and
 * search dates, wraps m_GetBalanceSQL or m_GetBalanceValueSQL in a ROW_NUMBER page ordered by
 * m_GetBalanceSortedOrder, reads it through ADODB, and can run a COUNT over the same FROM text.
 * m_GetBalanceSQL reads m_strCpteDesc and four rights fields, so these must be set before it is
 * called.
 */
using System;

namespace DALLEMEX
{
	public partial class ACCTSTMT
	{
        /// <summary>
        /// Turns a client sort column and direction into the ORDER BY term of the ROW_NUMBER
        /// window. Known names map to computed columns; any other name is used as is only if it
        /// holds letters, digits, '_' and '.' alone, otherwise the sort falls back to the account
        /// id. Examples: ("closingamount", " desc ") gives "CALC_CLOSINGBALANCEAMOUNT DESC";
        /// ("IDSTMT", null) gives "IDSTMT ASC"; ("a;b", "DESC") gives "LOCALACCOUNTID DESC". A null
        /// column throws at ToUpper.
        /// </summary>
        private static string m_GetBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // Only "DESC", trimmed and case-insensitive, gives descending; null or any other text
            // becomes ASC, so just two keywords reach the SQL.
            p_sSortedOrder = p_sSortedOrder != null && p_sSortedOrder.Trim().Equals("DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";

            switch (p_sSortedColumn.ToUpper())
            {
                case "ACCOUNT":
                    return string.Format("LOCALACCOUNTID {0}", p_sSortedOrder);
                case "DESCRIPTION":
                    return string.Format("ACCOUNTDESC {0}", p_sSortedOrder);
                case "BANK":
                    return string.Format("LIBBANK {0}", p_sSortedOrder);
                case "ENTITY":
                    return string.Format("ENTITY {0}", p_sSortedOrder);
                case "CLOSINGAMOUNT":
                    return string.Format("CALC_CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
                case "NEXTCLOSINGAMOUNT":
                    return string.Format("NEXT_CALC_CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
                default:
                    // One disallowed character anywhere in an unlisted name sends the whole sort
                    // to LOCALACCOUNTID.
                    foreach (char ch in p_sSortedColumn)
                        if (!char.IsLetterOrDigit(ch) && ch != '_' && ch != '.')
                            return string.Format("LOCALACCOUNTID {0}", p_sSortedOrder);
                    return string.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
            }
        }

		/// <summary>
		/// Fills the placeholders: {0} m_strCpteDesc, placed before "= STMT.LOCALACCOUNTID" to give
		/// ACCOUNTDESC (an empty literal when bForBank); {1} to {4} the rights fragments, each
		/// appended right after a column so each must be a complete predicate tail; {5} day J and
		/// {6} day J+1 as ready SQL date literals. Because the text passes through string.Format,
		/// any literal brace added to the SQL must be doubled.
		/// </summary>
		public string m_GetBalanceSQL(string p_dayJ, string p_dayJPlus1, bool bForBank, bool p_bOracle, bool b_pUseIntradays)
		{
			// STMT is the statement, per account id, currency and origin, with the latest closing
			// date strictly before J+1, its amounts signed (negated when the credit indicator is
			// 0). LAST_STMT is the latest statement overall; it and DTSPAYCPTE and DTSPAYAGENCE
			// are inner-joined, so an account missing from them yields no row.
			string strCLOSINGBALANCEDATETIMEDate = m_CastTimeStampFieldToSQLDate("STMT.CLOSINGBALANCEDATETIME", p_bOracle);
			// NEXT_STMT is the earliest statement closing on or after J+1; when none exists its
			// dates are NULL, every comparison on them is unknown, each CASE falls to its last
			// branch (type 4), and the NEXT* amount and date columns are NULL.
			string strNXTOPENINGBALANCEDATETIMEDate = m_CastTimeStampFieldToSQLDate("NEXT_STMT.OPENINGBALANCEDATETIME", p_bOracle);
			// The NEXT_CALC columns repeat the four cases at J+1: 1 next statement closes on J+1,
			// take its signed closing; 2 it opens before J+1, add other-day, J+1 and (only if STMT
			// did not close on J) day J movement to its opening; 3 it opens on J+1, take its
			// opening; 4 STMT closing plus intraday J and J+1 net when enabled.
			string strNXTCLOSINGBALANCEDATETIMEDate = m_CastTimeStampFieldToSQLDate("NEXT_STMT.CLOSINGBALANCEDATETIME", p_bOracle);
			// Entries are summed per account, currency, origin and booking date; an entry is
			// credit when CREDITINDICATOR, inverted if the reversal column is 1, equals 1, so
			// credit 1 with reversal 1 counts as debit. Statement entries with the fixed marker
			// REFERENCE are left out; INTRADAY_ENTRIES reads report entries booked after the STMT
			// closing date up to J+1, with no such exclusion.
			string strBOOKINGDATETIMEDate  = m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle);

			// CALC_CLOSINGBALANCEAMOUNT and its type check in order: 1 STMT closes on J, take its
			// closing; 2 next statement opens before J, take its signed opening plus other-day net
			// plus day J credits minus debits; 3 it opens on J, take its opening; 4 STMT closing,
			// plus intraday net when enabled. Example, case 2: opening 80 with credit flag 1,
			// TOTAL_OTHER 5, credits 30, debits 10 gives 105. NULL totals count as 0 in these
			// sums.
			return string.Format("SELECT STMT.IDSTMT, STMT.LOCALACCOUNTID, STMT.ACCOUNTCURRENCY, " + (bForBank ? "N''" : "({0} = STMT.LOCALACCOUNTID) ") + "AS ACCOUNTDESC, STMT.VPNAME AS ORIGIN, DTSPAYCPTE.VPNAME AS ENTITY, LIBBANK, STMT.OPENINGBALANCEAMOUNT, STMT.CLOSINGBALANCEAMOUNT, " + strCLOSINGBALANCEDATETIMEDate + " AS CLOSINGBALANCEDATETIME, TOTALDEBIT_J, TOTALCREDIT_J, NBDEBIT_J, NBCREDIT_J, (CASE WHEN " + strCLOSINGBALANCEDATETIMEDate + " = {5} THEN STMT.CLOSINGBALANCEAMOUNT ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " < {5} THEN NEXT_STMT.OPENINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + CASE WHEN TOTAL_OTHER IS NULL THEN 0 ELSE TOTAL_OTHER END + CASE WHEN TOTALCREDIT_J IS NULL THEN 0 ELSE TOTALCREDIT_J END - CASE WHEN TOTALDEBIT_J IS NULL THEN 0 ELSE TOTALDEBIT_J END ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " = {5} THEN NEXT_STMT.OPENINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END ELSE STMT.CLOSINGBALANCEAMOUNT" + (b_pUseIntradays ? " + CASE WHEN INTRA_TOTAL_OTHER IS NULL THEN 0 ELSE INTRA_TOTAL_OTHER END + CASE WHEN INTRA_TOTALCREDIT_J IS NULL THEN 0 ELSE INTRA_TOTALCREDIT_J END - CASE WHEN INTRA_TOTALDEBIT_J IS NULL THEN 0 ELSE INTRA_TOTALDEBIT_J END " : " ") + "END END END) AS CALC_CLOSINGBALANCEAMOUNT, (CASE WHEN " + strCLOSINGBALANCEDATETIMEDate + " = {5} THEN 1 ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " < {5} THEN 2 ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " = {5} THEN 3 ELSE 4 END END END) AS TYPE_CLOSINGBALANCEAMOUNT, (CASE WHEN " + strNXTCLOSINGBALANCEDATETIMEDate + " = {6} THEN NEXT_STMT.CLOSINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " < {6} THEN NEXT_STMT.OPENINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + CASE WHEN TOTAL_OTHER IS NULL THEN 0 ELSE TOTAL_OTHER END + CASE WHEN " + strCLOSINGBALANCEDATETIMEDate + " <> {5} THEN CASE WHEN TOTALCREDIT_J IS NULL THEN 0 ELSE TOTALCREDIT_J END - CASE WHEN TOTALDEBIT_J IS NULL THEN 0 ELSE TOTALDEBIT_J END ELSE 0 END + CASE WHEN TOTALCREDIT_JPLUS1 IS NULL THEN 0 ELSE TOTALCREDIT_JPLUS1 END - CASE WHEN TOTALDEBIT_JPLUS1 IS NULL THEN 0 ELSE TOTALDEBIT_JPLUS1 END ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " = {6} THEN NEXT_STMT.OPENINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END  ELSE STMT.CLOSINGBALANCEAMOUNT" + (b_pUseIntradays ? " + CASE WHEN INTRA_TOTAL_OTHER IS NULL THEN 0 ELSE INTRA_TOTAL_OTHER END + CASE WHEN INTRA_TOTALCREDIT_J IS NULL THEN 0 ELSE INTRA_TOTALCREDIT_J END - CASE WHEN INTRA_TOTALDEBIT_J IS NULL THEN 0 ELSE INTRA_TOTALDEBIT_J END + CASE WHEN INTRA_TOTALCREDIT_JPLUS1 IS NULL THEN 0 ELSE INTRA_TOTALCREDIT_JPLUS1 END - CASE WHEN INTRA_TOTALDEBIT_JPLUS1 IS NULL THEN 0 ELSE INTRA_TOTALDEBIT_JPLUS1 END " : " ") + "END END END) AS NEXT_CALC_CLOSINGBALANCEAMOUNT, (CASE WHEN " + strNXTCLOSINGBALANCEDATETIMEDate + " = {6} THEN 1 ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " < {6} THEN 2 ELSE CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " = {6} THEN 3 ELSE 4 END END END) AS NEXT_TYPE_CLOSINGBALANCEAMOUNT, (CASE WHEN " + strCLOSINGBALANCEDATETIMEDate + " = {5} OR " + strNXTOPENINGBALANCEDATETIMEDate + " < {5} THEN TOTALCREDIT_J - TOTALDEBIT_J ELSE " + (b_pUseIntradays ? "INTRA_TOTALCREDIT_J - INTRA_TOTALDEBIT_J" : "0") + " END ) AS CALC_VARIATION, (CASE WHEN " + strCLOSINGBALANCEDATETIMEDate + " = {5} OR " + strNXTOPENINGBALANCEDATETIMEDate + " < {5} THEN 2 ELSE 3 END) AS TYPE_VARIATION, (CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " <= {6} THEN TOTALCREDIT_JPLUS1 - TOTALDEBIT_JPLUS1 ELSE " + (b_pUseIntradays ? "INTRA_TOTALCREDIT_JPLUS1 - INTRA_TOTALDEBIT_JPLUS1" : "0") + " END ) AS NEXT_CALC_VARIATION, (CASE WHEN " + strNXTOPENINGBALANCEDATETIMEDate + " <= {6} THEN 2 ELSE 3 END) AS NEXT_TYPE_VARIATION, NEXT_ENTRIES.*, INTRADAY_ENTRIES.* , CASE WHEN NEXT_STMT.IDSTMT IS NULL THEN NULL ELSE " + strNXTOPENINGBALANCEDATETIMEDate + " END AS NEXTOPENINGBALANCEDATETIME, CASE WHEN NEXT_STMT.IDSTMT IS NULL THEN NULL ELSE " + strNXTCLOSINGBALANCEDATETIMEDate + " END AS NEXTCLOSINGBALANCEDATETIME, CASE WHEN NEXT_STMT.IDSTMT IS NULL THEN NULL ELSE NEXT_STMT.OPENINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END END AS NEXTOPENINGBALANCEAMOUNT, CASE WHEN NEXT_STMT.IDSTMT IS NULL THEN NULL ELSE NEXT_STMT.CLOSINGBALANCEAMOUNT * CASE WHEN NEXT_STMT.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END END AS NEXTCLOSINGBALANCEAMOUNT, " + m_CastTimeStampFieldToSQLDate("LAST_STMT.CLOSINGBALANCEDATETIME", p_bOracle) + " AS LASTCLOSINGBALANCEDATETIME, (LAST_STMT.CLOSINGBALANCEAMOUNT * CASE WHEN LAST_STMT.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END) AS LASTCLOSINGBALANCEAMOUNT FROM (SELECT IDSTMT, LOCALACCOUNTID, OPENINGBALANCEAMOUNT * CASE WHEN OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END as OPENINGBALANCEAMOUNT, CLOSINGBALANCEAMOUNT * CASE WHEN CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END as CLOSINGBALANCEAMOUNT, ACCOUNTCURRENCY, " + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + " AS CLOSINGBALANCEDATETIME, VPNAME, CLOSINGBALANCECREDITINDICATOR FROM DTSACCTSTMT_STATEMENT) STMT LEFT OUTER JOIN DTSACCTSTMT_STATEMENT NEXT_STMT ON NEXT_STMT.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND NEXT_STMT.ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND NEXT_STMT.VPNAME = STMT.VPNAME AND " + strNXTCLOSINGBALANCEDATETIMEDate + " = (SELECT MIN(" + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + ") FROM DTSACCTSTMT_STATEMENT WHERE LOCALACCOUNTID = NEXT_STMT.LOCALACCOUNTID AND ACCOUNTCURRENCY = NEXT_STMT.ACCOUNTCURRENCY AND VPNAME = NEXT_STMT.VPNAME AND " + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + " >= {6}) LEFT OUTER JOIN (SELECT IDSTMT AS NEXT_IDSTMT, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " <> {5} AND " + strBOOKINGDATETIMEDate + " <> {6} THEN TOTALCREDIT - TOTALDEBIT ELSE 0 END) AS TOTAL_OTHER, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN TOTALDEBIT ELSE 0 END) AS TOTALDEBIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN TOTALCREDIT ELSE 0 END) AS TOTALCREDIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN NBDEBIT ELSE 0 END) AS NBDEBIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN NBCREDIT ELSE 0 END) AS NBCREDIT_JPLUS1 FROM (SELECT IDSTMT, NTRIES2.* FROM DTSACCTSTMT_STATEMENT STMT LEFT OUTER JOIN (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + strBOOKINGDATETIMEDate + " AS BOOKINGDATETIME, SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALDEBIT, SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALCREDIT, COUNT(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE NULL END) AS NBDEBIT, COUNT(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE NULL END) AS NBCREDIT FROM DTSACCTSTMT_ENTRY, DTSACCTSTMT_STATEMENT WHERE DTSACCTSTMT_STATEMENT.IDSTMT = DTSACCTSTMT_ENTRY.IDSTMT GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + strBOOKINGDATETIMEDate + ") NTRIES2 on NTRIES2.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND NTRIES2.ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND NTRIES2.VPNAME = STMT.VPNAME AND " + m_CastTimeStampFieldToSQLDate("NTRIES2.BOOKINGDATETIME", p_bOracle) + " >= (SELECT MIN(" + strBOOKINGDATETIMEDate + ") FROM (SELECT " + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + " AS BOOKINGDATETIME FROM DTSACCTSTMT_STATEMENT WHERE IDSTMT = STMT.IDSTMT UNION ALL SELECT " + strBOOKINGDATETIMEDate + " AS BOOKINGDATETIME FROM DTSACCTSTMT_ENTRY WHERE IDSTMT = STMT.IDSTMT) T1) AND " + m_CastTimeStampFieldToSQLDate("NTRIES2.BOOKINGDATETIME", p_bOracle) + " <= {6}) NTRIES1 GROUP BY IDSTMT) NEXT_ENTRIES ON NEXT_ENTRIES.NEXT_IDSTMT = NEXT_STMT.IDSTMT " + 
				" LEFT OUTER JOIN (SELECT IDSTMT AS INTRA_IDSTMT, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " <> {5} AND " + strBOOKINGDATETIMEDate + " <> {6} THEN TOTALCREDIT - TOTALDEBIT ELSE 0 END) AS INTRA_TOTAL_OTHER, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {5} THEN TOTALDEBIT ELSE 0 END) AS INTRA_TOTALDEBIT_J, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN TOTALDEBIT ELSE 0 END) AS INTRA_TOTALDEBIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {5} THEN TOTALCREDIT ELSE 0 END) AS INTRA_TOTALCREDIT_J, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN TOTALCREDIT ELSE 0 END) AS INTRA_TOTALCREDIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {5} THEN NBDEBIT ELSE 0 END) AS INTRA_NBDEBIT_J, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN NBDEBIT ELSE 0 END) AS INTRA_NBDEBIT_JPLUS1, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {5} THEN NBCREDIT ELSE 0 END) AS INTRA_NBCREDIT_J, SUM(CASE WHEN " + strBOOKINGDATETIMEDate + " = {6} THEN NBCREDIT ELSE 0 END) AS INTRA_NBCREDIT_JPLUS1  FROM (SELECT IDSTMT, NTRIES2.* FROM DTSACCTSTMT_STATEMENT STMT LEFT OUTER JOIN (select LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + strBOOKINGDATETIMEDate + " AS BOOKINGDATETIME, SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN AMOUNT ELSE 0 END) AS TOTALDEBIT, SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN AMOUNT ELSE 0 END) AS TOTALCREDIT, COUNT(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN 1 ELSE NULL END) AS NBDEBIT, COUNT(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN 1 ELSE NULL END) AS NBCREDIT FROM DTSACCTRPT_ENTRY, DTSACCTRPT_REPORT WHERE DTSACCTRPT_REPORT.IDRPT = DTSACCTRPT_ENTRY.IDRPT GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + strBOOKINGDATETIMEDate + ") NTRIES2 on NTRIES2.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND NTRIES2.ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND NTRIES2.VPNAME = STMT.VPNAME AND " + m_CastTimeStampFieldToSQLDate("NTRIES2.BOOKINGDATETIME", p_bOracle) + " > " + strCLOSINGBALANCEDATETIMEDate + " AND " + m_CastTimeStampFieldToSQLDate("NTRIES2.BOOKINGDATETIME", p_bOracle) + " <= {6} ) NTRIES1 GROUP BY IDSTMT) INTRADAY_ENTRIES ON INTRADAY_ENTRIES.INTRA_IDSTMT = STMT.IDSTMT " +
				" LEFT OUTER JOIN (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALDEBIT_J, SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALCREDIT_J, COUNT(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE NULL END) AS NBDEBIT_J, COUNT(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE NULL END) AS NBCREDIT_J FROM DTSACCTSTMT_ENTRY, DTSACCTSTMT_STATEMENT WHERE DTSACCTSTMT_STATEMENT.IDSTMT = DTSACCTSTMT_ENTRY.IDSTMT AND " + strBOOKINGDATETIMEDate + " = {5} GROUP BY DTSACCTSTMT_STATEMENT.LOCALACCOUNTID, DTSACCTSTMT_STATEMENT.ACCOUNTCURRENCY, DTSACCTSTMT_STATEMENT.VPNAME) ENTRIES_J ON ENTRIES_J.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND ENTRIES_J.ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND ENTRIES_J.VPNAME = STMT.VPNAME, DTSACCTSTMT_STATEMENT LAST_STMT, DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = STMT.LOCALACCOUNTID AND STMT.VPNAME {1} AND DTSPAYCPTE.VPNAME {2} AND DTSPAYAGENCE.LIBBANK {3} AND DTSPAYCPTE.COMPTE {4} AND LAST_STMT.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND LAST_STMT.ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND LAST_STMT.VPNAME = STMT.VPNAME AND " + m_CastTimeStampFieldToSQLDate("LAST_STMT.CLOSINGBALANCEDATETIME", p_bOracle) + " = (SELECT MAX(" + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + ") FROM DTSACCTSTMT_STATEMENT WHERE LOCALACCOUNTID = LAST_STMT.LOCALACCOUNTID AND ACCOUNTCURRENCY = LAST_STMT.ACCOUNTCURRENCY AND VPNAME = LAST_STMT.VPNAME) AND " + strCLOSINGBALANCEDATETIMEDate + " = (SELECT MAX(" + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + ") FROM DTSACCTSTMT_STATEMENT WHERE LOCALACCOUNTID = STMT.LOCALACCOUNTID AND ACCOUNTCURRENCY = STMT.ACCOUNTCURRENCY AND VPNAME = STMT.VPNAME AND " + m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle) + " < {6})", m_strCpteDesc, m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights, p_dayJ, p_dayJPlus1);
		}

        /// <summary>
        /// Returns one page of balances; only when p_oParams.bGetCount is set and the count returns
        /// a row is p_iCount overwritten. p_bOpeDate selects m_GetBalanceSQL, otherwise
        /// m_GetBalanceValueSQL, with identical arguments.
        /// </summary>
        public System.Collections.Generic.List<AccountBalance> AccountBalancesList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
        {
            System.Collections.Generic.List<AccountBalance> oAccountBalanceList = new System.Collections.Generic.List<AccountBalance>();
			ADODB.Connection conn = new ADODB.Connection();
			ADODB.Command cmd = new ADODB.Command();
			ADODB.Recordset rs = new ADODB.Recordset();

			try{
				DTSCOMMONPAY.SERVEROBRLib.Currency oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // The currency list is loaded once, with a locale number from the user's language
                // code ("0C" 1036, "0A" 1034, else 1033), and reused for every row.
                System.Collections.Generic.List<DTSCOMMONPAY.SERVEROBRLib.Ccy> oCcyList = oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

				bool isOrcl = p_oLoggedUser.IsOracleConnection();
				string sFilter = "";
				string strToday = "";
				string strYesterday = "";

				// Each non-null filter adds an AND clause with single quotes doubled; the clauses
				// name output aliases such as ORIGIN, ENTITY and ACCOUNTDESC, so they only work on
				// the wrapped alias T.
				if (p_oParams.filter.origin != null)
					sFilter += String.Format(" AND ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));

				if (p_oParams.filter.entity != null)
					sFilter += String.Format(" AND ENTITY = N'{0}'", p_oParams.filter.entity.Replace("'", "''"));
				
				if (p_oParams.filter.bank != null)
					sFilter += String.Format(" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));

				// A group keeps accounts reached by any of three UNION ALL routes under GRPTYPE 0:
				// subtype 0 matches entity names, 1 bank labels, 2 account ids.
				if (p_oParams.filter.group != null)
					sFilter += String.Format(" AND LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = N'{0}') UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = N'{0}') UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = N'{0}'))", p_oParams.filter.group.Replace("'", "''"));
				
				// Without bMatchExactAccount the text matches anywhere; '%' or '_' inside it still
				// act as LIKE wildcards.
				if (p_oParams.filter.account != null)
                    sFilter += string.Format(p_oParams.filter.bMatchExactAccount ? " AND LOCALACCOUNTID = N'{0}'" : " AND LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"));
					
				if (p_oParams.filter.accountcurr != null)
					sFilter += String.Format(" AND ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));
				
				if (p_oParams.filter.description != null)
					sFilter += String.Format(" AND ACCOUNTDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));
				
				// Without searchdateto the date is yesterday by the local clock; otherwise it must
				// be exactly yyyy-MM-dd or ParseExact throws FormatException, which the catch
				// rethrows.
				DateTime dDate = p_oParams.filter.searchdateto == null ? DateTime.Now.AddDays(-1) : DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture);

				strToday = m_CastDateTimeToSQLDate(dDate, isOrcl);
				// The search date becomes day J+1 and the day before it day J, so CALC_* columns
				// describe the day before the search date and NEXT_CALC_* the search date itself.
				strYesterday = m_CastDateTimeToSQLDate(dDate.AddDays(-1), isOrcl);

				// Tests the day J balance: "0" keeps negative balances, any other value keeps zero
				// or positive ones.
				if (p_oParams.filter.creditindicator != null)
					sFilter += String.Format(" AND CALC_CLOSINGBALANCEAMOUNT {0} 0", p_oParams.filter.creditindicator == "0" ? "<" : ">=");
				
				conn.Open(p_oLoggedUser.ActiveConnection,"","",-1);

				cmd.ActiveConnection = conn;

                // sFrom is reused below for the count, so the page and the total use the same
                // filters.
                string sFrom = string.Format("({0}) T WHERE LOCALACCOUNTID IS NOT NULL {1}", p_bOpeDate ? m_GetBalanceSQL(strYesterday, strToday, false, isOrcl, p_bUseIntradays) : m_GetBalanceValueSQL(strYesterday, strToday, false, isOrcl, p_bUseIntradays), sFilter);

				// Rows are numbered over the whole filtered result and cut by range, with
				// currentPage 1-based: page 3 of size 20 keeps rows 41 to 60.
				cmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",  m_GetBalanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), sFrom, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);
                
                object objAffecte;
				
				rs = cmd.Execute(out objAffecte,Type.Missing, (int) ADODB.CommandTypeEnum.adCmdUnspecified);

				while(rs.EOF==false){
					AccountBalance oAccountBalance = new AccountBalance();

					// The search date is passed as the date argument.
					m_FillAccountBalance(oAccountBalance, rs, p_oLoggedUser.GetUserLanguageCulture(), oCcyList, dDate, p_bOpeDate);
					oAccountBalanceList.Add(oAccountBalance);

					rs.MoveNext();
				}

				rs.Close();
				cmd = null;

				// The count runs on the same still-open connection, over sFrom without paging.
				if(p_oParams.bGetCount) {
					ADODB.Command cmd2 = new ADODB.Command();

					cmd2.ActiveConnection = conn;

					cmd2.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sFrom);
                    
                    rs = cmd2.Execute(out objAffecte, Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                    if (rs.EOF == false)
						p_iCount = (int)rs.Fields[0].Value;
				}

				conn.Close();
				conn = null;
			}
			catch(System.Exception ex){
				// The connection is closed only if still open, then the exception propagates to
				// the caller.
				if (conn != null && conn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
					conn.Close();
				throw ex;
			}

			return oAccountBalanceList;
		}
	}
}

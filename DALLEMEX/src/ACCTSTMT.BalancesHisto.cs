/*
 * Computes a day-by-day balance history for one origin, account and currency from stored
 * statements and their entries, and posts manual balance corrections. AccountBalancesHisto builds
 * a derived table of the account's event dates. It hands that table to m_GetBalanceHistoSQL for
 * booking dates or to m_GetBalanceValueHistoSQL for value dates. It then wraps the result with
 * filters, ROW_NUMBER paging and an optional COUNT(*), and maps each row with
 * m_FillAccountBalanceHisto. AccountBalancesCorrect inserts a correction entry into the account's
 * latest statement. For booking-date corrections it also shifts that statement's closing balance
 * and the account's current balance, all inside one transaction.
 */
using System;
using System.Web;
using ADODB;
using DTSCOMMONPAY;
using UMAPILib;

using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;


namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
		/// <summary>
		/// Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
		/// becomes O''Neil. Null is returned as null, which string.Format later inserts as an empty
		/// string.
		/// </summary>
		private static string m_EscapeSQLString(string p_value)
		{
			return p_value == null ? null : p_value.Replace("'", "''");
		}

		/// <summary>
		/// Returns a SELECT with one row per event date in p_select, carrying the balance at that
		/// date, the day's credit and debit totals and counts, and the day's variation. p_select is
		/// concatenated straight after FROM. It must expose LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME
		/// and BOOKINGDATETIME under the alias T1 and end with a space. p_bUseIntradays adds report
		/// entries to the movements.
		/// </summary>
		public string m_GetBalanceHistoSQL(string p_select, 
										   bool p_bUseIntradays, 
										   bool p_bOracle)
		{
			// T1 dates are the event dates and T2 dates are movement booking dates. The closing
			// and opening date fields are unqualified, so they bind to PREV_STMT in the outer
			// query and to STMT inside the subqueries that pick it.
			string strEventDateField = this.m_CastTimeStampFieldToSQLDate("T1.BOOKINGDATETIME", p_bOracle);
			string strBookDateField = this.m_CastTimeStampFieldToSQLDate("T2.BOOKINGDATETIME", p_bOracle);
			// PREV_STMT is the statement for the same origin, account and currency whose closing
			// date is the earlier of two candidates. One is the latest closing date among
			// statements opened on or before the event date; the other is the closing date of a
			// statement closing exactly on that date. Its amounts are signed, so a closing of 50
			// with indicator 0 reads as -50.
			string strClosDateField = this.m_CastTimeStampFieldToSQLDate("CLOSINGBALANCEDATETIME", p_bOracle);
			// T2 sums movements per account and booking date. It joins rows booked on or before
			// the event date and no earlier than the smaller of PREV_STMT's closing date and its
			// entries' earliest booking date. An entry counts as a credit when its credit
			// indicator, flipped when the reversal flag is 1, equals 1; entries with the fixed
			// marker reference are left out. Intraday report entries fill only the INTRA_ columns,
			// and only for dates with no statement entry for that account.
			string strOpenDateField = this.m_CastTimeStampFieldToSQLDate("OPENINGBALANCEDATETIME", p_bOracle);

			// TYPE_BALANCE tells how BALANCE is reached: 1 uses the closing amount when the event
			// date is PREV_STMT's closing date, and 3 uses the opening amount when it is the
			// opening date. Type 2, for dates before closing, takes the opening amount plus
			// statement credits minus debits; type 4, for later dates, takes the closing amount
			// plus intraday sums. With opening 100, credits 30 and debits 10, type 2 gives 120.
			// TOTALCREDIT through INTRA_NBDEBIT count only movements booked on the event date
			// itself. VARIATION uses statement sums up to closing and intraday sums after it.
			string rc = string.Format("SELECT T1.LOCALACCOUNTID, T1.ACCOUNTCURRENCY, T1.VPNAME AS ORIGIN, " +
										     "DTSPAYAGENCE.LIBBANK, " +
										     strEventDateField + " AS EVTDATE, " +
										     "CASE WHEN " + strEventDateField + " = " + strClosDateField + " THEN CLOSINGBALANCEAMOUNT " +
										     "ELSE CASE WHEN " + strEventDateField + " = " + strOpenDateField + " THEN OPENINGBALANCEAMOUNT " +
											 "ELSE CASE WHEN " + strEventDateField + " < " + strClosDateField + " THEN OPENINGBALANCEAMOUNT ELSE CLOSINGBALANCEAMOUNT END END END AS BALANCEINITAMOUNT, " +
										     strClosDateField + " AS BALANCEINITDATETIME, " +
										     "CASE WHEN " + strEventDateField + " = " + strClosDateField + " THEN CLOSINGBALANCEAMOUNT " +
										     "ELSE CASE WHEN " + strEventDateField + " = " + strOpenDateField + " THEN OPENINGBALANCEAMOUNT " +
										     "ELSE CASE WHEN " + strEventDateField + " < " + strClosDateField + " THEN OPENINGBALANCEAMOUNT + " +
                                             "SUM(CASE WHEN T2.TOTALCREDIT IS NULL THEN 0 ELSE T2.TOTALCREDIT END) - " +
                                             "SUM(CASE WHEN T2.TOTALDEBIT IS NULL THEN 0 ELSE T2.TOTALDEBIT END) " +
                                             "ELSE CLOSINGBALANCEAMOUNT + " +
                                             "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL THEN 0 ELSE T2.INTRA_TOTALCREDIT END) - " + 
                                             "SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL THEN 0 ELSE T2.INTRA_TOTALDEBIT END) " +
                                             "END END END AS BALANCE, " +
                                             "CASE WHEN " + strEventDateField + " < " + strClosDateField + " THEN " +
                                             "SUM(CASE WHEN T2.TOTALCREDIT IS NULL THEN 0 ELSE T2.TOTALCREDIT END) - " +
                                             "SUM(CASE WHEN T2.TOTALDEBIT IS NULL THEN 0 ELSE T2.TOTALDEBIT END) ELSE 0 END AS TOTAL_OTHER, " +
                                             "CASE WHEN " + strEventDateField + " > " + strClosDateField + " THEN " +
                                             "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL THEN 0 ELSE T2.INTRA_TOTALCREDIT END) - " +
                                             "SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL THEN 0 ELSE T2.INTRA_TOTALDEBIT END) ELSE 0 END AS INTRA_TOTAL_OTHER, " +
										     "CASE WHEN " + strEventDateField + " = " + strClosDateField + " THEN 1 ELSE " +
										     "CASE WHEN " + strEventDateField + " = " + strOpenDateField + " THEN 3 ELSE " +
										     "CASE WHEN " + strEventDateField + " < " + strClosDateField + " THEN 2 ELSE 4 END END END AS TYPE_BALANCE, " +
										     "SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.TOTALCREDIT END) AS TOTALCREDIT, " +
										     "SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.TOTALDEBIT END) AS TOTALDEBIT, " +
										     "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.INTRA_TOTALCREDIT END) AS INTRA_TOTALCREDIT, " +
										     "SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.INTRA_TOTALDEBIT END) AS INTRA_TOTALDEBIT, " +
										     "SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.NBCREDIT END) AS NBCREDIT, " +
										     "SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.NBDEBIT END) AS NBDEBIT, " +
										     "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE INTRAS_NBCREDIT END) AS INTRA_NBCREDIT, " +
										     "SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE INTRAS_NBDEBIT END) AS INTRA_NBDEBIT, " +
										     "CASE WHEN " + strEventDateField + " <= " + strClosDateField + " THEN " + 
										     "SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.TOTALCREDIT END) - " + 
										     "SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.TOTALDEBIT END) " +
										     "ELSE SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.INTRA_TOTALCREDIT END) - " +
										     "SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR " + strBookDateField + " <> " + strEventDateField + " THEN 0 ELSE T2.INTRA_TOTALDEBIT END) END AS VARIATION, " +
										     "CASE WHEN " + strEventDateField + " <= " + strClosDateField + " THEN 2 ELSE 3 END AS TYPE_VARIATION " +
								      "FROM " + p_select + 
								      "LEFT OUTER JOIN (SELECT IDSTMT, LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " +
									                  strOpenDateField + " AS OPENINGBALANCEDATETIME, "+
									                  "OPENINGBALANCEAMOUNT * CASE WHEN OPENINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END AS OPENINGBALANCEAMOUNT, " +
														strClosDateField + " AS CLOSINGBALANCEDATETIME, " +
														"CLOSINGBALANCEAMOUNT * CASE WHEN CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END AS CLOSINGBALANCEAMOUNT " +
														"FROM DTSACCTSTMT_STATEMENT) PREV_STMT " +
													"ON PREV_STMT.LOCALACCOUNTID = T1.LOCALACCOUNTID " +
													"AND PREV_STMT.ACCOUNTCURRENCY = T1.ACCOUNTCURRENCY " +
													"AND PREV_STMT.VPNAME = T1.VPNAME " +
													"AND " + this.m_CastTimeStampFieldToSQLDate("PREV_STMT.CLOSINGBALANCEDATETIME", p_bOracle) + " = " +
													"(SELECT MIN(" + strClosDateField + ") " +
													"FROM (SELECT MAX(" + strClosDateField + ") AS CLOSINGBALANCEDATETIME " +
													       "FROM DTSACCTSTMT_STATEMENT STMT " +
													       "WHERE STMT.LOCALACCOUNTID = T1.LOCALACCOUNTID " +
													       "AND STMT.ACCOUNTCURRENCY = T1.ACCOUNTCURRENCY " +
													       "AND STMT.VPNAME = T1.VPNAME " +
													       "AND " + this.m_CastTimeStampFieldToSQLDate("STMT.OPENINGBALANCEDATETIME", p_bOracle) + " <= " + strEventDateField + " " +
													       "UNION ALL SELECT " + strClosDateField + " FROM DTSACCTSTMT_STATEMENT STMT " +
													       "WHERE STMT.LOCALACCOUNTID = T1.LOCALACCOUNTID " +
														   "AND STMT.ACCOUNTCURRENCY = T1.ACCOUNTCURRENCY " +
														   "AND STMT.VPNAME = T1.VPNAME " + 
													       "AND " + this.m_CastTimeStampFieldToSQLDate("STMT.CLOSINGBALANCEDATETIME", p_bOracle) + " = " + strEventDateField + ") PREV_STMT_2) " +
											          "LEFT OUTER JOIN (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " +
										                              this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + " AS BOOKINGDATETIME, " +
                                                                      "SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALCREDIT, " +
                                                                      "SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALDEBIT, " +
                                                                      "SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS NBCREDIT, " +
                                                                      "SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS NBDEBIT, " +
										                      "0 AS INTRA_TOTALCREDIT, 0 AS INTRA_TOTALDEBIT, 0 AS INTRAS_NBCREDIT, 0 AS INTRAS_NBDEBIT " +
										                      "FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S " +
										                      "WHERE S.IDSTMT = E.IDSTMT " + 
										                      "AND E.BOOKINGDATETIME IS NOT NULL " +
										                      "GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + 
										                      (p_bUseIntradays ? (" UNION ALL SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + 
											                                      this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + " AS BOOKINGDATETIME, " +
											                                      "0 AS TOTALCREDIT, 0 AS TOTALDEBIT, 0 AS NBCREDIT, 0 AS NBDEBIT, " +
											                                      "SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN AMOUNT ELSE 0 END) AS INTRA_TOTALCREDIT, " +
											                                      "SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN AMOUNT ELSE 0 END) AS INTRA_TOTALDEBIT, " +
											                                      "SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 THEN 1 ELSE 0 END) AS INTRAS_NBCREDIT, " +
											                                      "SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN 1 ELSE 0 END) AS INTRAS_NBDEBIT " +
											                                      "FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R " +
											                                      "WHERE R.IDRPT = E.IDRPT " +
											                                      "AND E.BOOKINGDATETIME IS NOT NULL " +
											                                      "AND " + this.m_CastTimeStampFieldToSQLDate("E.BOOKINGDATETIME", p_bOracle) + " NOT IN " +
											                                      "(SELECT " + this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + " AS BOOKINGDATETIME FROM DTSACCTSTMT_ENTRY T1, DTSACCTSTMT_STATEMENT T2 " +
											                                      "where T1.IDSTMT = T2.IDSTMT AND T2.LOCALACCOUNTID = R.LOCALACCOUNTID " +
											                                      "AND T2.ACCOUNTCURRENCY = R.ACCOUNTCURRENCY AND T2.VPNAME = R.VPNAME AND BOOKINGDATETIME IS NOT NULL) " + 
											                                      "GROUP BY R.LOCALACCOUNTID, R.ACCOUNTCURRENCY, R.VPNAME, " + this.m_CastTimeStampFieldToSQLDate("E.BOOKINGDATETIME", p_bOracle) ) : " ") +
										                      ") T2 " +
										                      "ON T2.LOCALACCOUNTID = T1.LOCALACCOUNTID AND T2.ACCOUNTCURRENCY = T1.ACCOUNTCURRENCY AND T2.VPNAME = T1.VPNAME " +
										                        "AND " + strBookDateField + " <= " + strEventDateField + " AND " + strBookDateField + " >= " +
										                      "(SELECT MIN(" + this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + ") FROM (SELECT " + strClosDateField + " AS BOOKINGDATETIME FROM DTSACCTSTMT_STATEMENT " +
										                      "WHERE IDSTMT = PREV_STMT.IDSTMT UNION ALL SELECT " + this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + 
										                      " FROM DTSACCTSTMT_ENTRY WHERE IDSTMT = PREV_STMT.IDSTMT) PREV_STMT3) " + 
										                      ", DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND T1.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} " +
										                      "AND DTSPAYCPTE.COMPTE {3} AND OPENINGBALANCEDATETIME IS NOT NULL " +
                                                              "AND DTSPAYCPTE.COMPTE = T1.LOCALACCOUNTID " +
										                      "GROUP BY T1.LOCALACCOUNTID, T1.ACCOUNTCURRENCY, T1.VPNAME, DTSPAYAGENCE.LIBBANK, " +
										                      strEventDateField + ", " + strOpenDateField + ", OPENINGBALANCEAMOUNT, " +
										                      strClosDateField + ", CLOSINGBALANCEAMOUNT",
								                      this.m_strOriginRights, this.m_strCompanyRights, 
								                      this.m_strBankBicRights, this.m_strCpteRights);

			// The four rights strings filled placeholders {0} to {3}, each placed right after a
			// column, so each must hold a complete condition tail such as a comparison or IN list.
			// OPENINGBALANCEDATETIME IS NOT NULL drops event dates with no matched statement.
			return rc;                      
		}

		/// <summary>
		/// Returns one page of history rows, newest event date first; p_bOpeDate selects booking
		/// dates rather than value dates. p_iCount is written only when p_oParams.bGetCount is set.
		/// Any failure closes an open connection and rethrows.
		/// </summary>
		public List<AccountBalanceHisto> AccountBalancesHisto(UMAPIUser p_oLoggedUser, sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
		{
			List<AccountBalanceHisto> rc = new List<AccountBalanceHisto>();
			Connection p_conn = new Connection();
			Command p_cmd = new Command();
			Recordset rs = new Recordset();

			try
			{
				DTSCOMMONPAY.SERVEROBRLib.Currency currency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
				// The LCID passed to GetCcyList is 1036 for language "0C", 1034 for "0A" and 1033
				// otherwise. The list is handed to m_FillAccountBalanceHisto for each row.
				List<DTSCOMMONPAY.SERVEROBRLib.Ccy> ccys = currency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : (p_oLoggedUser.Lang == "0A" ? 1034 : 1033));
				
				// One connection serves both the page query and the count query and is closed at
				// the end.
				this.m_OpenConnection(p_conn, p_oLoggedUser);
				p_cmd.ActiveConnection = p_conn;

				bool bOracle = p_oLoggedUser.IsOracleConnection();
				string strValueField = this.m_CastTimeStampFieldToSQLDate("VALUEDATETIME", bOracle);
				string strBookField = this.m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", bOracle);

				// These values are embedded as N'...' literals in the event-date table and in the
				// outer WHERE, so quotes are doubled first. A null value becomes an empty literal.
				string strOrigin = m_EscapeSQLString(p_oParams.filter.origin);
				string strAccount = m_EscapeSQLString(p_oParams.filter.account);
				string strAccountCurr = m_EscapeSQLString(p_oParams.filter.accountcurr);

				// T1 lists event dates for the one origin ({0}), account ({1}) and currency ({2}).
				// It uses statement entry booking dates when p_bOpeDate is set, value dates
				// otherwise. Without intradays DISTINCT keeps one row per date; with them UNION
				// merges in report entry dates and also removes duplicates, so each date appears
				// once either way.
				string strSelect = string.Format(p_bOpeDate ? "(SELECT " + (p_bUseIntradays ? "" : "DISTINCT ") + "N'{1}' AS LOCALACCOUNTID, N'{2}' AS ACCOUNTCURRENCY, N'{0}' AS VPNAME, " +
																strBookField + " AS BOOKINGDATETIME " +
																"FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S WHERE S.IDSTMT = E.IDSTMT AND E.BOOKINGDATETIME IS NOT NULL AND " +
																"VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}' " +
															   (p_bUseIntradays ? " UNION SELECT N'{1}' AS LOCALACCOUNTID, N'{2}' AS ACCOUNTCURRENCY, N'{0}' AS VPNAME, " + 
																				strBookField + " AS BOOKINGDATETIME " +
																				"FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R WHERE R.IDRPT = E.IDRPT AND E.BOOKINGDATETIME IS NOT NULL AND " +
																				"VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}' " : " ") +
																				") T1 " :
																"(SELECT " + (p_bUseIntradays ? "" : "DISTINCT ") + "N'{1}' AS LOCALACCOUNTID, N'{2}' AS ACCOUNTCURRENCY, N'{0}' AS VPNAME, " +
																strValueField + " AS VALUEDATETIME " +
																"FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S WHERE S.IDSTMT = E.IDSTMT AND E.VALUEDATETIME IS NOT NULL AND " +
																"VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}' " +
																(p_bUseIntradays ? " UNION SELECT N'{1}' AS LOCALACCOUNTID, N'{2}' AS ACCOUNTCURRENCY, " + 
																				   "N'{0}' AS VPNAME, " + strValueField + 
																				   " AS VALUEDATETIME FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R WHERE R.IDRPT = E.IDRPT " +
																				   "AND E.VALUEDATETIME IS NOT NULL AND VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}' " : " ") +
																				") T1 ",
																strOrigin, strAccount, strAccountCurr);


				// Wraps the chosen history query as derived table T filtered to the requested
				// origin, account and currency. The conditions below append to this WHERE, and the
				// same string feeds both the page and the count query.
				string p_strFilter = string.Format("({0}) T " +
												   "WHERE ORIGIN = N'{1}' AND LOCALACCOUNTID = N'{2}' AND ACCOUNTCURRENCY = N'{3}'",
												   p_bOpeDate ? this.m_GetBalanceHistoSQL(strSelect, p_bUseIntradays, bOracle) :
											                    this.m_GetBalanceValueHistoSQL(strSelect, p_bUseIntradays, bOracle),
											                    strOrigin, strAccount, strAccountCurr);

				// Dates are parsed strictly as yyyy-MM-dd, so any other format throws
				// FormatException, which the catch rethrows after closing the connection. The
				// lower bound is inclusive.
				if (p_oParams.filter.searchdatefrom != null)
					p_strFilter = p_strFilter + string.Format(" AND EVTDATE >= {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// The upper bound is exclusive, so the searchdateto day itself is left out.
				if (p_oParams.filter.searchdateto != null)
					p_strFilter = p_strFilter + string.Format(" AND EVTDATE < {0}", UMAPILib.Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

				// Balance bounds are parsed and printed with the invariant culture, so the SQL
				// gets a dot decimal separator whatever the server culture. Both bounds are
				// inclusive.
				if (p_oParams.filter.searchclosbalfrom != null)
					p_strFilter = p_strFilter + string.Format(" AND BALANCE >= {0}", Convert.ToDecimal(p_oParams.filter.searchclosbalfrom, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture));

				if (p_oParams.filter.searchclosbalto != null)
					p_strFilter = p_strFilter + string.Format(" AND BALANCE <= {0}", Convert.ToDecimal(p_oParams.filter.searchclosbalto, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture));

				// Rows are numbered by EVTDATE descending and cut by page: currentPage 2 with
				// pageSize 20 keeps rows 21 to 40. A currentPage of 0 or less gives bounds at or
				// below 0 and returns no rows.
				p_cmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY EVTDATE DESC) SQLROWNUM, T.* FROM {0}) TAB " +
												  "WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}",
												  p_strFilter,
												  (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
												  (p_oParams.currentPage) * p_oParams.pageSize);

				object recordsAffected;
				object parameters = Type.Missing;

				// Type.Missing stands for the omitted parameters argument.
				rs = p_cmd.Execute(out recordsAffected, ref parameters, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

				while (!rs.EOF)
				{
					AccountBalanceHisto ab = new AccountBalanceHisto();

					// Each row becomes one AccountBalanceHisto in result order, formatted with the
					// user's culture.
					m_FillAccountBalanceHisto(ab, rs, p_oLoggedUser.GetUserLanguageCulture(), ccys);
					rc.Add(ab);

					rs.MoveNext();
				}

				// The recordset is closed here because rs is reused for the count query.
				rs.Close();
				p_cmd = null;

                // The count reruns the unpaged filter, so it is the total across all pages.
                if (p_oParams.bGetCount)
                {
					Command p_cmd2 = new Command();

					p_cmd2.ActiveConnection = p_conn;
					p_cmd2.CommandText = string.Format("SELECT COUNT(*) FROM {0}", p_strFilter); 

					parameters = Type.Missing;
					rs = p_cmd2.Execute(out recordsAffected, ref parameters, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

					// p_iCount changes only when the count query returns a row; the cast unboxes
					// the field value as an int.
					if (!rs.EOF)
						p_iCount = (int)rs.Fields[0].Value;
				}

				p_conn.Close();
				p_conn = null;
			}
			catch (Exception ex)
			{
				// Only an open connection is closed, so a failure while opening just rethrows.
				if (p_conn != null && p_conn.State == (int)ObjectStateEnum.adStateOpen)
					p_conn.Close();
				
				throw ex;
			}

			return rc;
		}

		/// <summary>
		/// Posts a manual correction of p_trnamount. The signed amount is stored as its absolute
		/// value, with credit indicator 0 when negative and 1 otherwise. The entry goes into the
		/// statement with the latest closing date for the origin, account and currency. With
		/// p_bOpeDate it is dated by booking date and also moves that statement's closing balance
		/// and the current balance in DTSPAYCPTE and DTSPAYCPTE_CURRENCY; otherwise it carries a
		/// value date and balances stay untouched.
		/// </summary>
		public void AccountBalancesCorrect(UMAPIUser p_oLoggedUser, bool p_bOpeDate, string p_origin, string p_account, string p_accountcurr, string p_trndate, decimal p_trnamount, string p_description)
		{
			Connection p_conn = new Connection();
			object p_iCnt = Type.Missing;

			try
			{
				DTSCOMMONPAY.SERVEROBRLib.Currency currency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
				List<DTSCOMMONPAY.SERVEROBRLib.Ccy> ccys = currency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : (p_oLoggedUser.Lang == "0A" ? 1034 : 1033));

				// These three values are quoted into the SQL text, so quotes are doubled; the
				// description is bound as a command parameter instead.
				string strOrigin = m_EscapeSQLString(p_origin);
				string strAccount = m_EscapeSQLString(p_account);
				string strAccountCurr = m_EscapeSQLString(p_accountcurr);

				p_conn.Open(p_oLoggedUser.ActiveConnection,"","",-1);
				// The insert and the balance updates share this transaction, so they are committed
				// together or rolled back together by the catch.
				p_conn.BeginTrans();

				Command p_cmd = new Command();

				p_cmd.ActiveConnection = p_conn;
				// The entry ID is one below the smallest STATEMENTENTRYID the subquery finds, or
				// -1 when it finds none. {3} is the absolute amount, {4} the indicator, {5} the
				// date from m_CastStringToSQLDate and ? the description. For example, -25.50 is
				// stored as 25.50 with indicator 0. If several statements share the latest closing
				// date, one entry goes into each.
				p_cmd.CommandText = string.Format("INSERT INTO DTSACCTSTMT_ENTRY(IDSTMT, STATEMENTENTRYID, AMOUNT, CREDITINDICATOR, CURRENCY, " +
													  (p_bOpeDate ? "BOOKINGDATETIME" : "VALUEDATETIME") +
												      ", ADDITIONALINFORMATION, PAYMENTINFORMATIONID) " +
												      "SELECT IDSTMT, (SELECT CASE WHEN MIN(STATEMENTENTRYID) IS NULL THEN 0 ELSE MIN(STATEMENTENTRYID) END - 1 FROM DTSACCTSTMT_ENTRY E WHERE E.IDSTMT = IDSTMT) " +
												      "AS STATEMENTENTRYID, {3}, {4}, N'{2}', {5}, ?, N'#CORRECTION#' FROM DTSACCTSTMT_STATEMENT WHERE CLOSINGBALANCEDATETIME = " +
												      "(SELECT MAX(CLOSINGBALANCEDATETIME) FROM DTSACCTSTMT_STATEMENT WHERE VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}') AND " +
												      "VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}'", 
													  strOrigin, strAccount, strAccountCurr, Math.Abs(p_trnamount).ToString(CultureInfo.InvariantCulture),
													  p_trnamount < decimal.Zero ? "0" : "1", this.m_CastStringToSQLDate(p_trndate, p_oLoggedUser.IsOracleConnection()));

				// Binds the description to the ? placeholder as a Unicode string of up to 500
				// characters.
				p_cmd.Parameters.Append(p_cmd.CreateParameter("ADDITIONALINFORMATION", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 500, p_description));

				object parameters = Type.Missing;

				p_cmd.Execute(out p_iCnt, ref parameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
				p_cmd = null;

				// Only booking-date corrections change balances.
				if (p_bOpeDate)
				{
					Command p_cmd1 = new Command();

					p_cmd1.ActiveConnection = p_conn;
					// The closing balance is recomputed in signed form and stored back as an
					// absolute amount plus indicator. A closing of 50 with indicator 0 is -50;
					// adding 80 gives 30, stored as 30 with indicator 1. Adding -80 instead gives
					// -130, stored as 130 with indicator 0. The target statement follows the same
					// latest-closing-date rule as the insert.
					p_cmd1.CommandText = string.Format("UPDATE DTSACCTSTMT_STATEMENT SET CLOSINGBALANCEAMOUNT = (CLOSINGBALANCEAMOUNT * CASE WHEN CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + {3}) * CASE WHEN CLOSINGBALANCEAMOUNT * CASE WHEN CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + {3} < 0 THEN -1 ELSE 1 END, CLOSINGBALANCECREDITINDICATOR = CASE WHEN CLOSINGBALANCEAMOUNT * CASE WHEN CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + {3} < 0 THEN 0 ELSE 1 END WHERE CLOSINGBALANCEDATETIME = (SELECT MAX(CLOSINGBALANCEDATETIME) FROM DTSACCTSTMT_STATEMENT WHERE VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}') AND VPNAME = N'{0}' AND LOCALACCOUNTID = N'{1}' AND ACCOUNTCURRENCY = N'{2}'",
													  strOrigin, strAccount, strAccountCurr, p_trnamount.ToString(CultureInfo.InvariantCulture)); 

					parameters = Type.Missing;
					p_cmd1.Execute(out p_iCnt, ref parameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
					p_cmd1 = null;

					Command p_cmd2 = new Command();

					p_cmd2.ActiveConnection = p_conn;
					// The signed correction is added to SOLDE_COURANT of rows matching account and
					// currency, with no origin condition.
					p_cmd2.CommandText = string.Format("UPDATE DTSPAYCPTE SET SOLDE_COURANT = SOLDE_COURANT + {2} WHERE COMPTE = N'{0}' AND DEVISE = N'{1}'",
													   strAccount, strAccountCurr, p_trnamount.ToString(CultureInfo.InvariantCulture)); 

					parameters = Type.Missing;
					p_cmd2.Execute(out p_iCnt, ref parameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
					p_cmd2 = null;

					Command p_cmd3 = new Command();

					p_cmd3.ActiveConnection = p_conn;
					// The same delta goes to DTSPAYCPTE_CURRENCY, so both tables shift by the same
					// amount.
					p_cmd3.CommandText = string.Format("UPDATE DTSPAYCPTE_CURRENCY SET SOLDE_COURANT = SOLDE_COURANT + {2} WHERE COMPTE = N'{0}' AND DEVISE = N'{1}'",
													   strAccount, strAccountCurr, p_trnamount.ToString(CultureInfo.InvariantCulture)); 

					parameters = Type.Missing;
					p_cmd3.Execute(out p_iCnt, ref parameters, (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
					p_cmd3 = null;
				}

				p_conn.CommitTrans();
				p_conn.Close();
				p_conn = null;
			}
			catch (Exception ex)
			{
				// When the connection is still open, uncommitted changes are rolled back before
				// closing, and the exception is then rethrown.
				if (p_conn != null && p_conn.State == (int)ObjectStateEnum.adStateOpen)
				{
					p_conn.RollbackTrans();
					p_conn.Close();
				}

				throw ex;
			}
		}
    }
}

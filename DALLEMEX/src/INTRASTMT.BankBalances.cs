/*
 * Builds one page of intraday bank balances, grouped by bank, account currency and origin, from an
 * ADODB query. IntradayBankBalancesList builds filter text and an aggregating inner query. It
 * wraps that query in a ROW_NUMBER window to select one page and runs it on a connection opened
 * from the user's connection string. m_FillIntradayBankBalance turns each row into an
 * IntradayBankBalance, formatting amounts with the currency's decimal count from a currency list
 * loaded once per call. m_GetBankBalanceSortedOrder supplies the ORDER BY text, and an optional
 * second query over the same inner SQL returns the total count.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using UMAPILib;
using ADODB;


namespace DALLEMEX
{
	public partial class INTRASTMT
	{

		/// <summary>
		/// Copies one recordset row into the balance object; DBNull amounts become 0, and each
		/// amount is formatted with the "N" format, e.g. 1234.5 with 2 decimals becomes "1,234.50"
		/// under an en-US culture.
		/// </summary>
		private static void m_FillIntradayBankBalance(INTRASTMT.IntradayBankBalance p_oIntradayBankBalance, ADODB.Recordset p_oRs, System.Globalization.CultureInfo culture, System.Collections.Generic.List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
		{
			((dynamic)p_oIntradayBankBalance).accountcurr = (dynamic)((dynamic)p_oRs["ACCOUNTCURRENCY"]);

			// Must run after accountcurr is set, because this decimal count builds the "N" format
			// used by the three amount lines below.
			p_oIntradayBankBalance.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oIntradayBankBalance.accountcurr);

			((dynamic)p_oIntradayBankBalance).nbaccounts = (dynamic)((int)((dynamic)p_oRs["NBACCOUNTS"]));
			((dynamic)p_oIntradayBankBalance).description = Convert.ToString(!System.DBNull.Value.Equals((dynamic)p_oRs["BANKDESC"]) ? ((dynamic)p_oRs["BANKDESC"]).Trim() : "");
			((dynamic)p_oIntradayBankBalance).origin = Convert.ToString(((dynamic)p_oRs["ORIGIN"]).Trim());
			((dynamic)p_oIntradayBankBalance).bank = (dynamic)((dynamic)p_oRs["LIBBANK"]);
			((dynamic)p_oIntradayBankBalance).closingamount = ((!System.DBNull.Value.Equals((dynamic)p_oRs["CLOSINGBALANCEAMOUNT"])) ? ((decimal)((dynamic)p_oRs["CLOSINGBALANCEAMOUNT"])) : 0).ToString(string.Format("N{0}", p_oIntradayBankBalance.accountcurrnbdec), culture);
			((dynamic)p_oIntradayBankBalance).nextclosingamount = ((!System.DBNull.Value.Equals((dynamic)p_oRs["NEXTCLOSINGBALANCEAMOUNT"])) ? ((decimal)((dynamic)p_oRs["NEXTCLOSINGBALANCEAMOUNT"])) : 0).ToString(string.Format("N{0}", p_oIntradayBankBalance.accountcurrnbdec), culture);
			((dynamic)p_oIntradayBankBalance).nextvariation = ((!System.DBNull.Value.Equals((dynamic)p_oRs["NEXTVARIATION"])) ? ((decimal)((dynamic)p_oRs["NEXTVARIATION"])) : 0).ToString(string.Format("N{0}", p_oIntradayBankBalance.accountcurrnbdec), culture);
		}

		/// <summary>
		/// Maps a column name from the caller to ORDER BY text; any order other than a
		/// case-insensitive "DESC" becomes "ASC".
		/// </summary>
		private static string m_GetBankBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
		{
			p_sSortedOrder = string.Equals(p_sSortedOrder, "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
			switch ((p_sSortedColumn).ToUpper())
			{
				
				// Sorting by bank also sorts by currency in the same direction, so each bank's
				// currency rows keep a fixed order.
				case "BANK":
					return string.Format("LST.LIBBANK {0}, LST.ACCOUNTCURRENCY {0}", p_sSortedOrder);
				case "LIBBANK":
					return string.Format("LST.BANKDESC {0}", p_sSortedOrder);
				case "NBACCOUNTS":
					return string.Format("LST.NBACCOUNTS {0}", p_sSortedOrder);
				case "CLOSINGAMOUNT":
					return string.Format("LST.CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
				case "NEXTCLOSINGAMOUNT":
					return string.Format("LST.NEXTCLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
				default:
					// Other names are used as given only if they consist of letters, digits,
					// underscores, dots and square brackets; anything else falls back to sorting
					// by LIBBANK.
					if (!Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z0-9_.\[\]]+$"))
						return string.Format("LST.LIBBANK {0}", p_sSortedOrder);
					return string.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
			}
		}

		/// <summary>
		/// p_iCount is written only when bGetCount is set and the count query returns a row;
		/// otherwise it keeps the caller's value.
		/// </summary>
		public System.Collections.Generic.List<INTRASTMT.IntradayBankBalance> IntradayBankBalancesList(UMAPIUser p_oLoggedUser, INTRASTMT.sqlparamsbal p_oParams, ref int p_iCount)
		{

			System.Collections.Generic.List<INTRASTMT.IntradayBankBalance> lstBalances = new System.Collections.Generic.List<INTRASTMT.IntradayBankBalance>();

			ADODB.Connection l_oConnection = new ADODB.Connection();
			ADODB.Command l_oCommand = new ADODB.Command();
			ADODB.Recordset l_oRs = new ADODB.Recordset();

			try
			{
				DTSCOMMONPAY.SERVEROBRLib.Currency l_oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
				// Any Lang value other than "0C" or "0A" loads the list for LCID 1033.
				System.Collections.Generic.List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy = l_oCurrency.GetCcyList((p_oLoggedUser.Lang == "0C") ? 1036 : (p_oLoggedUser.Lang == "0A") ? 1034 : 1033);

				// Each filter starts with " AND" so it can follow "LIBBANK IS NOT NULL"; single
				// quotes in text values are doubled before they are embedded.
				string l_strFilter = "";
				if (p_oParams.filter.origin != null) l_strFilter += string.Format(" AND LST.ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));

				if (p_oParams.filter.bank != null) l_strFilter += string.Format(" AND LST.LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));

				if (p_oParams.filter.creditindicator != null)
				{
					// A creditindicator of "0" keeps negative closing balances; any other non-null
					// value keeps zero or positive ones.
					if (p_oParams.filter.creditindicator == "0") l_strFilter += string.Format(" AND LST.CLOSINGBALANCEAMOUNT < 0");
					else l_strFilter += string.Format(" AND LST.CLOSINGBALANCEAMOUNT >= 0");
				}

				if (p_oParams.filter.accountcurr != null) l_strFilter += string.Format(" AND LST.ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));

				if (p_oParams.filter.description != null) l_strFilter += string.Format(" AND LST.BANKDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));

				l_oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

				l_oCommand.ActiveConnection = l_oConnection;
				// The account filter applies to single rows before grouping, so NBACCOUNTS and the
				// sums cover only matching accounts, while the other filters apply to the grouped
				// rows through the LST alias.
				string l_strMainSql = string.Format("(SELECT LIBBANK, ({0} = LIBBANK) AS BANKDESC, ACCOUNTCURRENCY, ORIGIN, COUNT(*) AS NBACCOUNTS, SUM(CLOSINGBALANCEAMOUNT) AS CLOSINGBALANCEAMOUNT, SUM(NEXTCLOSINGBALANCEAMOUNT) AS NEXTCLOSINGBALANCEAMOUNT, SUM(TOTALCREDIT-TOTALDEBIT) AS NEXTVARIATION FROM ({1}) T" + (p_oParams.filter.account == null ? "" : string.Format(" WHERE T.LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"))) + " GROUP BY LIBBANK, ACCOUNTCURRENCY, ORIGIN) LST WHERE LIBBANK IS NOT NULL {2}", m_strBankDesc, m_GetBalanceSQL(true), l_strFilter);
				// Page bounds are 1-based and inclusive: page 3 with size 20 selects rows 41 to
				// 60.
				l_oCommand.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", m_GetBankBalanceSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_strMainSql, ((p_oParams.currentPage - 1) * p_oParams.pageSize + 1), p_oParams.currentPage * p_oParams.pageSize);

				l_oRs = l_oCommand.Execute(out _, Type.Missing, -1);
				while (!l_oRs.EOF)
				{
					INTRASTMT.IntradayBankBalance oBalance = new INTRASTMT.IntradayBankBalance();
					m_FillIntradayBankBalance(oBalance, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy);
					lstBalances.Add(oBalance);

					l_oRs.MoveNext();
				}
				l_oRs.Close();
				l_oCommand = null;

				if (p_oParams.bGetCount)
				{
					l_oCommand = new ADODB.Command();
					l_oCommand.ActiveConnection = l_oConnection;
					// Counts the unpaged inner query, so the total covers every grouped row that
					// matches the filters, not only the current page.
					l_oCommand.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_strMainSql);

					l_oRs = l_oCommand.Execute(out _, Type.Missing);
					if (!l_oRs.EOF)
						p_iCount = (int)l_oRs.Fields[0].Value;
				}

				l_oConnection.Close();
				l_oConnection = null;
			}
			catch (Exception ex)
			{
				// Closes the connection only if it is still open, then rethrows the exception.
				if (l_oConnection != null)
						if (l_oConnection.State == (int)ObjectStateEnum.adStateOpen)
							l_oConnection.Close();
				throw ex;
			}
			return lstBalances;
		}
	}
}

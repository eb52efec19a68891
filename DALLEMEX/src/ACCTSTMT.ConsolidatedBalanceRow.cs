/*
 * Turns one recordset row of a consolidated balance query into an AccountConsolidatedBalance, and
 * builds the sort clause for that query. Amounts are formatted as text in the caller's culture,
 * using the decimal count of the account currency looked up in the supplied currency list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using ADODB;
using DTSSERVEROBR = DTSCOMMONPAY.SERVEROBRLib;
using System.Globalization;

namespace DALLEMEX
{
	public partial class ACCTSTMT
	{
		/// <summary>
		/// Fills the target object in place from the current row of p_oRs. The amount and type
		/// fields are set only when the row has an account currency; otherwise they keep whatever
		/// values they already had.
		/// </summary>
		private static void m_FillAccountConsolidatedBalance(AccountConsolidatedBalance p_oAccountConsolidatedBalance, Recordset p_oRs, CultureInfo culture, List<DTSSERVEROBR.Ccy> l_lstCcy)
		{
			p_oAccountConsolidatedBalance.group = p_oRs["GRPNAME"].Trim();
			p_oAccountConsolidatedBalance.accountcurr = (!System.DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? p_oRs["ACCOUNTCURRENCY"] : null);
			// Rows without a currency get zero decimals.
			p_oAccountConsolidatedBalance.accountcurrnbdec = (p_oAccountConsolidatedBalance.accountcurr != null ? m_GetCurrencynbDec(l_lstCcy, p_oAccountConsolidatedBalance.accountcurr) : 0);
			p_oAccountConsolidatedBalance.nbaccounts = (int)p_oRs["NBACCOUNTS"];
			p_oAccountConsolidatedBalance.origin = p_oRs["ORIGIN"].Trim();
			if (p_oAccountConsolidatedBalance.accountcurr != null)
			{
				// A DBNull amount is shown as zero. With two decimals in en-US, 1234.5 becomes
				// "1,234.50".
				p_oAccountConsolidatedBalance.calcclosingamount = (!System.DBNull.Value.Equals(p_oRs["CALC_CLOSINGBALANCEAMOUNT"]) ? (decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"] : 0).ToString(string.Format("N{0}", p_oAccountConsolidatedBalance.accountcurrnbdec), culture);
				p_oAccountConsolidatedBalance.nextcalcclosingamount = (!System.DBNull.Value.Equals(p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"]) ? (decimal)p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"] : 0).ToString(string.Format("N{0}", p_oAccountConsolidatedBalance.accountcurrnbdec), culture);
				p_oAccountConsolidatedBalance.typeclosingamount = (int)p_oRs["TYPE_CLOSINGBALANCEAMOUNT"];
				p_oAccountConsolidatedBalance.nexttypeclosingamount = (int)p_oRs["NEXT_TYPE_CLOSINGBALANCEAMOUNT"];
				p_oAccountConsolidatedBalance.calcvariation = (!System.DBNull.Value.Equals(p_oRs["CALC_VARIATION"]) ? (decimal)p_oRs["CALC_VARIATION"] : 0).ToString(string.Format("N{0}", p_oAccountConsolidatedBalance.accountcurrnbdec), culture);
				p_oAccountConsolidatedBalance.nextcalcvariation = (!System.DBNull.Value.Equals(p_oRs["NEXT_CALC_VARIATION"]) ? (decimal)p_oRs["NEXT_CALC_VARIATION"] : 0).ToString(string.Format("N{0}", p_oAccountConsolidatedBalance.accountcurrnbdec), culture);
				p_oAccountConsolidatedBalance.typevariation = (int)p_oRs["TYPE_VARIATION"];
				p_oAccountConsolidatedBalance.nexttypevariation = (int)p_oRs["NEXT_TYPE_VARIATION"];
			}
		}

		/// <summary>
		/// Returns a "column direction" fragment. The direction is DESC only for a trimmed,
		/// case-insensitive "DESC"; null or any other value gives ASC.
		/// </summary>
		private static string m_GetConsolidatedBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
		{
			string l_sSortedOrder = string.Equals((p_sSortedOrder ?? string.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
			// Known upper-cased keys map to fixed LST columns.
			switch (p_sSortedColumn.ToUpper())
			{
				case "GROUP":
					return string.Format("LST.GRPNAME {0}", l_sSortedOrder);
				case "NBACCOUNTS":
					return string.Format("LST.NBACCOUNTS {0}", l_sSortedOrder);
				case "CLOSINGAMOUNT":
					return string.Format("LST.CALC_CLOSINGBALANCEAMOUNT {0}", l_sSortedOrder);
				case "NEXTCLOSINGAMOUNT":
					return string.Format("LST.NEXT_CALC_CLOSINGBALANCEAMOUNT {0}", l_sSortedOrder);
				default:
					// Any other name is used as given, but only if it contains just letters,
					// digits, underscores or dots. Anything else falls back to the group name, so
					// "LST.ORIGIN" with "desc" yields "LST.ORIGIN DESC".
					if (!p_sSortedColumn.All(c => char.IsLetterOrDigit(c) || c == '_' || c == '.'))
						return string.Format("LST.GRPNAME {0}", l_sSortedOrder);
					return string.Format("{1} {0}", l_sSortedOrder, p_sSortedColumn);
			}
		}
	}
}

/*
 * Turns one bank-balance recordset row into display fields and builds the ORDER BY text for
 * bank-balance listings. m_FillAccountBankBalance reads the recordset's current row and formats
 * each amount with the account currency's decimal count, while m_GetBankBalanceSortedOrder maps a
 * requested sort column and direction onto LST columns.
 */
using System;
using System.Collections.Generic;
using ADODB;
using UMAPILib;
using System.Web;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using DTSCOMMONPAY;
namespace DALLEMEX
{
	public partial class ACCTSTMT
	{
		private static void m_FillAccountBankBalance(ACCTSTMT.AccountBankBalance p_oAccountBankBalance, ADODB.Recordset p_oRs, System.Globalization.CultureInfo culture, System.Collections.Generic.List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
		{
			p_oAccountBankBalance.accountcurr = p_oRs["ACCOUNTCURRENCY"];
			// The decimal count is resolved first because the amount format string below is built
			// from it.
			p_oAccountBankBalance.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oAccountBankBalance.accountcurr);
			p_oAccountBankBalance.nbaccounts = (int)p_oRs["NBACCOUNTS"];
			p_oAccountBankBalance.description = DBNull.Value.Equals(p_oRs["BANKDESC"]) ? "" : p_oRs["BANKDESC"].Trim();
			p_oAccountBankBalance.origin = p_oRs["ORIGIN"].Trim();
			p_oAccountBankBalance.bank = p_oRs["LIBBANK"];

			// With 2 decimals this gives "N2", so 1234.5 renders as "1,234.50" under an en-US
			// culture; the culture argument decides the separators.
			string l_sFormat = string.Format("N{0}", p_oAccountBankBalance.accountcurrnbdec);

			// A null amount is shown as a formatted zero rather than an empty string.
			decimal l_dAmount = DBNull.Value.Equals(p_oRs["CALC_CLOSINGBALANCEAMOUNT"]) ? decimal.Zero : (decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"];
			p_oAccountBankBalance.calcclosingamount = l_dAmount.ToString(l_sFormat, culture);

			l_dAmount = DBNull.Value.Equals(p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"]) ? decimal.Zero : (decimal)p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"];
			p_oAccountBankBalance.nextcalcclosingamount = l_dAmount.ToString(l_sFormat, culture);

			p_oAccountBankBalance.typeclosingamount = (int)p_oRs["TYPE_CLOSINGBALANCEAMOUNT"];
			p_oAccountBankBalance.nexttypeclosingamount = (int)p_oRs["NEXT_TYPE_CLOSINGBALANCEAMOUNT"];

			l_dAmount = DBNull.Value.Equals(p_oRs["CALC_VARIATION"]) ? decimal.Zero : (decimal)p_oRs["CALC_VARIATION"];
			p_oAccountBankBalance.calcvariation = l_dAmount.ToString(l_sFormat, culture);

			l_dAmount = DBNull.Value.Equals(p_oRs["NEXT_CALC_VARIATION"]) ? decimal.Zero : (decimal)p_oRs["NEXT_CALC_VARIATION"];
			p_oAccountBankBalance.nextcalcvariation = l_dAmount.ToString(l_sFormat, culture);

			p_oAccountBankBalance.typevariation = (int)p_oRs["TYPE_VARIATION"];
			p_oAccountBankBalance.nexttypevariation = (int)p_oRs["NEXT_TYPE_VARIATION"];
		}
		private static string m_GetBankBalanceSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
		{
			p_sSortedOrder = m_GetSafeSortDirection(p_sSortedOrder);
			// Upper-casing makes the column match case-insensitive.
			string l_sColumn = p_sSortedColumn.ToUpper();
			if (l_sColumn != null)
			{
				// "BANK" sorts by LIBBANK then currency, while "LIBBANK" sorts by BANKDESC.
				if (!(l_sColumn == "BANK"))
				{
					if (!(l_sColumn == "LIBBANK"))
					{
						if (!(l_sColumn == "NBACCOUNTS"))
						{
							if (!(l_sColumn == "CLOSINGAMOUNT"))
							{
								if (l_sColumn == "NEXTCLOSINGAMOUNT")
								{
									return string.Format("LST.NEXT_CALC_CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
								}
							}
							else
							{
								return string.Format("LST.CALC_CLOSINGBALANCEAMOUNT {0}", p_sSortedOrder);
							}
						}
						else
						{
							return string.Format("LST.NBACCOUNTS {0}", p_sSortedOrder);
						}
					}
					else
					{
						return string.Format("LST.BANKDESC {0}", p_sSortedOrder);
					}
				}
				else
				{
					return string.Format("LST.LIBBANK {0}, LST.ACCOUNTCURRENCY {0}", p_sSortedOrder);
				}
			}
			// Column names matching none of the cases land here; only names made of letters,
			// digits, underscore and dot are used as given, and anything else falls back to the
			// bank-then-currency order.
			if (!System.Text.RegularExpressions.Regex.IsMatch(p_sSortedColumn, "^[A-Za-z0-9_.]+$"))
			{
				return string.Format("LST.LIBBANK {0}, LST.ACCOUNTCURRENCY {0}", p_sSortedOrder);
			}
			// Placeholder {1} is the column and {0} the direction, so "LST.ORIGIN" with "DESC"
			// yields "LST.ORIGIN DESC".
			return string.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
		}
	}
}

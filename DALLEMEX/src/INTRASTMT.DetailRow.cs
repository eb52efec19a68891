/*
 * Maps one intraday detail recordset row onto an IntradayDetail and builds the ORDER BY text for
 * detail queries. m_FillIntradayDetail turns database nulls into null, formats the amount using
 * the currency's decimal count, and then passes the row to m_FillAccountOtherInfos.
 * m_GetDetailSortedOrder combines a column with a direction that m_GetSafeSortDirection limits to
 * ASC, DESC or empty.
 */
using DTSCOMMONPAY.SERVEROBRLib;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;
using UMAPILib;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        private static void m_FillIntradayDetail(IntradayDetail p_oIntradayDetail, ADODB.Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oIntradayDetail.identrydetails = p_oRs["IDENTRYDETAILS"].ToString();
            p_oIntradayDetail.type = p_oRs["TYPE"].Equals(System.DBNull.Value) ? null : p_oRs["TYPE"];
            p_oIntradayDetail.reference = p_oRs["REFERENCE"].Equals(System.DBNull.Value) ? null : p_oRs["REFERENCE"];
            p_oIntradayDetail.description = p_oRs["DESCRIPTION"].Equals(System.DBNull.Value) ? null : p_oRs["DESCRIPTION"];
            p_oIntradayDetail.currency = p_oRs["CURRENCY"].Equals(System.DBNull.Value) ? null : p_oRs["CURRENCY"];
            // The amount is formatted only when a currency is present, because the decimal count
            // comes from it. For example, nbDec 2 gives "N2", so 1234.5 becomes "1,234.50" in an
            // en-US culture.
            if (p_oIntradayDetail.currency != null)
            {
                short nbDec = m_GetCurrencynbDec(l_lstCcy, p_oIntradayDetail.currency);
                p_oIntradayDetail.amount = !p_oRs["AMOUNT"].Equals(System.DBNull.Value) ? ((decimal)p_oRs["AMOUNT"]).ToString(string.Format("N{0}", nbDec), culture) : null;
            }
            else
                p_oIntradayDetail.amount = null;
            m_FillAccountOtherInfos(ref p_oIntradayDetail.otherinfos, p_oRs, culture, l_lstCcy, false);
        }

        private static string m_GetDetailSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            string l_stSortedOrder;
            string l_sSafeOrder = m_GetSafeSortDirection(p_sSortedOrder);

            // An empty column falls back to entry-id ascending and ignores the direction. The four
            // known names get the DETAILS prefix.
            switch (p_sSortedColumn.ToUpper())
            {
                case "":
                    l_stSortedOrder = "IDENTRYDETAILS ASC";
                    break;
                case "REFERENCE":
                    l_stSortedOrder = string.Format("DETAILS.REFERENCE {0}", l_sSafeOrder);
                    break;
                case "AMOUNT":
                    l_stSortedOrder = string.Format("DETAILS.AMOUNT {0}", l_sSafeOrder);
                    break;
                case "TYPE":
                    l_stSortedOrder = string.Format("DETAILS.TYPE {0}", l_sSafeOrder);
                    break;
                case "DESCRIPTION":
                    l_stSortedOrder = string.Format("DETAILS.DESCRIPTION {0}", l_sSafeOrder);
                    break;
                default:
                    // Any other name is kept in its original case only if it is a plain or dotted
                    // identifier such as "D.VALUEDATE", which stops spaces or punctuation from
                    // entering the clause. Otherwise the default order is used.
                    l_stSortedOrder = Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z_][A-Za-z0-9_.]*$")
                        ? string.Format("{1} {0}", l_sSafeOrder, p_sSortedColumn)
                        : "IDENTRYDETAILS ASC";
                    break;
            }

            return l_stSortedOrder;
        }

        private static string m_GetSafeSortDirection(string p_sSortedOrder)
        {
            string l_sOrder = (p_sSortedOrder ?? string.Empty).Trim().ToUpper();
            // " desc" yields "DESC". Null or any other word yields empty, which leaves the
            // direction to the database default.
            return l_sOrder == "ASC" || l_sOrder == "DESC" ? l_sOrder : string.Empty;
        }
    }
}

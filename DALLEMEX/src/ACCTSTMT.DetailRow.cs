/*
 * Copies one row of a detail recordset into an AccountDetail and builds the ORDER BY text for
 * detail queries. Nullable columns become null instead of DBNull, and the amount is formatted with
 * the decimal count of its currency. Sort direction is cut down to ASC, DESC or empty. Known
 * columns map to DETAILS-qualified names, and any other name must match an identifier pattern or
 * the default order is used.
 */
using System;
using System.Collections.Generic;
using System.Dynamic;
using System.Text.RegularExpressions;
using System.Globalization;
using DTSCOMMONPAY;
using ADODB;
using System.Xml.XPath;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        static void m_FillAccountDetail(AccountDetail p_oAccountDetail, ADODB.Recordset p_oRs, CultureInfo culture,
                                        List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {

            p_oAccountDetail.identrydetails = p_oRs["IDENTRYDETAILS"].ToString();
            p_oAccountDetail.type = (System.DBNull.Value.Equals(p_oRs["TYPE"]) ? null : p_oRs["TYPE"]);
            p_oAccountDetail.reference = (DBNull.Value.Equals(p_oRs["REFERENCE"]) ? null : p_oRs["REFERENCE"]);
            p_oAccountDetail.description = (DBNull.Value.Equals(p_oRs["DESCRIPTION"]) ? null : p_oRs["DESCRIPTION"]);
            p_oAccountDetail.currency = (DBNull.Value.Equals(p_oRs["CURRENCY"]) ? null : p_oRs["CURRENCY"]);

            // The amount is formatted only when a currency is present, so a row with no currency
            // gets a null amount even if AMOUNT has a value.
            if (p_oAccountDetail.currency != null)
            {
                short nbDec = m_GetCurrencynbDec(l_lstCcy, p_oAccountDetail.currency);
                // The N format uses the culture's separators; for example, 1234.5 with nbDec 2
                // under en-US gives "1,234.50".
                p_oAccountDetail.amount = (DBNull.Value.Equals(p_oRs["AMOUNT"]) ? null : ((decimal)p_oRs["AMOUNT"]).ToString(String.Format("N{0}", nbDec), culture));
            }
            else
                p_oAccountDetail.amount = null;

            m_FillAccountOtherInfos(ref p_oAccountDetail.otherinfos, p_oRs, culture, l_lstCcy, false);
        }
        //This method is responsible to build the detail sorted order
        static string m_GetDetailSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            string l_sSortedOrder = m_GetSafeSortDirection(p_sSortedOrder);
            // p_sSortedColumn must not be null. Known names match whatever their case.
            switch (p_sSortedColumn.ToUpper())
            {
                // An empty column ignores the direction and always sorts by IDENTRYDETAILS
                // ascending.
                case "":
                    return "IDENTRYDETAILS ASC";
                case "REFERENCE":
                    return String.Format("DETAILS.REFERENCE {0}", l_sSortedOrder);
                case "AMOUNT":
                    return String.Format("DETAILS.AMOUNT {0}", l_sSortedOrder);
                case "TYPE":
                    return String.Format("DETAILS.TYPE {0}", l_sSortedOrder);
                case "DESCRIPTION":
                    return String.Format("DETAILS.DESCRIPTION {0}", l_sSortedOrder);
                default:
                    // An unknown name is used only if it is a single identifier or a table.column
                    // pair, such as "DETAILS.VALUEDATE". Text with spaces or other symbols falls
                    // back to the default order.
                    if (!Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$"))
                        return "IDENTRYDETAILS ASC";
                    // If the direction is empty, the column is left with the database's default
                    // direction.
                    return String.Format("{1} {0}", l_sSortedOrder, p_sSortedColumn);
            }

        }
        //Only ASC or DESC may be used as sort direction
        static string m_GetSafeSortDirection(string p_sSortedOrder)
        {
            if (p_sSortedOrder == null)
                return String.Empty;
            // Trimming and upper-casing let input such as " desc " be accepted as "DESC".
            string l_sOrder = p_sSortedOrder.Trim().ToUpper();
            return (l_sOrder == "ASC" || l_sOrder == "DESC") ? l_sOrder : String.Empty;
        }
    }

}

/*
 * Turns one ADO recordset row into an operation transaction for a statement view, and builds the
 * ORDER BY text for listing such rows. The fill method formats dates and amounts with the caller's
 * culture and takes the amount's decimal count from the currency list. It then hands the row to
 * the shared other-info filler. The sort helper maps a client column name and direction to SQL
 * ordering text.
 */
using ADODB;
using DTSCOMMONPAY;
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Resources;
using System.Text.RegularExpressions;
using System.Xml.XPath;
using UMAPILib;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        #region private Methods
        private static void m_FillOperationTransaction(OPESTMT.OperationTransaction p_oOperationTransaction, Recordset p_oRs,
            CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oOperationTransaction.account = p_oRs["LOCALACCOUNTID"].Trim();
            // A null account currency falls back to "EUR".
            p_oOperationTransaction.accountcurr = DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? "EUR" : p_oRs["ACCOUNTCURRENCY"];
            p_oOperationTransaction.origin = p_oRs["ORIGIN"];
            p_oOperationTransaction.entity = p_oRs["ENTITY"];
            p_oOperationTransaction.bank = p_oRs["LIBBANK"];
            // The cast assumes CREATIONDATETIME is never null; "d" gives the culture's short date
            // pattern.
            p_oOperationTransaction.creationdate = ((DateTime)p_oRs["CREATIONDATETIME"]).ToString("d", culture);
            p_oOperationTransaction.identry = (int)p_oRs["IDENTRY"];
            p_oOperationTransaction.type = DBNull.Value.Equals(p_oRs["TYPE"]) ? null : p_oRs["TYPE"];
            p_oOperationTransaction.status = DBNull.Value.Equals(p_oRs["STATUS"]) ? null : p_oRs["STATUS"];
            p_oOperationTransaction.reference = DBNull.Value.Equals(p_oRs["REFERENCE"]) ? null : p_oRs["REFERENCE"];
            p_oOperationTransaction.description = DBNull.Value.Equals(p_oRs["DESCRIPTION"]) ? null : p_oRs["DESCRIPTION"];
            p_oOperationTransaction.currency = p_oRs["CURRENCY"];
            short currencynbDec = OPESTMT.m_GetCurrencynbDec(l_lstCcy, p_oOperationTransaction.currency);
            // With two decimals the format is "N2", so 1234.5 becomes "1,234.50" under en-US.
            p_oOperationTransaction.amount = ((decimal)p_oRs["AMOUNT"]).ToString(string.Format("N{0}", currencynbDec), culture);
            p_oOperationTransaction.bookingdate = !DBNull.Value.Equals(p_oRs["BOOKINGDATETIME"]) ? ((DateTime)p_oRs["BOOKINGDATETIME"]).ToString("d", culture) : null;
            p_oOperationTransaction.nbdetails = (int)p_oRs["NBDETAILS"];
            // Passed by ref so the filler can assign or replace the field itself.
            OPESTMT.m_FillOtherInfos(ref p_oOperationTransaction.otherinfos, p_oRs, culture, l_lstCcy, true);
        }

        private static string m_GetTransactionSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            string result;
            // Any value other than a trimmed, case-insensitive "DESC" becomes "ASC", including
            // null and empty.
            p_sSortedOrder = string.Equals((p_sSortedOrder ?? string.Empty).Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
            // The column name must be non-null, since ToUpper is called on it.
            switch (p_sSortedColumn.ToUpper())
            {
                case "ACCOUNT":
                    // Tie-breakers keep a fixed direction whatever the requested order: newest
                    // statement first, then entries ascending.
                    result = string.Format("LOCALACCOUNTID {0}, IDSTMT DESC, STATEMENTENTRYID ASC", p_sSortedOrder);
                    break;
                case "BANK":
                    result = string.Format("LIBBANK {0}", p_sSortedOrder);
                    break;
                case "BOOKINGDATE":
                    result = string.Format("BOOKINGDATETIME {0}", p_sSortedOrder);
                    break;
                case "CREATIONDATE":
                    result = string.Format("CREATIONDATETIME {0}", p_sSortedOrder);
                    break;
                case "DESCRIPTION":
                    // Rows with local code '33' sort as if their description were NULL.
                    result = string.Format("CASE WHEN BANKTRANSACTIONLOCALCODE = N'33' THEN NULL ELSE DESCRIPTION END {0}", p_sSortedOrder);
                    break;
                default:
                    // A plain identifier is used as is; anything else is bracket-quoted with ']'
                    // doubled, so "my col]x" becomes "[my col]]x]".
                    string l_sColumn = Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z_][A-Za-z0-9_]*$")
                        ? p_sSortedColumn
                        : "[" + p_sSortedColumn.Replace("]", "]]") + "]";
                    result = string.Format("{1} {0}", p_sSortedOrder, l_sColumn);
                    break;
            }
            return result;
        }
        #endregion
    }
}

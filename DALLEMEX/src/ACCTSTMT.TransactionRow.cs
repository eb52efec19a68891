/*
 * Maps statement transaction rows from an ADODB recordset into AccountTransaction objects and
 * builds the ORDER BY text used when listing transactions. Dates and amounts become display
 * strings in the caller's culture. Each amount is rounded to the decimal count looked up for its
 * own currency in the supplied list. The sort builder turns a column key and a direction into
 * database column names.
 */
using DTSCOMMONPAY;
using System;
using System.Collections.Generic;
using System.Globalization;
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using System.Data.SqlClient;
using System.Data.Common;
using System.Data.Odbc;
using System.Linq;
using Newtonsoft.Json;
using System.Transactions;
using System.Web;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using Newtonsoft.Json.Linq;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {

        /// <summary>
        /// Reads only the row the recordset is currently positioned on. Moving between rows is left
        /// to the caller.
        /// </summary>
        private static void m_FillAccountTransaction(AccountTransaction p_oAccountTransaction, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oAccountTransaction.intra = (int)p_oRs["INTRA"];
            p_oAccountTransaction.account = ((string)p_oRs["LOCALACCOUNTID"]).Trim();
            // Rows with no account currency are labelled EUR.
            p_oAccountTransaction.accountcurr = ((!p_oRs["ACCOUNTCURRENCY"].Equals(DBNull.Value)) ? ((string)p_oRs["ACCOUNTCURRENCY"]) : "EUR");
            p_oAccountTransaction.origin = (string)p_oRs["ORIGIN"];
            p_oAccountTransaction.entity = (string)p_oRs["ENTITY"];
            p_oAccountTransaction.bank = (string)p_oRs["LIBBANK"];
            // The "d" pattern gives the culture's short date with no time part.
            p_oAccountTransaction.closingdate = ((DateTime)p_oRs["CLOSINGDATE"]).ToString("d", culture);
            p_oAccountTransaction.identry = (int)p_oRs["IDENTRY"];
            p_oAccountTransaction.type = (p_oRs["TYPE"].Equals(DBNull.Value) ? null : ((string)p_oRs["TYPE"]));
            p_oAccountTransaction.reference = (p_oRs["REFERENCE"].Equals(DBNull.Value) ? null : ((string)p_oRs["REFERENCE"]));
            p_oAccountTransaction.description = (p_oRs["DESCRIPTION"].Equals(DBNull.Value) ? null : ((string)p_oRs["DESCRIPTION"]));
            p_oAccountTransaction.currency = (string)p_oRs["CURRENCY"];
            // The currency's decimal count sets the N format. With 2 decimals under en-US, 1234.5
            // becomes "1,234.50".
            short nbDec = m_GetCurrencynbDec(l_lstCcy, p_oAccountTransaction.currency);
            p_oAccountTransaction.amount = ((decimal)p_oRs["AMOUNT"]).ToString("N" + nbDec, culture);
            p_oAccountTransaction.bookingdate = ((!p_oRs["BOOKINGDATETIME"].Equals(DBNull.Value)) ? ((DateTime)p_oRs["BOOKINGDATETIME"]).ToString("d", culture) : null);
            p_oAccountTransaction.valuedate = ((!p_oRs["VALUEDATETIME"].Equals(DBNull.Value)) ? ((DateTime)p_oRs["VALUEDATETIME"]).ToString("d", culture) : null);
            p_oAccountTransaction.nbdetails = (int)p_oRs["NBDETAILS"];
            // Fills otherinfos from the same row, culture and currency list.
            m_FillAccountOtherInfos(ref p_oAccountTransaction.otherinfos, p_oRs, culture, l_lstCcy, true);
        }

        private static string m_GetTransactionSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // A non-blank direction becomes DESC only when it reads desc, ignoring case and
            // surrounding spaces. Any other text becomes ASC. Null or blank is left unchanged.
            if (!string.IsNullOrWhiteSpace(p_sSortedOrder))
                p_sSortedOrder = string.Equals(p_sSortedOrder.Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
            // Only letters, digits and underscores reach the SQL text. Any other key falls back to
            // ACCOUNT.
            if (p_sSortedColumn == null || !p_sSortedColumn.All(ch => char.IsLetterOrDigit(ch) || ch == '_'))
                p_sSortedColumn = "ACCOUNT";
            switch (p_sSortedColumn.ToUpper())
            {
                // Sorting by account adds statement and entry tie-breakers, so entries within one
                // account keep a fixed order.
                case "ACCOUNT":     return string.Format(                  "LOCALACCOUNTID {0}, IDSTMT DESC, STATEMENTENTRYID ASC", p_sSortedOrder);
                case "BANK":        return string.Format("LIBBANK {0}", p_sSortedOrder);
                case "BOOKINGDATE": return string.Format("BOOKINGDATETIME {0}", p_sSortedOrder);
                case "VALUEDATE":   return string.Format("VALUEDATETIME {0}"    , p_sSortedOrder);
                // Unmapped keys are used as the column name in their original case, so ("amount",
                // "desc") gives "amount DESC".
                default:            return string.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
            }
        }

    }
}

/*
 * Copies the current row of an ADODB recordset into an intraday transaction object, formatting
 * dates and amounts for the given culture. It also builds an ORDER BY fragment for transaction
 * lists from a requested column and direction. Amount precision comes from m_GetCurrencynbDec, and
 * the remaining fields are filled by m_FillAccountOtherInfos.
 */
using System;
using System.Collections.Generic;
using System.Transactions;
using System.Linq;
using System.Globalization;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        #region PrivateMethods
        private static void m_FillIntradayTransaction(IntradayTransaction p_oIntradayTransaction, ADODB.Recordset p_oRs, CultureInfo culture, List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            p_oIntradayTransaction.account = Convert.ToString(p_oRs["LOCALACCOUNTID"]).Trim();
            // A null account currency falls back to "EUR". Origin, entity and bank are copied as
            // raw field values.
            p_oIntradayTransaction.accountcurr = System.DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? "EUR" : p_oRs["ACCOUNTCURRENCY"];
            p_oIntradayTransaction.origin = p_oRs["ORIGIN"];
            p_oIntradayTransaction.entity = p_oRs["ENTITY"];
            p_oIntradayTransaction.bank = p_oRs["LIBBANK"];
            p_oIntradayTransaction.closingdate = Convert.ToDateTime(p_oRs["CLOSINGDATE"]).ToString("d", culture);
            p_oIntradayTransaction.identry = Convert.ToInt32(p_oRs["IDENTRY"]);
            p_oIntradayTransaction.type = System.DBNull.Value.Equals(p_oRs["TYPE"]) ? null : p_oRs["TYPE"];
            p_oIntradayTransaction.reference = System.DBNull.Value.Equals(p_oRs["REFERENCE"]) ? null : p_oRs["REFERENCE"];
            p_oIntradayTransaction.description = System.DBNull.Value.Equals(p_oRs["DESCRIPTION"]) ? null : p_oRs["DESCRIPTION"];
            p_oIntradayTransaction.currency = p_oRs["CURRENCY"];

            ///Mantis 10104 --Gestion de l'affichage du nombre de decimal selon la devise remontée par l'API ou la DB
            short l_nbDec = m_GetCurrencynbDec(l_lstCcy, p_oIntradayTransaction.currency);
            // The decimal count sets the number format. For example, 2 decimals gives "N2", so
            // 1234.5 becomes "1,234.50" under en-US.
            p_oIntradayTransaction.amount = Convert.ToDecimal(p_oRs["AMOUNT"]).ToString(String.Format("N{0}", l_nbDec), culture);

                // A DBNull booking or value date gives null instead of a formatted short date.
                p_oIntradayTransaction.bookingdate = (System.DBNull.Value.Equals(p_oRs["BOOKINGDATETIME"])) ?
                                                     null : Convert.ToDateTime(p_oRs["BOOKINGDATETIME"]).ToString("d", culture);
                p_oIntradayTransaction.valuedate = (System.DBNull.Value.Equals(p_oRs["VALUEDATETIME"])) ? 
                                                    null : Convert.ToDateTime(p_oRs["VALUEDATETIME"]).ToString("d", culture);
                
            p_oIntradayTransaction.nbdetails = Convert.ToInt32(p_oRs["NBDETAILS"]);

            // The remaining fields are written through a ref to the otherinfos field, using the
            // same culture and currency list.
            m_FillAccountOtherInfos(ref p_oIntradayTransaction.otherinfos, p_oRs, culture,l_lstCcy,true);
        }

        private static string m_GetTransactionSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // Any direction other than ASC or DESC, in any case, becomes empty, which leaves the
            // database's default direction in effect.
            string l_sOrder = (p_sSortedOrder ?? string.Empty).Trim().ToUpper();
            p_sSortedOrder = (l_sOrder == "ASC" || l_sOrder == "DESC") ? l_sOrder : string.Empty;

            // A missing column sorts by account.
            switch ((p_sSortedColumn ?? "ACCOUNT").ToUpper())
            {
                case "ACCOUNT":
                    // Only LOCALACCOUNTID takes the requested direction. The IDSTMT descending and
                    // STATEMENTENTRYID ascending tie-breakers stay fixed.
                    return string.Format("LOCALACCOUNTID {0}, IDSTMT DESC, STATEMENTENTRYID ASC", 
                                        p_sSortedOrder);

                case "BANK":
                    return string.Format("LIBBANK {0}",
                        p_sSortedOrder);

                case "BOOKINGDATE":
                    return string.Format("BOOKINGDATETIME {0}",
                        p_sSortedOrder);

                case "VALUEDATE":
                    return string.Format("VALUEDATETIME {0}",
                        p_sSortedOrder);

                default:
                    // Placeholders are swapped so the column comes first. An unknown name made
                    // only of letters, digits or underscores is used as given, so "AMOUNT" with
                    // "desc" gives "AMOUNT DESC". Any other name falls back to LOCALACCOUNTID.
                    return string.Format("{1} {0}",
                        p_sSortedOrder,
                        p_sSortedColumn.All(ch => char.IsLetterOrDigit(ch) || ch == '_') ? p_sSortedColumn : "LOCALACCOUNTID");
            }
        }

        #endregion
    }
}

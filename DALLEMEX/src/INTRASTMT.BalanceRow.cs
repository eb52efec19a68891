/*
 * Copies the current row of an ADODB recordset into an IntradayBalance, turning amounts and dates
 * into text formatted for the given culture. Each amount uses the number of decimals that the
 * account currency has in the supplied currency list.
 */
using System;
using System.Collections.Generic;
using ADODB;
using System.Runtime.Serialization.Json;
using System.Dynamic;   
using Newtonsoft;
using Newtonsoft.Json;
using System.Web.Script.Serialization;
namespace DALLEMEX
{
    public partial class INTRASTMT
    {

        /// <summary>
        /// Reads only the row the recordset currently points at and does not advance it.
        /// </summary>
        private static void m_FillIntradayBalance(IntradayBalance p_oIntradayBalance, Recordset p_oRs, System.Globalization.CultureInfo culture, List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            // A null account currency becomes EUR, and the decimal lookup on the next line then
            // uses that fallback.
            p_oIntradayBalance.accountcurr = DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? "EUR" : p_oRs["ACCOUNTCURRENCY"];
            p_oIntradayBalance.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oIntradayBalance.accountcurr);
            p_oIntradayBalance.account = p_oRs["LOCALACCOUNTID"].Trim();
            p_oIntradayBalance.description = DBNull.Value.Equals(p_oRs["ACCOUNTDESC"]) ? "" : p_oRs["ACCOUNTDESC"].Trim();
            p_oIntradayBalance.origin = p_oRs["ORIGIN"].Trim();
            p_oIntradayBalance.entity = p_oRs["ENTITY"].Trim();
            p_oIntradayBalance.bank = p_oRs["LIBBANK"];
            // The decimal count builds the N format, so with 2 decimals it is N2 and 1234.5
            // becomes 1,234.50 under an en-US culture.
            p_oIntradayBalance.closingamount = ((decimal)p_oRs["CLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", p_oIntradayBalance.accountcurrnbdec), culture);
            p_oIntradayBalance.closingdate = ((DateTime)p_oRs["CLOSINGBALANCEDATETIME"]).ToString("d", culture);
            p_oIntradayBalance.nextclosingamount = ((decimal)p_oRs["NEXTCLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", p_oIntradayBalance.accountcurrnbdec), culture);
            // Unlike the closing date's short "d" pattern, the next closing timestamp uses "G",
            // which keeps the time of day.
            p_oIntradayBalance.nextclosingdate = ((DateTime)p_oRs["NEXTCLOSINGBALANCEDATETIME"]).ToString("G", culture);
            // Null debit and credit totals and counts become zero instead of failing on the cast.
            p_oIntradayBalance.totaldebit = ((DBNull.Value.Equals(p_oRs["TOTALDEBIT"]) ? 0 : (decimal)p_oRs["TOTALDEBIT"])).ToString(string.Format("N{0}", p_oIntradayBalance.accountcurrnbdec), culture);
            p_oIntradayBalance.nbdebit = (DBNull.Value.Equals(p_oRs["NBDEBIT"]) ? 0 : (int)p_oRs["NBDEBIT"]);
            p_oIntradayBalance.totalcredit = (DBNull.Value.Equals(p_oRs["TOTALCREDIT"]) ? 0 : (decimal)p_oRs["TOTALCREDIT"]).ToString(string.Format("N{0}", p_oIntradayBalance.accountcurrnbdec), culture);
            p_oIntradayBalance.nbcredit = (DBNull.Value.Equals(p_oRs["NBCREDIT"]) ? 0 : (int)p_oRs["NBCREDIT"]);
        }
    }
}

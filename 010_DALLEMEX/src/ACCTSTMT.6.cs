using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        /// <summary>
        /// Fills the balance summary from the recordset's current row. Every amount is formatted
        /// with the account currency's decimal count and the given culture, and every date with the
        /// culture's short date pattern. p_bOpeDate chooses between the stored balances and the
        /// calculated closing balance.
        /// </summary>
        private static void m_FillAccountBalance(ACCTSTMT.AccountBalance p_oAccountBalance, ADODB.Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy, DateTime p_searchdate, bool p_bOpeDate)
        {
            // A null currency falls back to EUR, so the decimal count below is looked up for EUR
            // as well.
            p_oAccountBalance.accountcurr = (p_oRs["ACCOUNTCURRENCY"] == DBNull.Value ? "EUR" : (string)p_oRs["ACCOUNTCURRENCY"]);
            // This count builds the "N{n}" format used for every amount below. For example, 2
            // gives "N2", which shows 1234.5 as "1,234.50" under en-US.
            p_oAccountBalance.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oAccountBalance.accountcurr);
            // These columns are cast with no DBNull check, so a null in any of them throws
            // InvalidCastException.
            p_oAccountBalance.account = ((string)p_oRs["LOCALACCOUNTID"]).Trim();
            p_oAccountBalance.description = (p_oRs["ACCOUNTDESC"] == DBNull.Value ? "" : ((string)p_oRs["ACCOUNTDESC"]).Trim());
            p_oAccountBalance.origin = ((string)p_oRs["ORIGIN"]).Trim();
            p_oAccountBalance.entity = ((string)p_oRs["ENTITY"]).Trim();
            p_oAccountBalance.bank = (string)p_oRs["LIBBANK"];
            // The last closing amount and date must be non-null. Only the totals and counts that
            // follow map null to zero.
            p_oAccountBalance.lastclosingamount = ((decimal)p_oRs["LASTCLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.lastclosingdate = ((DateTime)p_oRs["LASTCLOSINGBALANCEDATETIME"]).ToString("d", (IFormatProvider)culture);
            // A null total is shown as a formatted zero, so a missing total looks the same as a
            // real zero.
            p_oAccountBalance.othertotal = ((p_oRs["TOTAL_OTHER"] == DBNull.Value ? 0M : (decimal)p_oRs["TOTAL_OTHER"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.totaldebit = ((p_oRs["TOTALDEBIT_J"] == DBNull.Value ? 0M : (decimal)p_oRs["TOTALDEBIT_J"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            // Unboxing to int needs the field to hold exactly an Int32. Any other numeric type
            // throws even when the value fits.
            p_oAccountBalance.nbdebit = ((p_oRs["NBDEBIT_J"] == DBNull.Value ? 0 : (int)p_oRs["NBDEBIT_J"]));
            p_oAccountBalance.totalcredit = ((p_oRs["TOTALCREDIT_J"] == DBNull.Value ? 0M : (decimal)p_oRs["TOTALCREDIT_J"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.nbcredit = ((p_oRs["NBCREDIT_J"] == DBNull.Value ? 0 : (int)p_oRs["NBCREDIT_J"]));
            p_oAccountBalance.nexttotaldebit = ((p_oRs["TOTALDEBIT_JPLUS1"] == DBNull.Value ? 0M : (decimal)p_oRs["TOTALDEBIT_JPLUS1"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.nextnbdebit = ((p_oRs["NBDEBIT_JPLUS1"] == DBNull.Value ? 0 : (int)p_oRs["NBDEBIT_JPLUS1"]));
            p_oAccountBalance.nexttotalcredit = ((p_oRs["TOTALCREDIT_JPLUS1"] == DBNull.Value ? 0M : (decimal)p_oRs["TOTALCREDIT_JPLUS1"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.nextnbcredit = ((p_oRs["NBCREDIT_JPLUS1"] == DBNull.Value ? 0 : (int)p_oRs["NBCREDIT_JPLUS1"]));
            p_oAccountBalance.intraothertotal = ((p_oRs["INTRA_TOTAL_OTHER"] == DBNull.Value ? 0M : (decimal)p_oRs["INTRA_TOTAL_OTHER"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.intratotaldebit = ((p_oRs["INTRA_TOTALDEBIT_J"] == DBNull.Value ? 0M : (decimal)p_oRs["INTRA_TOTALDEBIT_J"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.intranbdebit = ((p_oRs["INTRA_NBDEBIT_J"] == DBNull.Value ? 0 : (int)p_oRs["INTRA_NBDEBIT_J"]));
            p_oAccountBalance.intratotalcredit = ((p_oRs["INTRA_TOTALCREDIT_J"] == DBNull.Value ? 0M : (decimal)p_oRs["INTRA_TOTALCREDIT_J"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.intranbcredit = ((p_oRs["INTRA_NBCREDIT_J"] == DBNull.Value ? 0 : (int)p_oRs["INTRA_NBCREDIT_J"]));
            p_oAccountBalance.intranexttotaldebit = ((p_oRs["INTRA_TOTALDEBIT_JPLUS1"] == DBNull.Value ? 0M : (decimal)p_oRs["INTRA_TOTALDEBIT_JPLUS1"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.intranextnbdebit = ((p_oRs["INTRA_NBDEBIT_JPLUS1"] == DBNull.Value ? 0 : (int)p_oRs["INTRA_NBDEBIT_JPLUS1"]));
            p_oAccountBalance.intranexttotalcredit = ((p_oRs["INTRA_TOTALCREDIT_JPLUS1"] == DBNull.Value ? 0M : (decimal)p_oRs["INTRA_TOTALCREDIT_JPLUS1"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.intranextnbcredit = ((p_oRs["INTRA_NBCREDIT_JPLUS1"] == DBNull.Value ? 0 : (int)p_oRs["INTRA_NBCREDIT_JPLUS1"]));
            p_oAccountBalance.calcclosingamount = ((p_oRs["CALC_CLOSINGBALANCEAMOUNT"] == DBNull.Value ? 0M : (decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.nextcalcclosingamount = ((p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"] == DBNull.Value ? 0M : (decimal)p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.calcvariation = ((p_oRs["CALC_VARIATION"] == DBNull.Value ? 0M : (decimal)p_oRs["CALC_VARIATION"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            p_oAccountBalance.nextcalcvariation = ((p_oRs["NEXT_CALC_VARIATION"] == DBNull.Value ? 0M : (decimal)p_oRs["NEXT_CALC_VARIATION"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
            // In this branch the stored balance columns and the four type columns must be
            // non-null. Only the "next" dates and amounts allow null.
            if (p_bOpeDate)
            {
                p_oAccountBalance.openingamount = ((decimal)p_oRs["OPENINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
                p_oAccountBalance.closingamount = ((decimal)p_oRs["CLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
                p_oAccountBalance.closingdate = ((DateTime)p_oRs["CLOSINGBALANCEDATETIME"]).ToString("d", (IFormatProvider)culture);
                // A missing next date stays null rather than an empty string, but a missing next
                // amount becomes a formatted zero.
                p_oAccountBalance.nextopeningdate = (p_oRs["NEXTOPENINGBALANCEDATETIME"] == DBNull.Value ? null : ((DateTime)p_oRs["NEXTOPENINGBALANCEDATETIME"]).ToString("d", (IFormatProvider)culture));
                p_oAccountBalance.nextopeningamount = ((p_oRs["NEXTOPENINGBALANCEAMOUNT"] == DBNull.Value ? 0M : (decimal)p_oRs["NEXTOPENINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
                p_oAccountBalance.nextclosingdate = (p_oRs["NEXTCLOSINGBALANCEDATETIME"] == DBNull.Value ? null : ((DateTime)p_oRs["NEXTCLOSINGBALANCEDATETIME"]).ToString("d", (IFormatProvider)culture));
                p_oAccountBalance.nextclosingamount = ((p_oRs["NEXTCLOSINGBALANCEAMOUNT"] == DBNull.Value ? 0M : (decimal)p_oRs["NEXTCLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
                p_oAccountBalance.typeclosingamount = (int)p_oRs["TYPE_CLOSINGBALANCEAMOUNT"];
                p_oAccountBalance.nexttypeclosingamount = (int)p_oRs["NEXT_TYPE_CLOSINGBALANCEAMOUNT"];
                p_oAccountBalance.typevariation = (int)p_oRs["TYPE_VARIATION"];
                p_oAccountBalance.nexttypevariation = (int)p_oRs["NEXT_TYPE_VARIATION"];
            }
            else
            {
                // This reads the calculated closing amount again, this time with no DBNull check,
                // so a null throws here even though the earlier read maps it to zero. The opening
                // and "next" fields are never set in this branch, so they keep whatever the passed
                // object already held.
                p_oAccountBalance.closingamount = ((decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", (object)p_oAccountBalance.accountcurrnbdec), (IFormatProvider)culture);
                // The closing date shown is the search date, not a date from the row.
                p_oAccountBalance.closingdate = p_searchdate.ToString("d", (IFormatProvider)culture);
            }
        }
    }
}

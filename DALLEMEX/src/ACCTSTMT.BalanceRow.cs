/*
 * Copies one row of an ADO recordset into a caller-supplied AccountBalance object, turning
 * database values into display strings for a given culture. The account's decimal count is looked
 * up once from the currency list and then drives every amount's "N" format, so amounts come out
 * rounded and grouped the way that culture writes them. Null amount columns become zero and null
 * counts become 0. The boolean flag picks between the row's stored opening, closing and next
 * balances and a closing balance made from the calculated amount and the search date.
 */
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        /// <summary>
        /// Works in place and returns nothing. It reads only the current row of p_oRs, so the
        /// caller must position the recordset first and advance it afterwards.
        /// </summary>
        private static void m_FillAccountBalance(ACCTSTMT.AccountBalance p_oAccountBalance, ADODB.Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy, DateTime p_searchdate, bool p_bOpeDate)
        {
            // A null account currency falls back to "EUR". That code is then passed to the decimal
            // lookup on the next line.
            p_oAccountBalance.accountcurr = (DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? "EUR" : (string)p_oRs["ACCOUNTCURRENCY"]);
            // The result must be set before any amount is formatted, because every "N{0}" format
            // below reads it. For example, 2 gives "N2", so 1234.5 in en-US prints as "1,234.50".
            p_oAccountBalance.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oAccountBalance.accountcurr);
            // The account id, origin and entity are cast straight to string with no null check, so
            // these columns must hold values; a DBNull would make the cast throw.
            p_oAccountBalance.account = ((string)p_oRs["LOCALACCOUNTID"]).Trim();
            p_oAccountBalance.description = (DBNull.Value.Equals(p_oRs["ACCOUNTDESC"]) ? "" : ((string)p_oRs["ACCOUNTDESC"]).Trim());
            p_oAccountBalance.origin = ((string)p_oRs["ORIGIN"]).Trim();
            p_oAccountBalance.entity = ((string)p_oRs["ENTITY"]).Trim();
            // The bank label is copied as stored, without the Trim applied to the other text
            // columns.
            p_oAccountBalance.bank = (string)p_oRs["LIBBANK"];
            // The last closing amount and date have no null guard, so every row must carry them.
            // The date uses the culture's short date pattern "d".
            p_oAccountBalance.lastclosingamount = ((decimal)p_oRs["LASTCLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.lastclosingdate = ((DateTime)p_oRs["LASTCLOSINGBALANCEDATETIME"]).ToString("d", culture);
            // Each nullable amount is mapped to 0M before formatting, so a missing total shows as
            // "0.00" at two decimals rather than as an empty string.
            p_oAccountBalance.othertotal = ((DBNull.Value.Equals(p_oRs["TOTAL_OTHER"]) ? 0M : (decimal)p_oRs["TOTAL_OTHER"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.totaldebit = ((DBNull.Value.Equals(p_oRs["TOTALDEBIT_J"]) ? 0M : (decimal)p_oRs["TOTALDEBIT_J"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            // Counts stay as int and are not formatted. The unboxing cast only succeeds if the
            // column value is boxed as Int32; a boxed Int64 or Int16 would throw even when
            // non-null.
            p_oAccountBalance.nbdebit = ((DBNull.Value.Equals(p_oRs["NBDEBIT_J"]) ? 0 : (int)p_oRs["NBDEBIT_J"]));
            p_oAccountBalance.totalcredit = ((DBNull.Value.Equals(p_oRs["TOTALCREDIT_J"]) ? 0M : (decimal)p_oRs["TOTALCREDIT_J"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.nbcredit = ((DBNull.Value.Equals(p_oRs["NBCREDIT_J"]) ? 0 : (int)p_oRs["NBCREDIT_J"]));
            // The JPLUS1 columns fill the matching "next" fields with the same null-to-zero rule.
            p_oAccountBalance.nexttotaldebit = ((DBNull.Value.Equals(p_oRs["TOTALDEBIT_JPLUS1"]) ? 0M : (decimal)p_oRs["TOTALDEBIT_JPLUS1"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.nextnbdebit = ((DBNull.Value.Equals(p_oRs["NBDEBIT_JPLUS1"]) ? 0 : (int)p_oRs["NBDEBIT_JPLUS1"]));
            p_oAccountBalance.nexttotalcredit = ((DBNull.Value.Equals(p_oRs["TOTALCREDIT_JPLUS1"]) ? 0M : (decimal)p_oRs["TOTALCREDIT_JPLUS1"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.nextnbcredit = ((DBNull.Value.Equals(p_oRs["NBCREDIT_JPLUS1"]) ? 0 : (int)p_oRs["NBCREDIT_JPLUS1"]));
            // The INTRA_ columns repeat the same totals and counts, with the same null handling,
            // into the intra-prefixed fields.
            p_oAccountBalance.intraothertotal = ((DBNull.Value.Equals(p_oRs["INTRA_TOTAL_OTHER"]) ? 0M : (decimal)p_oRs["INTRA_TOTAL_OTHER"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.intratotaldebit = ((DBNull.Value.Equals(p_oRs["INTRA_TOTALDEBIT_J"]) ? 0M : (decimal)p_oRs["INTRA_TOTALDEBIT_J"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.intranbdebit = ((DBNull.Value.Equals(p_oRs["INTRA_NBDEBIT_J"]) ? 0 : (int)p_oRs["INTRA_NBDEBIT_J"]));
            p_oAccountBalance.intratotalcredit = ((DBNull.Value.Equals(p_oRs["INTRA_TOTALCREDIT_J"]) ? 0M : (decimal)p_oRs["INTRA_TOTALCREDIT_J"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.intranbcredit = ((DBNull.Value.Equals(p_oRs["INTRA_NBCREDIT_J"]) ? 0 : (int)p_oRs["INTRA_NBCREDIT_J"]));
            p_oAccountBalance.intranexttotaldebit = ((DBNull.Value.Equals(p_oRs["INTRA_TOTALDEBIT_JPLUS1"]) ? 0M : (decimal)p_oRs["INTRA_TOTALDEBIT_JPLUS1"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.intranextnbdebit = ((DBNull.Value.Equals(p_oRs["INTRA_NBDEBIT_JPLUS1"]) ? 0 : (int)p_oRs["INTRA_NBDEBIT_JPLUS1"]));
            p_oAccountBalance.intranexttotalcredit = ((DBNull.Value.Equals(p_oRs["INTRA_TOTALCREDIT_JPLUS1"]) ? 0M : (decimal)p_oRs["INTRA_TOTALCREDIT_JPLUS1"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.intranextnbcredit = ((DBNull.Value.Equals(p_oRs["INTRA_NBCREDIT_JPLUS1"]) ? 0 : (int)p_oRs["INTRA_NBCREDIT_JPLUS1"]));
            p_oAccountBalance.calcclosingamount = ((DBNull.Value.Equals(p_oRs["CALC_CLOSINGBALANCEAMOUNT"]) ? 0M : (decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.nextcalcclosingamount = ((DBNull.Value.Equals(p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"]) ? 0M : (decimal)p_oRs["NEXT_CALC_CLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.calcvariation = ((DBNull.Value.Equals(p_oRs["CALC_VARIATION"]) ? 0M : (decimal)p_oRs["CALC_VARIATION"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            p_oAccountBalance.nextcalcvariation = ((DBNull.Value.Equals(p_oRs["NEXT_CALC_VARIATION"]) ? 0M : (decimal)p_oRs["NEXT_CALC_VARIATION"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
            // When the flag is set, the closing balance comes from the row's stored columns;
            // otherwise it is built from the calculated amount and the search date.
            if (p_bOpeDate)
            {
                // The opening amount, closing amount and closing date are read without null
                // guards, so they must be present whenever the flag is true.
                p_oAccountBalance.openingamount = ((decimal)p_oRs["OPENINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
                p_oAccountBalance.closingamount = ((decimal)p_oRs["CLOSINGBALANCEAMOUNT"]).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
                p_oAccountBalance.closingdate = ((DateTime)p_oRs["CLOSINGBALANCEDATETIME"]).ToString("d", culture);
                // A null next date becomes a null string, but a null next amount becomes a
                // formatted zero. A consumer can therefore see no next date next to an amount of
                // "0.00".
                p_oAccountBalance.nextopeningdate = (DBNull.Value.Equals(p_oRs["NEXTOPENINGBALANCEDATETIME"]) ? null : ((DateTime)p_oRs["NEXTOPENINGBALANCEDATETIME"]).ToString("d", culture));
                p_oAccountBalance.nextopeningamount = ((DBNull.Value.Equals(p_oRs["NEXTOPENINGBALANCEAMOUNT"]) ? 0M : (decimal)p_oRs["NEXTOPENINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
                p_oAccountBalance.nextclosingdate = (DBNull.Value.Equals(p_oRs["NEXTCLOSINGBALANCEDATETIME"]) ? null : ((DateTime)p_oRs["NEXTCLOSINGBALANCEDATETIME"]).ToString("d", culture));
                p_oAccountBalance.nextclosingamount = ((DBNull.Value.Equals(p_oRs["NEXTCLOSINGBALANCEAMOUNT"]) ? 0M : (decimal)p_oRs["NEXTCLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
                // The four type codes are unboxed to int without a null check, so these columns
                // must be non-null Int32 values in this branch.
                p_oAccountBalance.typeclosingamount = (int)p_oRs["TYPE_CLOSINGBALANCEAMOUNT"];
                p_oAccountBalance.nexttypeclosingamount = (int)p_oRs["NEXT_TYPE_CLOSINGBALANCEAMOUNT"];
                p_oAccountBalance.typevariation = (int)p_oRs["TYPE_VARIATION"];
                p_oAccountBalance.nexttypevariation = (int)p_oRs["NEXT_TYPE_VARIATION"];
            }
            else
            {
                // This reads the calculated closing amount again and, like the earlier read, maps
                // a null to zero. The opening and "next" fields are never set in this branch, so
                // they keep whatever the passed object already held.
                p_oAccountBalance.closingamount = ((DBNull.Value.Equals(p_oRs["CALC_CLOSINGBALANCEAMOUNT"]) ? 0M : (decimal)p_oRs["CALC_CLOSINGBALANCEAMOUNT"])).ToString(string.Format("N{0}", p_oAccountBalance.accountcurrnbdec), culture);
                // The closing date is taken from the search date, formatted with the same culture
                // short pattern, not from a recordset column.
                p_oAccountBalance.closingdate = p_searchdate.ToString("d", culture);
            }
        }
    }
}

/*
 * Copies one recordset row of account statement data into an OperationNotification, turning
 * numbers and dates into display strings for a given culture. Database nulls become defaults, and
 * the debit and credit totals use the account currency's decimal count.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    // 03.0106.009 : Ce fichier contient la classe publique DALLEMEX.OPESTMT, il s'agit donc d'une classe.
    public partial class OPESTMT
    {
        /// <summary>
        /// Reads only the current row of p_oRs, so the caller positions the recordset first;
        /// culture formats both the date and the amounts.
        /// </summary>
        private static void m_FillOperationNotification(OperationNotification p_oOperationNotification, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            // A null currency falls back to EUR, so the decimal lookup below always gets a code.
            p_oOperationNotification.accountcurr = Convert.ToString(DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]) ? "EUR" : p_oRs["ACCOUNTCURRENCY"]);
            // Must run before the totals, which build their format string from this value.
            p_oOperationNotification.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oOperationNotification.accountcurr);
            p_oOperationNotification.account = Convert.ToString(p_oRs["LOCALACCOUNTID"].Trim());
            p_oOperationNotification.description = Convert.ToString(DBNull.Value.Equals(p_oRs["ACCOUNTDESC"]) ? "" : p_oRs["ACCOUNTDESC"].Trim());
            p_oOperationNotification.origin = Convert.ToString(p_oRs["ORIGIN"].Trim());
            p_oOperationNotification.entity = Convert.ToString(p_oRs["ENTITY"].Trim());
            p_oOperationNotification.bank = Convert.ToString(p_oRs["LIBBANK"]);
            // The "d" format gives the culture's short date pattern, with no time.
            p_oOperationNotification.creationdate = Convert.ToDateTime(p_oRs["CREATIONDATE"]).ToString("d", culture);

            // Null counts become 0 here and in the lines that follow.
            p_oOperationNotification.nbtype = Convert.ToInt32(DBNull.Value.Equals(p_oRs["NBTYPE"]) ? 0 : p_oRs["NBTYPE"]);
            
            // A decimal count of 2 gives the format "N2", so 1234.5 in en-US becomes "1,234.50".
            p_oOperationNotification.totdebit = Convert.ToDecimal(DBNull.Value.Equals(p_oRs["SUMOFDEBITENTRIES"]) ? 0 : p_oRs["SUMOFDEBITENTRIES"]).ToString(string.Format("N{0}", p_oOperationNotification.accountcurrnbdec), culture);
            p_oOperationNotification.totcredit = Convert.ToDecimal(DBNull.Value.Equals(p_oRs["SUMOFCREDITENTRIES"]) ? 0 : p_oRs["SUMOFCREDITENTRIES"]).ToString(string.Format("N{0}", p_oOperationNotification.accountcurrnbdec), culture);
            p_oOperationNotification.nbope = Convert.ToInt32(DBNull.Value.Equals(p_oRs["NBOPE"]) ? 0 : p_oRs["NBOPE"]);
            p_oOperationNotification.corrdom = Convert.ToInt32(DBNull.Value.Equals(p_oRs["CORRDOM"]) ? 0 : p_oRs["CORRDOM"]);
        }
    }
}

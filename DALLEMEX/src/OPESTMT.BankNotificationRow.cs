/*
 * Maps one ADODB recordset row onto an OperationBankNotification with display-ready strings, and
 * turns a requested sort column and direction into an ORDER BY fragment over the LST alias. The
 * fill method looks up the account currency's decimal count first, then uses it to format the
 * debit and credit totals with the given culture. The sort helper maps a few display columns onto
 * underlying columns and falls back to creation date.
 */
using ADODB;
using DTSCOMMONPAY.SERVEROBRLib;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text.RegularExpressions;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        private static void m_FillOperationBankNotification(OperationBankNotification p_oOperationBankNotification, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oOperationBankNotification.accountcurr = p_oRs["ACCOUNTCURRENCY"];
            // This must be set before the totals, whose "N" format takes this decimal count; for
            // example, 2 gives "1,234.50" under an en-US culture.
            p_oOperationBankNotification.accountcurrnbdec = m_GetCurrencynbDec(l_lstCcy, p_oOperationBankNotification.accountcurr);
            p_oOperationBankNotification.nbaccounts = (int)p_oRs["NBACCOUNTS"];
            p_oOperationBankNotification.description = System.DBNull.Value.Equals(p_oRs["BANKDESC"]) ? "" : p_oRs["BANKDESC"].Trim();
            p_oOperationBankNotification.origin = p_oRs["ORIGIN"].Trim();
            p_oOperationBankNotification.bank = p_oRs["LIBBANK"];
            p_oOperationBankNotification.creationdate = ((DateTime)p_oRs["CREATIONDATE"]).ToString("d", culture);
            // Like nbope, corrdom and both totals, a database NULL becomes zero here; accountcurr,
            // nbaccounts, origin, bank and creationdate are read without a NULL check.
            p_oOperationBankNotification.nbtype = System.DBNull.Value.Equals(p_oRs["NBTYPE"]) ? 0 : (int)p_oRs["NBTYPE"];
            p_oOperationBankNotification.totdebit = (System.DBNull.Value.Equals(p_oRs["SUMOFDEBITENTRIES"]) ? (decimal)0 : (decimal)p_oRs["SUMOFDEBITENTRIES"]).ToString(string.Format("N{0}", p_oOperationBankNotification.accountcurrnbdec), culture);
            p_oOperationBankNotification.totcredit = (System.DBNull.Value.Equals(p_oRs["SUMOFCREDITENTRIES"]) ? (decimal)0 : (decimal)p_oRs["SUMOFCREDITENTRIES"]).ToString(string.Format("N{0}", p_oOperationBankNotification.accountcurrnbdec), culture);
            p_oOperationBankNotification.nbope = System.DBNull.Value.Equals(p_oRs["NBOPE"]) ? 0 : (int)p_oRs["NBOPE"];
            p_oOperationBankNotification.corrdom = System.DBNull.Value.Equals(p_oRs["CORRDOM"]) ? 0 : (int)p_oRs["CORRDOM"];
        }

        private static string m_GetBankNotificationSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // Any direction other than "desc" in any case, including null or empty, becomes ASC.
            p_sSortedOrder = "DESC".Equals((p_sSortedOrder ?? "").Trim(), StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC";
            // p_sSortedColumn must be non-null, since ToUpper on null throws.
            switch (p_sSortedColumn.ToUpper())
            {
                case "BANK":
                    return string.Format("LST.LIBBANK {0}, LST.ACCOUNTCURRENCY {0}", p_sSortedOrder);
                case "LIBBANK":
                    return string.Format("LST.BANKDESC {0}", p_sSortedOrder);
                case "CREATIONDATE":
                    return string.Format("LST.CREATIONDATE {0}", p_sSortedOrder);
                case "TOTDEBIT":
                    return string.Format("LST.SUMOFDEBITENTRIES {0}", p_sSortedOrder);
                case "TOTCREDIT":
                    return string.Format("LST.SUMOFCREDITENTRIES {0}", p_sSortedOrder);
                default:
                    // Unmapped names go through as LST columns only when made of letters, digits
                    // and underscores; anything else, such as "A B", sorts by creation date
                    // instead.
                    if (!Regex.IsMatch(p_sSortedColumn, "^[A-Za-z0-9_]+$"))
                        return string.Format("LST.CREATIONDATE {0}", p_sSortedOrder);
                    return string.Format("LST.{0} {1}", p_sSortedColumn.ToUpper(), p_sSortedOrder);
            }
        }
    }
}

/*
 * Two helpers for consolidated notification listings. One copies a recordset row into an
 * OperationConsolidatedNotification, formatting dates and totals with the given culture and the
 * account currency's decimal count. The other turns a sort column and direction into an ORDER BY
 * fragment.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Web.Configuration;
using System.DirectoryServices;
using System.Text.RegularExpressions;
using ADODB;
using Newtonsoft.Json;
using DTSCOMMONPAY.SERVEROBRLib;
using UMAPILib;

namespace DALLEMEX
{
	public partial class OPESTMT
	{
        private static void m_FillOperationConsolidatedNotification(OPESTMT.OperationConsolidatedNotification p_oOperationConsolidatedNotification, Recordset p_oRs, System.Globalization.CultureInfo culture, List<Ccy> l_lstCcy)
		{
			p_oOperationConsolidatedNotification.group = p_oRs["GRPNAME"].Trim();
			p_oOperationConsolidatedNotification.accountcurr = ((DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"])) ? null : p_oRs["ACCOUNTCURRENCY"]);
			// With no account currency the decimal count is 0. It matters only for the totals
			// below, which are skipped in that case.
			p_oOperationConsolidatedNotification.accountcurrnbdec = ((p_oOperationConsolidatedNotification.accountcurr != null) ? OPESTMT.m_GetCurrencynbDec(l_lstCcy, p_oOperationConsolidatedNotification.accountcurr) : 0);
			p_oOperationConsolidatedNotification.nbaccounts = (int)p_oRs["NBACCOUNTS"];
			p_oOperationConsolidatedNotification.origin = p_oRs["ORIGIN"].Trim();
			// The "d" format gives the culture's short date pattern, so the text depends on the
			// caller's culture.
			p_oOperationConsolidatedNotification.creationdate = ((DateTime)p_oRs["CREATIONDATE"]).ToString("d", culture);
			p_oOperationConsolidatedNotification.nbtype = ((!DBNull.Value.Equals(p_oRs["NBTYPE"])) ? (int)p_oRs["NBTYPE"] : 0);
			// Without an account currency, totdebit and totcredit keep whatever value the object
			// already had. A null sum becomes zero before formatting; for example, with 2 decimals
			// and en-US, 1234.5 gives "1,234.50".
			if (p_oOperationConsolidatedNotification.accountcurr != null)
			{
				p_oOperationConsolidatedNotification.totdebit = ((!DBNull.Value.Equals(p_oRs["SUMOFDEBITENTRIES"])) ? (decimal)p_oRs["SUMOFDEBITENTRIES"] : decimal.Zero).ToString(string.Format("N{0}", p_oOperationConsolidatedNotification.accountcurrnbdec), culture);
				p_oOperationConsolidatedNotification.totcredit = ((!DBNull.Value.Equals(p_oRs["SUMOFCREDITENTRIES"])) ? (decimal)p_oRs["SUMOFCREDITENTRIES"] : decimal.Zero).ToString(string.Format("N{0}", p_oOperationConsolidatedNotification.accountcurrnbdec), culture);
			}
			p_oOperationConsolidatedNotification.nbope = ((!DBNull.Value.Equals(p_oRs["NBOPE"])) ? (int)p_oRs["NBOPE"] : 0);
			p_oOperationConsolidatedNotification.corrdom = ((!DBNull.Value.Equals(p_oRs["CORRDOM"])) ? (int)p_oRs["CORRDOM"] : 0);
		}

        private static string m_GetConsolidatedNotificationSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            // A null, unknown or misspelled direction becomes empty, so the database default order
            // applies; "desc " becomes "DESC".
            string l_sOrder = (p_sSortedOrder ?? string.Empty).Trim().ToUpper();
            if (l_sOrder != "ASC" && l_sOrder != "DESC")
                l_sOrder = string.Empty;

            switch (p_sSortedColumn.ToUpper())
            {
                case "GROUP": return string.Format("LST.GRPNAME {0}", l_sOrder);//Group
                case "NBACCOUNTS": return string.Format("LST.NBACCOUNTS {0}", l_sOrder);//Nbre de comptes
                case "CREATIONDATE": return string.Format("LST.CREATIONDATE {0}", l_sOrder);//Date creation
                case "TOTDEBIT": return string.Format("LST.SUMOFDEBITENTRIES {0}", l_sOrder);//Debit
                case "TOTCREDIT": return string.Format("LST.SUMOFCREDITENTRIES {0}", l_sOrder);//Credit
            }

            // Names other than the five known ones pass through only if they contain just letters,
            // digits, underscores and dots; anything else falls back to sorting by group name.
            if (!Regex.IsMatch(p_sSortedColumn, @"^[A-Za-z0-9_\.]+$"))
                return string.Format("LST.GRPNAME {0}", l_sOrder);

            // For example, "LST.NBOPE" with "desc" gives "LST.NBOPE DESC".
            return string.Format ("{1} {0}", l_sOrder, p_sSortedColumn);
        }

	}
};

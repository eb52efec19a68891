/*
 * Copies the current row of an ADODB recordset into a consolidated notification history object,
 * turning the date and amounts into culture-formatted strings and null counts into zero.
 */
namespace DALLEMEX
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using ADODB;
    using DTSCOMMONPAY.SERVEROBRLib;
    using Newtonsoft.Json;

    public partial class OPESTMT
    {
		#region Private Methods
		/// <summary>
		/// The recordset must sit on a row, and CREATIONDATE and NBACCOUNTS are cast without a null
		/// check.
		/// </summary>
		private static void m_FillOperationConsolidatedNotificationHisto(OperationConsolidatedNotificationHisto p_oOperationConsolidatedNotificationHisto, Recordset p_oRs, CultureInfo culture, List<Ccy> l_lstCcy)
        {
            p_oOperationConsolidatedNotificationHisto.creationdate = ((DateTime)p_oRs["CREATIONDATE"]).ToString("d", culture);
            p_oOperationConsolidatedNotificationHisto.nbaccounts = (int)p_oRs["NBACCOUNTS"];
            // Totals are set only when a currency is present, because it gives the decimal count;
            // otherwise both totals keep their prior values.
            if (!System.DBNull.Value.Equals(p_oRs["ACCOUNTCURRENCY"]))
            {
                short nbDec = m_GetCurrencynbDec(l_lstCcy, p_oRs["ACCOUNTCURRENCY"]);
                // With nbDec of 2 the format is "N2", so 1234.5 shows as 1,234.50 under en-US, and
                // a null total shows as 0.00.
                p_oOperationConsolidatedNotificationHisto.totdebit = (!System.DBNull.Value.Equals(p_oRs["TOTDEB"]) ? (decimal)p_oRs["TOTDEB"] : 0).ToString("N" + nbDec, culture);
                p_oOperationConsolidatedNotificationHisto.totcredit = (!System.DBNull.Value.Equals(p_oRs["TOTCRED"]) ? (decimal)p_oRs["TOTCRED"] : 0).ToString("N" + nbDec, culture);
            }
            p_oOperationConsolidatedNotificationHisto.nbtype = (!System.DBNull.Value.Equals(p_oRs["NBTYPE"]) ? (int)p_oRs["NBTYPE"] : 0);
            p_oOperationConsolidatedNotificationHisto.nbope = (!System.DBNull.Value.Equals(p_oRs["NBOPE"]) ? (int)p_oRs["NBOPE"] : 0);
            p_oOperationConsolidatedNotificationHisto.corrdom = (!System.DBNull.Value.Equals(p_oRs["CORRDOM"]) ? (int)p_oRs["CORRDOM"] : 0);
        }
        #endregion
    }
}

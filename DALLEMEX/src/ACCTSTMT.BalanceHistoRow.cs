/*
 * Copies one recordset row of account balance history into an AccountBalanceHisto, turning dates
 * into the culture's short-date strings and amounts into culture-formatted numbers rounded to the
 * account currency's decimal count, with missing totals and counts read as zero.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ADODB;
using DTSCOMMONPAY;
using DTSCOMMONPAY.SERVEROBRLib;
using Newtonsoft.Json;

namespace DALLEMEX
{
    public partial class ACCTSTMT
    {
        //RETRIEVE AND FORMAT INFORMATION FROM THE DATABASE DATA
        private static void m_FillAccountBalanceHisto(AccountBalanceHisto p_oAccountBalanceHisto, Recordset p_oRs, System.Globalization.CultureInfo culture, List<Ccy> l_lstCcy)
        {
            // The "d" format is the culture's short date pattern; unlike the totals below, EVTDATE
            // has no DBNull check, so the column must hold a value.
            p_oAccountBalanceHisto.evtdate = ((DateTime)p_oRs["EVTDATE"]).ToString("d", culture); ;

            // The decimal count is looked up once from the currency list and reused for every
            // amount on the row.
            short nbDec = ACCTSTMT.m_GetCurrencynbDec(l_lstCcy, p_oRs["ACCOUNTCURRENCY"]);
            // With nbDec 2 the format is "N2", so 1234.5 becomes "1,234.50" under an English
            // culture, with group separators added.
            p_oAccountBalanceHisto.balance = ((decimal)p_oRs["BALANCE"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.balanceinitdate = ((DateTime)p_oRs["BALANCEINITDATETIME"]).ToString("d", culture);
            p_oAccountBalanceHisto.balanceinitamount = ((decimal)p_oRs["BALANCEINITAMOUNT"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.typebalance = (int)p_oRs["TYPE_BALANCE"];
            // DBNull totals fall back to zero, so with nbDec 2 they show as "0.00" rather than
            // empty.
            p_oAccountBalanceHisto.othertotal = (DBNull.Value.Equals(p_oRs["TOTAL_OTHER"]) ? (decimal)0 : (decimal)p_oRs["TOTAL_OTHER"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.intraothertotal = (DBNull.Value.Equals(p_oRs["INTRA_TOTAL_OTHER"]) ? (decimal)0 : (decimal)p_oRs["INTRA_TOTAL_OTHER"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.totalcredit = (DBNull.Value.Equals(p_oRs["TOTALCREDIT"]) ? (decimal)0 : (decimal)p_oRs["TOTALCREDIT"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.totaldebit = (DBNull.Value.Equals(p_oRs["TOTALDEBIT"]) ? (decimal)0 : (decimal)p_oRs["TOTALDEBIT"]).ToString("N" + nbDec, culture);
            // Counts stay plain ints and get no culture formatting.
            p_oAccountBalanceHisto.nbcredit = (DBNull.Value.Equals(p_oRs["NBCREDIT"]) ? 0 : (int)p_oRs["NBCREDIT"]);
            p_oAccountBalanceHisto.nbdebit = (DBNull.Value.Equals(p_oRs["NBDEBIT"]) ? 0 : (int)p_oRs["NBDEBIT"]);
            p_oAccountBalanceHisto.intratotalcredit = (DBNull.Value.Equals(p_oRs["INTRA_TOTALCREDIT"]) ? (decimal)0 : (decimal)p_oRs["INTRA_TOTALCREDIT"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.intratotaldebit = (DBNull.Value.Equals(p_oRs["INTRA_TOTALDEBIT"]) ? (decimal)0 : (decimal)p_oRs["INTRA_TOTALDEBIT"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.intranbcredit = (DBNull.Value.Equals(p_oRs["INTRA_NBCREDIT"]) ? 0 : (int)p_oRs["INTRA_NBCREDIT"]);
            p_oAccountBalanceHisto.intranbdebit = (DBNull.Value.Equals(p_oRs["INTRA_NBDEBIT"]) ? 0 : (int)p_oRs["INTRA_NBDEBIT"]);
            // VARIATION, like BALANCE, is cast without a DBNull check.
            p_oAccountBalanceHisto.variation = ((decimal)p_oRs["VARIATION"]).ToString("N" + nbDec, culture);
            p_oAccountBalanceHisto.typevariation = (int)p_oRs["TYPE_VARIATION"];
        }
    }
}

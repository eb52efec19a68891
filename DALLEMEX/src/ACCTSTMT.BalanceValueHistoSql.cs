/*
 * Builds, as text, a SQL query giving value-dated balances per account, currency and VPNAME for
 * each event date. It starts from a stored reference balance (SOLDE_VALEUR at DATE_SVALEUR, taken
 * from DTSPAYCPTE or DTSPAYCPTE_CURRENCY) and adds or removes the net statement movements between
 * that date and the event date. With p_bUseIntradays, INTRA_ totals also come from report entries:
 * those booked after the latest statement booking for their value date, and those on value dates
 * with no statement entry. Every date column passes through m_CastTimeStampFieldToSQLDate with
 * p_bOracle. Filters come from m_strOriginRights, m_strCompanyRights, m_strBankBicRights and
 * m_strCpteRights, which must hold predicate fragments before the call.
 */
using System;

using DTSCOMMONPAY;
using System.Security.Cryptography;
using System.Web;


using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DALLEMEX
{
    /// <summary>
    /// Description résumée de ACCTSTMT.
    /// </summary>
    public partial class ACCTSTMT
    {
        /****************************************************************
        * Get Balance with Value Date Historization SQL Request
        ****************************************************************/
        public string m_GetBalanceValueHistoSQL(String p_select, bool p_bUseIntradays, bool p_bOracle)
        {
            // Event date of each row from the caller's T1 source. It becomes EVTDATE and a
            // grouping key, and is compared with DATE_SVALEUR to choose the sign and window of
            // BALANCE. It is also compared with each variation date, so VARIATION, TOTALCREDIT,
            // TOTALDEBIT and the counts take only movements whose value date equals it.
            // TOTAL_OTHER holds the unsigned window sum that BALANCE uses.
            String SQLDateEvtDateTime = m_CastTimeStampFieldToSQLDate("T1.VALUEDATETIME", p_bOracle);
            // Value date of each T2 row, which aggregates statement entries per account, currency,
            // VPNAME and value date. An entry counts as a credit when CREDITINDICATOR is 1, with
            // the direction flipped when the reversal flag is 1, and entries whose REFERENCE is
            // _NO_MVT_SAGE_ are left out. T2.VALUEDATETIME is already converted inside the
            // subquery and goes through the same conversion again, so both sides of each
            // comparison share one form.
            String SQLDateEvtVariationDateTime = m_CastTimeStampFieldToSQLDate("T2.VALUEDATETIME", p_bOracle);

            // p_select follows FROM and must yield a T1 alias with LOCALACCOUNTID,
            // ACCOUNTCURRENCY, VPNAME and VALUEDATETIME, ending in a space; being inside the
            // format string it may hold no unescaped braces, while {0}–{3} take the rights fields
            // as predicate tails. BALANCE is SOLDE_VALEUR plus sign times net movement, the sign
            // being 0, −1 or +1 as the event date equals, precedes or follows DATE_SVALEUR; value
            // dates in (reference, event] count forward, (event, reference] backward. Example:
            // reference 10th at 1000, credits 100 on 9th and 30 on 10th, event 8th gives 1000 −
            // 130 = 870.
            string strSQL = string.Format("SELECT T1.LOCALACCOUNTID, T1.ACCOUNTCURRENCY, T1.VPNAME AS ORIGIN, DTSPAYAGENCE.LIBBANK, " + SQLDateEvtDateTime + " AS EVTDATE, " + 
                                m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AS BALANCEINITDATETIME, DTSPAYCPTE.SOLDE_VALEUR AS BALANCEINITAMOUNT, DTSPAYCPTE.SOLDE_VALEUR + " + 
                                "CASE WHEN " + SQLDateEvtDateTime + " = " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " THEN 0 ELSE " +
                                "CASE WHEN " + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " THEN -1 ELSE 1 END END " +
                                "* (SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.TOTALDEBIT END))" +
                                (p_bUseIntradays ? " + CASE WHEN " + SQLDateEvtDateTime + " = " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " THEN 0 ELSE " +
                                "CASE WHEN " + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " THEN -1 ELSE 1 END END " +
                                "* (SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.INTRA_TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.INTRA_TOTALDEBIT END))" : " ") +
                                " AS BALANCE, 0 AS TYPE_BALANCE," +
                                " SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.TOTALDEBIT END)" +
                                " AS TOTAL_OTHER, " +
                                (p_bUseIntradays ? "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.INTRA_TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR (" + SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " + SQLDateEvtDateTime + " = " + SQLDateEvtVariationDateTime + ") THEN 0 ELSE T2.INTRA_TOTALDEBIT END) AS INTRA_TOTAL_OTHER, " :
                                "0 AS INTRA_TOTAL_OTHER, ") +
                                "SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.TOTALDEBIT END)" +
                                (p_bUseIntradays ? " + SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRA_TOTALCREDIT END)" +
                                " - SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRA_TOTALDEBIT END)" : " ") +
                                " AS VARIATION, 0 AS TYPE_VARIATION," +
                                " SUM(CASE WHEN T2.TOTALCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.TOTALCREDIT END) AS TOTALCREDIT," +
                                " SUM(CASE WHEN T2.TOTALDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.TOTALDEBIT END) AS TOTALDEBIT," +
                                " SUM(CASE WHEN T2.NBCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.NBCREDIT END) AS NBCREDIT," +
                                " SUM(CASE WHEN T2.NBDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.NBDEBIT END) AS NBDEBIT, " +
                                (p_bUseIntradays ? "SUM(CASE WHEN T2.INTRA_TOTALCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRA_TOTALCREDIT END) AS INTRA_TOTALCREDIT," +
                                " SUM(CASE WHEN T2.INTRA_TOTALDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRA_TOTALDEBIT END) AS INTRA_TOTALDEBIT," +
                                " SUM(CASE WHEN T2.INTRAS_NBCREDIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRAS_NBCREDIT END) AS INTRA_NBCREDIT," +
                                " SUM(CASE WHEN T2.INTRAS_NBDEBIT IS NULL OR " + SQLDateEvtVariationDateTime + " <> " + SQLDateEvtDateTime + " THEN 0 ELSE T2.INTRAS_NBDEBIT END) AS INTRA_NBDEBIT " :
                                "0 AS INTRA_TOTALCREDIT, 0 AS INTRA_TOTALDEBIT, 0 AS INTRA_NBCREDIT, 0 AS INTRA_NBDEBIT ") +
                                "FROM " + p_select + 
                                "LEFT OUTER JOIN (SELECT T0.LOCALACCOUNTID, T0.ACCOUNTCURRENCY, T0.VPNAME, " +
                                            m_CastTimeStampFieldToSQLDate("T0.VALUEDATETIME", p_bOracle) + " AS VALUEDATETIME, T0.TOTALCREDIT, T0.TOTALDEBIT, T0.NBCREDIT, T0.NBDEBIT, " +
                                                                                (p_bUseIntradays ? "SUM(CASE WHEN CASE WHEN INTRAS.REVERSALINDICATOR = 1 THEN CASE WHEN INTRAS.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE INTRAS.CREDITINDICATOR END = 1 " +
                                                                                "THEN INTRAS.AMOUNT ELSE 0 END) AS INTRA_TOTALCREDIT," +
                                                                                " SUM(CASE WHEN CASE WHEN INTRAS.REVERSALINDICATOR = 1 THEN CASE WHEN INTRAS.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE INTRAS.CREDITINDICATOR END = 0 THEN INTRAS.AMOUNT ELSE 0 END) AS INTRA_TOTALDEBIT," +
                                                                                " SUM(CASE WHEN CASE WHEN INTRAS.REVERSALINDICATOR = 1 THEN CASE WHEN INTRAS.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE INTRAS.CREDITINDICATOR END = 1 THEN 1 ELSE 0 END) AS INTRAS_NBCREDIT," +
                                                                                " SUM(CASE WHEN CASE WHEN INTRAS.REVERSALINDICATOR = 1 THEN CASE WHEN INTRAS.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE INTRAS.CREDITINDICATOR END = 0 THEN 1 ELSE 0 END) AS INTRAS_NBDEBIT " +
                                                                                "FROM " : "0 AS INTRA_TOTALCREDIT, 0 AS INTRA_TOTALDEBIT, 0 AS INTRAS_NBCREDIT, 0 AS INTRAS_NBDEBIT FROM ") +
                                                                                "(SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + m_CastTimeStampFieldToSQLDate("VALUEDATETIME", p_bOracle) + " AS VALUEDATETIME, MAX(" + m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + ") AS MAX_BOOKINGDATETIME, " +
                                                                                "SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALCREDIT," +
                                                                                " SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS TOTALDEBIT," +
                                                                                " SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS NBCREDIT," +
                                                                                " SUM(CASE WHEN CASE WHEN RESERVALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS NBDEBIT" +
                                                                                " FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S WHERE S.IDSTMT = E.IDSTMT AND E.VALUEDATETIME IS NOT NULL" +
                                                                                " GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + m_CastTimeStampFieldToSQLDate("VALUEDATETIME", p_bOracle) + ") T0" + 
                                                                                (p_bUseIntradays ? " LEFT OUTER JOIN (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + m_CastTimeStampFieldToSQLDate("VALUEDATETIME", p_bOracle) + 
                                                                                " AS VALUEDATETIME, " + m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + " AS BOOKINGDATETIME, AMOUNT, CREDITINDICATOR, REVERSALINDICATOR FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R " +
                                                                                "WHERE R.IDRPT = E.IDRPT AND E.VALUEDATETIME IS NOT NULL ) " +
                                                                                "INTRAS ON INTRAS.LOCALACCOUNTID = T0.LOCALACCOUNTID AND INTRAS.ACCOUNTCURRENCY = T0.ACCOUNTCURRENCY AND INTRAS.VPNAME = T0.VPNAME AND " + m_CastTimeStampFieldToSQLDate("INTRAS.VALUEDATETIME", p_bOracle) + " = " + m_CastTimeStampFieldToSQLDate("T0.VALUEDATETIME", p_bOracle) + 
                                                                                " AND " + m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", p_bOracle) + " > T0.MAX_BOOKINGDATETIME " : " ") +
                                                                                "GROUP BY T0.LOCALACCOUNTID, T0.ACCOUNTCURRENCY, T0.VPNAME, " + m_CastTimeStampFieldToSQLDate("T0.VALUEDATETIME", p_bOracle) + ", T0.TOTALCREDIT, T0.TOTALDEBIT, T0.NBCREDIT, T0.NBDEBIT " +
                                                                                (p_bUseIntradays ? "UNION ALL SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, VPNAME, " + m_CastTimeStampFieldToSQLDate("VALUEDATETIME", p_bOracle) + ", " +
                                                                                "0 AS TOTALCREDIT, 0 AS TOTALDEBIT, 0 AS NBCREDIT, 0 AS NBDEBIT, " +
                                                                                " SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS INTRA_TOTALCREDIT,".Substring(1) +
                                                                                " SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN AMOUNT ELSE 0 END) AS INTRA_TOTALDEBIT," +
                                                                                " SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 1 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS INTRAS_NBCREDIT," +
                                                                                " SUM(CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 AND (REFERENCE IS NULL OR REFERENCE <> N'_NO_MVT_SAGE_') THEN 1 ELSE 0 END) AS INTRAS_NBDEBIT " +
                                                                                "FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R WHERE R.IDRPT = E.IDRPT AND E.VALUEDATETIME IS NOT NULL AND " + m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", p_bOracle) +
                                                                                " NOT IN (SELECT " + m_CastTimeStampFieldToSQLDate("VALUEDATETIME", p_bOracle) + " AS VALUEDATETIME FROM DTSACCTSTMT_ENTRY T1, DTSACCTSTMT_STATEMENT T2 WHERE T1.IDSTMT = T2.IDSTMT" +
                                                                                " AND T2.LOCALACCOUNTID = R.LOCALACCOUNTID AND T2.ACCOUNTCURRENCY = R.ACCOUNTCURRENCY AND T2.VPNAME = R.VPNAME AND VALUEDATETIME IS NOT NULL)"  + 
                                                                                " GROUP BY R.LOCALACCOUNTID, R.ACCOUNTCURRENCY, R.VPNAME, " + m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", p_bOracle) : " ") +
                                ") T2 ON T2.LOCALACCOUNTID = T1.LOCALACCOUNTID AND T2.ACCOUNTCURRENCY = T1.ACCOUNTCURRENCY AND T2.VPNAME = T1.VPNAME" +
                                ", (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR, VPNAME AS ENTITY, CODEAGENCE FROM DTSPAYCPTE WHERE DATE_SVALEUR IS NOT NULL AND SOLDE_VALEUR IS NOT NULL" +
                                " UNION ALL SELECT DTSPAYCPTE_CURRENCY.COMPTE, DTSPAYCPTE_CURRENCY.DEVISE, DTSPAYCPTE_CURRENCY.DATE_SVALEUR, DTSPAYCPTE_CURRENCY.SOLDE_VALEUR, DTSPAYCPTE.VPNAME AS ENTITY, DTSPAYCPTE.CODEAGENCE" +
                                " FROM DTSPAYCPTE_CURRENCY, DTSPAYCPTE WHERE DTSPAYCPTE_CURRENCY.COMPTE = DTSPAYCPTE.COMPTE" +
                                " AND DTSPAYCPTE_CURRENCY.DATE_SVALEUR IS NOT NULL AND DTSPAYCPTE_CURRENCY.SOLDE_VALEUR IS NOT NULL " +
                                ") DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE" +
                                " AND T1.VPNAME {0} AND DTSPAYCPTE.ENTITY {1}" +
                                " AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3}" +
                                " AND DTSPAYCPTE.COMPTE = T1.LOCALACCOUNTID AND DTSPAYCPTE.DEVISE = T1.ACCOUNTCURRENCY" +
                                " AND ((" + SQLDateEvtVariationDateTime + " <= " + SQLDateEvtDateTime + " AND " + SQLDateEvtDateTime + " > " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " +
                                SQLDateEvtVariationDateTime + " > " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + ") OR (" + SQLDateEvtVariationDateTime + " >= " + SQLDateEvtDateTime + " AND " +
                                SQLDateEvtDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + " AND " +
                                SQLDateEvtVariationDateTime + " <= " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + "))" +          
                                " GROUP BY T1.LOCALACCOUNTID, T1.ACCOUNTCURRENCY, T1.VPNAME, DTSPAYAGENCE.LIBBANK, " + SQLDateEvtDateTime + ", " + m_CastTimeStampFieldToSQLDate("DTSPAYCPTE.DATE_SVALEUR", p_bOracle) + ", DTSPAYCPTE.SOLDE_VALEUR", 
                                new object[] { m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights });

            // The SQL is only built and returned here. When p_bUseIntradays is false, every INTRA_
            // column is the constant 0 and BALANCE and VARIATION carry no intraday terms, so
            // callers get the same column list either way.
            return strSQL;
        }
    }
}

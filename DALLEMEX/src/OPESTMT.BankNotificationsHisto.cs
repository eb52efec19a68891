/*
 * Returns one page of bank notification history, one row per creation date, filtered by bank,
 * account currency and origin. It loads a currency list in a language picked from the user's
 * language code and opens the user's connection. It then nests the base query from m_GetHistoSQL
 * inside filter and grouping queries, pages the result with ROW_NUMBER, and maps each row through
 * m_FillOperationBankNotificationHisto. When bGetCount is set, it runs a second query over the
 * same grouped set to fill p_iCount.
 */
using UMAPILib;
using System;
using System.Web;
using System.Collections.Generic;
using ADODB;
using Newtonsoft.Json;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        /// <summary>
        /// Get operations list
        /// </summary>
        public List<OperationBankNotificationHisto> OperationBankNotificationsHisto(UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {
            List<OperationBankNotificationHisto> lstObj = new List<OperationBankNotificationHisto>();
            ADODB.Connection DBConn = new ADODB.Connection();
            ADODB.Command DBCmd = new ADODB.Command();
            ADODB.Recordset DBRst = new ADODB.Recordset();
            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency objCurr = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // The code "0C" selects 1036 and "0A" selects 1034. Any other code, null included,
                // falls back to 1033.
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> lstCcy = objCurr.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);
                //Open DB connection
                DBConn.Open(p_oLoggedUser.ActiveConnection);
                DBCmd.ActiveConnection = DBConn;
                bool bIsOracle = p_oLoggedUser.IsOracleConnection();

                // Null filters become empty strings, so they match only empty column values.
                // Single quotes are doubled so each value can sit inside an N'...' literal, for
                // example O'Neil becomes O''Neil.
                string sBank = (p_oParams.filter.bank ?? string.Empty).Replace("'", "''");
                string sAccountCurr = (p_oParams.filter.accountcurr ?? string.Empty).Replace("'", "''");
                string sOrigin = (p_oParams.filter.origin ?? string.Empty).Replace("'", "''");

                // In this format string, {0} is the bank, {1} the currency, {2} the origin and {3}
                // the base history query. An account is kept only if its agency's LIBBANK equals
                // the bank filter.
                string sFilterQuery = string.Format("SELECT * FROM ({3}) T WHERE T.ACCOUNTCURRENCY = N'{1}' AND T.ORIGIN = N'{2}' AND T.LOCALACCOUNTID IN (SELECT DTSPAYCPTE.COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYAGENCE.LIBBANK = N'{0}')", sBank, sAccountCurr, sOrigin, m_GetHistoSQL(true, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, bIsOracle));
                // Dates must be exactly yyyy-MM-dd or ParseExact throws. The lower bound is
                // inclusive and the upper bound is exclusive, so rows on the "to" day itself are
                // left out.
                if (p_oParams.filter.searchdatefrom != null) sFilterQuery += string.Format(" AND CREATIONDATE >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchdateto != null) sFilterQuery += string.Format(" AND CREATIONDATE < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                // Groups the filtered rows by date and sums their totals. NBTYPE counts distinct
                // BTCINTERNE values among entries whose notification timestamp, cast to a date,
                // equals that group's date. It applies the same filters and the E2 status
                // condition, and skips '_NO_MVT_SAGE_'.
                string sGroupHisto = "(SELECT CREATIONDATE, COUNT(LOCALACCOUNTID) AS NBACCOUNTS, " +
                    string.Format("(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2, DTSACCTNTF_NOTIFICATION T2 WHERE E2.IDNTF = T2.IDNTF AND " +
                    m_CastTimeStampFieldToSQLDate("T2.CREATIONDATETIME", bIsOracle) + " = T.CREATIONDATE AND T2.ACCOUNTCURRENCY =  N'{1}' AND T2.VPNAME =  N'{2}' AND T2.LOCALACCOUNTID IN (SELECT DTSPAYCPTE.COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYAGENCE.LIBBANK = N'{0}') AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' {3} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE, ", sBank, sAccountCurr, sOrigin, m_GetStatusSQL("E2", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus)) +
                    "SUM(TOTDEB) AS TOTDEB, SUM(TOTCRED) AS TOTCRED, SUM(NBOPE) AS NBOPE, SUM(CORRDOM) AS CORRDOM FROM (" + sFilterQuery + ") T GROUP BY CREATIONDATE) T";

                // Pages are 1-based and sorted newest date first: page 3 with size 20 gives rows
                // 41 to 60.
                DBCmd.CommandText = string.Format(
                    "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY CREATIONDATE DESC) SQLROWNUM, T.* FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}",
                    sGroupHisto, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                DBRst = DBCmd.Execute();
                while (!DBRst.EOF)
                {
                    OperationBankNotificationHisto objOp = new OperationBankNotificationHisto();
                    m_FillOperationBankNotificationHisto(objOp, DBRst, p_oLoggedUser.GetUserLanguageCulture(), lstCcy, p_oParams.filter.accountcurr);
                    lstObj.Add(objOp);
                    DBRst.MoveNext();
                }
                DBRst.Close();
                DBCmd = null;
                //get count
                if (p_oParams.bGetCount)
                {
                    // A fresh command is needed because the earlier one was set to null.
                    DBCmd = new ADODB.Command();
                    DBCmd.ActiveConnection = DBConn;
                    DBCmd.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sGroupHisto);
                    DBRst = DBCmd.Execute();
                    if (!DBRst.EOF) p_iCount = (int)DBRst.Fields[0].Value;
                }
                DBConn.Close();
                DBConn = null;                
            }
            catch (Exception e)
            {
                // The connection is closed only if it is still open, and the exception then goes
                // back to the caller.
                if (DBConn != null && DBConn.State == (int)ObjectStateEnum.adStateOpen) DBConn.Close();
                throw e;
            }
            return lstObj;
        }
    }
}

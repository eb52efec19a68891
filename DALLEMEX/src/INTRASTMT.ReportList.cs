/*
 * Loads the intraday account reports created after a given statement's closing-balance day,
 * limited by the caller's origin, company, bank and account rights, and can also count them. One
 * ADODB connection runs the list query and then, if asked, a count query. Both queries share one
 * FROM/WHERE fragment and bind the statement id through the same helper. Rows come back newest
 * first and are mapped by m_FillIntradayReport using the user's culture and a currency list.
 */
using DALLEMEX;
using DTSCOMMONPAY.SERVEROBRLib;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Resources;
using System.Data.Common;
using DTSCOMMONPAY;
using UMAPILib;
using ADODB;

namespace DALLEMEX
{
    public partial class INTRASTMT
    {
        public List<IntradayReport> IntradayReportList(UMAPIUser p_oLoggedUser, sqlparamsrpt p_oParams, ref int p_iCount)
        {
            List<IntradayReport> oListIntradayReport = new List<IntradayReport>();
            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRecordset = new ADODB.Recordset();
            try
            {
                Currency oCcy = new Currency();
                // Language code "0C" maps to 1036, "0A" to 1034, and any other code to 1033. The
                // resulting currency list is passed to every row mapping.
                List<Ccy> ccyList = oCcy.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oCommand.ActiveConnection = oConnection;
                // The empty-string fallback keeps the helper's Length call from failing.
                string sIdStmt = Convert.ToString(p_oParams.filter.idstmt) ?? string.Empty;
                // Joins each report to the statement through account, currency and VP name,
                // treating a null currency as EUR on both sides. Only reports whose creation day
                // is strictly after the closing-balance day are kept. The four rights strings are
                // inserted straight after column names, so each one must complete a predicate.
                string sqlinto = string.Format(
                   @"DTSACCTRPT_REPORT RPT, DTSACCTSTMT_STATEMENT STMT, DTSPAYCPTE, DTSPAYAGENCE WHERE STMT.IDSTMT = ?" +
                    @" AND RPT.LOCALACCOUNTID = STMT.LOCALACCOUNTID AND CASE WHEN RPT.ACCOUNTCURRENCY IS NULL THEN N'EUR' ELSE RPT.ACCOUNTCURRENCY END = CASE WHEN STMT.ACCOUNTCURRENCY IS NULL THEN N'EUR' ELSE STMT.ACCOUNTCURRENCY END AND CAST(RPT.CREATIONDATETIME AS DATE) > CAST(STMT.CLOSINGBALANCEDATETIME AS DATE) AND RPT.VPNAME = STMT.VPNAME" +
                    @" AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = RPT.LOCALACCOUNTID AND RPT.VPNAME {0} AND DTSPAYCPTE.VPNAME {1} AND DTSPAYAGENCE.LIBBANK {2} AND DTSPAYCPTE.COMPTE {3}",
                   m_strOriginRights, m_strCompanyRights, m_strBankBicRights, m_strCpteRights);
                // TOTALAMOUNT is a running balance: the signed closing balance plus signed entries
                // from every matching report up to this one's creation time. An entry's side is
                // its credit indicator, inverted when it is a reversal. For example, closing 100
                // credit, then a debit of 30, then a credit of 10 gives 80. TOTALDEBIT and
                // TOTALCREDIT sum only this report's entries and are NULL when it has none.
                oCommand.CommandText = string.Format("SELECT RPT.IDRPT, RPT.CREATIONDATETIME, RPT.ACCOUNTCURRENCY, " +
                    "(SELECT STMT.CLOSINGBALANCEAMOUNT * CASE WHEN STMT.CLOSINGBALANCECREDITINDICATOR = 0 THEN -1 ELSE 1 END + " +
                    "COALESCE(SUM(AMOUNT * CASE WHEN CASE WHEN REVERSALINDICATOR = 1 THEN CASE WHEN CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE CREDITINDICATOR END = 0 THEN -1 ELSE 1 END), 0) FROM DTSACCTRPT_ENTRY, DTSACCTRPT_REPORT RPT2 WHERE " +
                    "DTSACCTRPT_ENTRY.IDRPT = RPT2.IDRPT AND RPT2.LOCALACCOUNTID = RPT.LOCALACCOUNTID AND CASE WHEN RPT2.ACCOUNTCURRENCY IS NULL THEN N'EUR' ELSE RPT2.ACCOUNTCURRENCY END = CASE WHEN RPT.ACCOUNTCURRENCY IS NULL THEN N'EUR' ELSE RPT.ACCOUNTCURRENCY END AND RPT2.VPNAME = RPT.VPNAME AND RPT2.CREATIONDATETIME <= RPT.CREATIONDATETIME" +
                    " AND CAST(RPT2.CREATIONDATETIME AS DATE) > CAST(STMT.CLOSINGBALANCEDATETIME AS DATE)) AS TOTALAMOUNT, " +
                    "(SELECT SUM(AMOUNT) FROM DTSACCTRPT_ENTRY WHERE DTSACCTRPT_ENTRY.IDRPT = RPT.IDRPT AND CASE WHEN DTSACCTRPT_ENTRY.REVERSALINDICATOR = 1 THEN CASE WHEN DTSACCTRPT_ENTRY.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE DTSACCTRPT_ENTRY.CREDITINDICATOR END = 0) AS TOTALDEBIT, "+
                    "(SELECT SUM(AMOUNT) FROM DTSACCTRPT_ENTRY WHERE DTSACCTRPT_ENTRY.IDRPT = RPT.IDRPT AND CASE WHEN DTSACCTRPT_ENTRY.REVERSALINDICATOR = 1 THEN CASE WHEN DTSACCTRPT_ENTRY.CREDITINDICATOR = 1 THEN 0 ELSE 1 END ELSE DTSACCTRPT_ENTRY.CREDITINDICATOR END = 1) AS TOTALCREDIT FROM {0} ORDER BY RPT.CREATIONDATETIME DESC", sqlinto);
                // The fragment holds exactly one placeholder, so exactly one parameter is
                // appended.
                m_AppendIdStmtParameter(oCommand, sIdStmt);
                oRecordset = oCommand.Execute(out _);
                while (!oRecordset.EOF)
                {
                    IntradayReport oIntradayReport = new IntradayReport();
                    m_FillIntradayReport(oIntradayReport, oRecordset, p_oLoggedUser.GetUserLanguageCulture(), ccyList);
                    oListIntradayReport.Add(oIntradayReport);
                    oRecordset.MoveNext();
                }
                oRecordset.Close();
                oCommand = null;

                // Uses a fresh command with its own parameter. When bGetCount is false, p_iCount
                // keeps the caller's value.
                if (p_oParams.bGetCount)
                {
                    ADODB.Command oCommandCount = new ADODB.Command();
                    oCommandCount.ActiveConnection = oConnection;
                    oCommandCount.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sqlinto);
                    m_AppendIdStmtParameter(oCommandCount, sIdStmt);
                    oRecordset = oCommandCount.Execute(out _);
                    if (!oRecordset.EOF)
                    {
                        p_iCount = (int)oRecordset.Fields[0].Value;
                    }
                }
                oConnection.Close();
                oConnection = null;
            }
            catch (Exception e)
            {
                // Closes the connection only if it is still open, then rethrows.
                if (oConnection != null && oConnection.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    oConnection.Close();
                throw e;
            }
            return oListIntradayReport;
        }

        private static void m_AppendIdStmtParameter(ADODB.Command p_oCommand, string p_sIdStmt)
        {
            // The size is the id's length, raised to 1 for an empty id.
            p_oCommand.Parameters.Append(p_oCommand.CreateParameter("IDSTMT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(p_sIdStmt.Length, 1), p_sIdStmt));
        }
    }
}

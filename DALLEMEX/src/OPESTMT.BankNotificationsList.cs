/*
 * Builds and runs a paged SQL query that lists bank notification groups and turns each recordset
 * row into an OperationBankNotification. Each group is one bank, account currency and origin,
 * taken at its latest creation date. The listing method gathers optional filters and nests a
 * grouped base query inside a latest-date selection that also counts distinct BTCINTERNE values.
 * It then wraps that in ROW_NUMBER paging, and reuses the same unpaged query for an optional total
 * returned through p_iCount. A static helper formats one history row using the caller's culture
 * and the currency's decimal count.
 */
using System;
using System.Collections.Generic;
using UMAPILib;
using ADODB;
using System.Reflection;
using DTSCOMMONPAY.SERVEROBRLib;
using Newtonsoft.Json;
using System.Xml.Serialization;
namespace DALLEMEX
{
	public partial class OPESTMT
	{
 
        /// <summary>
        /// p_iCount is written only when bGetCount is set and the count query returns a row;
        /// otherwise it keeps the caller's value.
        /// </summary>
        public List<OperationBankNotification> OperationBankNotificationsList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {

            List<OperationBankNotification> l_lstOperationBankNotification = new List<OperationBankNotification>();
            ADODB.Connection l_oConn = new ADODB.Connection();
            ADODB.Command l_oCmd = new ADODB.Command();
            ADODB.Recordset l_oRs = new ADODB.Recordset();
            List<Ccy> lstCcy;

            try
            {
                Currency l_oCurrencyBusCom = new Currency();
                // The currency list is loaded once and handed to every row fill below, rather than
                // looked up per row.
                lstCcy = l_oCurrencyBusCom.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033); //Code "0C" Français (FR), "0A" Espagnol (ES), sinon Anglais
                // Each filter becomes an AND clause placed after "LIBBANK IS NOT NULL" in the
                // outer query, so an empty string leaves that as the only condition; doubling
                // single quotes keeps each value inside its N'...' literal.
                string l_strfilter = "";
                if (p_oParams.filter.origin != null)
                    l_strfilter += String.Format(" AND LST.ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                if (p_oParams.filter.bank != null)
                    l_strfilter += String.Format(" AND LST.LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''"));
                if (p_oParams.filter.accountcurr != null)
                    l_strfilter += String.Format(" AND LST.ACCOUNTCURRENCY = N'{0}'", p_oParams.filter.accountcurr.Replace("'", "''"));
                if (p_oParams.filter.description != null)
                    l_strfilter += String.Format(" AND LST.BANKDESC LIKE N'%{0}%'", p_oParams.filter.description.Replace("'", "''"));
                l_oConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                l_oCmd.ActiveConnection = l_oConn;
                bool isConnORA = p_oLoggedUser.IsOracleConnection();
                // Groups notification rows by bank, currency, origin and creation date, summing
                // debits, credits, operations and CORRDOM. The account filter sits on T before
                // grouping because LOCALACCOUNTID is no longer available once rows are grouped.
                string l_strSQLBase = String.Format("SELECT LIBBANK, ({0} = LIBBANK) AS BANKDESC, ACCOUNTCURRENCY, ORIGIN, COUNT(*) AS NBACCOUNTS, CREATIONDATE, " +
                                                    "SUM(SUMOFDEBITENTRIES) AS SUMOFDEBITENTRIES, SUM(SUMOFCREDITENTRIES) AS SUMOFCREDITENTRIES, SUM(NBOPE) AS NBOPE, SUM(CORRDOM) AS CORRDOM FROM ({1}) T" +
                                                    ((p_oParams.filter.account == null) ? "" : String.Format(" WHERE T.LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''"))) +
                                                    " GROUP BY LIBBANK, ACCOUNTCURRENCY, ORIGIN, CREATIONDATE", m_strBankDesc, m_GetNotificationSQL(true, p_oParams.filter.type, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, isConnORA));
                // A correlated MAX over the same base query keeps only each group's most recent
                // CREATIONDATE. NBTYPE counts the distinct BTCINTERNE values among entries of
                // notifications with that row's date, currency, origin (VPNAME) and bank, under
                // the status condition built for alias E2.
                string l_strSQL = String.Format("(SELECT LST2.*, " +
                                                string.Format("(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2, DTSACCTNTF_NOTIFICATION T2, DTSPAYAGENCE, DTSPAYCPTE WHERE E2.IDNTF = T2.IDNTF AND DTSPAYAGENCE.CODEAGENCE = DTSPAYCPTE.CODEAGENCE AND DTSPAYCPTE.COMPTE = T2.LOCALACCOUNTID AND " + m_CastTimeStampFieldToSQLDate("T2.CREATIONDATETIME", isConnORA) + " = LST2.CREATIONDATE AND T2.ACCOUNTCURRENCY = LST2.ACCOUNTCURRENCY AND T2.VPNAME = LST2.ORIGIN AND DTSPAYAGENCE.LIBBANK = LST2.LIBBANK "
                                                             + " AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' " // exclusion des opérations _NO_MVT_SAGE_
                                                             + " {1} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE ", p_oLoggedUser.Code, m_GetStatusSQL("E2", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus)) +

                                                " FROM ({0}) LST2 WHERE LST2.CREATIONDATE = (SELECT MAX(CREATIONDATE) FROM ({0}) LST3 WHERE LST3.LIBBANK = LST2.LIBBANK AND LST3.ACCOUNTCURRENCY = LST2.ACCOUNTCURRENCY AND LST3.ORIGIN = LST2.ORIGIN)"
                                                + ") LST WHERE LIBBANK IS NOT NULL {1}", l_strSQLBase, l_strfilter);

                // Rows are numbered in the requested sort order and cut to one 1-based page; for
                // example, currentPage 3 with pageSize 20 gives SQLROWNUM BETWEEN 41 AND 60.
                l_oCmd.CommandText = String.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                                                   m_GetBankNotificationSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), l_strSQL, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                l_oRs = l_oCmd.Execute(out var l_vRA, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                while(!l_oRs.EOF)
				{
                    OperationBankNotification l_oOperationBankNotification = new OperationBankNotification();
                    // Rows are converted in the order the query returned them, so the list keeps
                    // the page's sort order.
                    m_FillOperationBankNotification(l_oOperationBankNotification, l_oRs, p_oLoggedUser.GetUserLanguageCulture(), lstCcy);
                    l_lstOperationBankNotification.Add(l_oOperationBankNotification);
                    l_oRs.MoveNext();
				}
                l_oRs.Close();
                l_oCmd = null;

                // The count query wraps l_strSQL without ROW_NUMBER, so it counts every matching
                // group, not just the current page.
                if (p_oParams.bGetCount)
				{
                    l_oCmd = new ADODB.Command();
                    l_oCmd.ActiveConnection = l_oConn;
                    l_oCmd.CommandText = string.Format("SELECT COUNT(*) FROM {0}", l_strSQL);
                    l_oRs = l_oCmd.Execute(out l_vRA, Missing.Value, (int)ADODB.CommandTypeEnum.adCmdUnspecified);
                    // The cast to int requires the provider to return the COUNT as a 32-bit
                    // integer.
                    if (!l_oRs.EOF)
                        p_iCount = (int)l_oRs.Fields[0].Value;
                }

                l_oConn.Close();
                l_oConn = null;
            }
            catch (Exception e)
            {
                // The connection is closed only if it is still open, so a failure before Open or
                // after the normal Close is not closed twice.
                if (l_oConn != null && l_oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    l_oConn.Close();
                throw e;
            }

            return l_lstOperationBankNotification;

        }
    

 

        /// <summary>
        /// Amounts use the "N" format with the currency's decimal count; for example, 1234.5 with 2
        /// decimals under en-US gives "1,234.50".
        /// </summary>
        private static void m_FillOperationBankNotificationHisto(OperationBankNotificationHisto p_oOperationBankNotificationHisto, ADODB.Recordset p_oRs, System.Globalization.CultureInfo culture, List<Ccy> l_lstCcy, string p_oCurr)
        {
            p_oOperationBankNotificationHisto.creationdate = ((DateTime)p_oRs["CREATIONDATE"]).ToString("d", culture);
            p_oOperationBankNotificationHisto.nbaccounts = (int)p_oRs["NBACCOUNTS"];
            short l_sCcyDec = m_GetCurrencynbDec(l_lstCcy, p_oCurr);
            // A NULL total is shown as a formatted zero rather than left blank.
            p_oOperationBankNotificationHisto.totdebit = (DBNull.Value.Equals(p_oRs["TOTDEB"]) ? decimal.Zero : (decimal)p_oRs["TOTDEB"]).ToString(String.Format("N{0}", l_sCcyDec), culture);
            p_oOperationBankNotificationHisto.totcredit = (DBNull.Value.Equals(p_oRs["TOTCRED"]) ? decimal.Zero : (decimal)p_oRs["TOTCRED"]).ToString(String.Format("N{0}", l_sCcyDec), culture);
            // NULL counts become 0, while NBACCOUNTS above is cast directly and must not be NULL.
            p_oOperationBankNotificationHisto.nbtype = DBNull.Value.Equals(p_oRs["NBTYPE"]) ? 0 : (int)p_oRs["NBTYPE"];
            p_oOperationBankNotificationHisto.nbope = DBNull.Value.Equals(p_oRs["NBOPE"]) ? 0 : (int)p_oRs["NBOPE"];
            p_oOperationBankNotificationHisto.corrdom = DBNull.Value.Equals(p_oRs["CORRDOM"]) ? 0 : (int)p_oRs["CORRDOM"];
        }
    }


}

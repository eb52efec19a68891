/*
 * Reads one page of consolidated notification history. Each result row is one creation date,
 * aggregated over the history rows of a single origin for the accounts that a group reaches. The
 * query is built in three layers around the history SQL from m_GetHistoSQL: the rows are filtered,
 * then grouped by date, then numbered for paging. m_AppendConsolidatedFilterParameters binds the
 * positional parameters for the finished text, and m_FillOperationConsolidatedNotificationHisto
 * maps each row. An optional second query over the same grouped text returns the number of dates
 * through the ref count.
 */
using System;
using System.Collections.Generic;
using System.Web;
using System.Globalization;

using ADODB;

using UMAPILib;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    public partial class OPESTMT
    {
        /// <summary>
        /// Returns up to pageSize date rows for page currentPage, which the paging arithmetic
        /// treats as 1-based. p_iCount is written only when bGetCount is set and the count query
        /// returns a row; otherwise it keeps the caller's value.
        /// </summary>
        public List<OperationConsolidatedNotificationHisto> OperationConsolidatedNotificationsHisto(UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {
            List<OperationConsolidatedNotificationHisto> lstConsolidatedNotification = new List<OperationConsolidatedNotificationHisto>();
            Connection oConnection = null; _Command oCommand = null; Recordset oRecordset = null;

            try
            {
                Currency oCurrency = new Currency();
                // The user's language code picks the locale id passed to the currency list. "0C"
                // and "0A" each have their own id, and any other code falls back to 1033.
                List<Ccy> ccyList = oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                oConnection = new Connection();
                oConnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);

                oCommand = new Command();
                oCommand.ActiveConnection = oConnection;
                oCommand.CommandType = CommandTypeEnum.adCmdText;

                bool bIsOracle = p_oLoggedUser.IsOracleConnection();

                string sGroup = p_oParams.filter.group;
                string sOrigin = p_oParams.filter.origin;

                // Keeps history rows of one origin whose account the group reaches in one of three
                // ways, chosen by element subtypes 0, 1 and 2: through the account's VPNAME,
                // through the bank label of its agency, or through the account number itself.
                // UNION ALL may list an account twice, which does not change the IN test.
                string sqlConsolidatedHistoNotification = string.Format(
                    @"SELECT * FROM ({0}) T WHERE ORIGIN = ? AND LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN " +
                    @"(SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = ?) " +
                    @"UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN " +
                    @"(SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = ?) " +
                    @"UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN " +
                    @"(SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = ?))",
                    m_GetHistoSQL(true, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, bIsOracle)
                );

                // Dates are inlined as SQL literals rather than parameters, so they add no
                // placeholder and do not shift the parameter order. The filter strings must be
                // yyyy-MM-dd, or ParseExact throws.
                if (p_oParams.filter.searchdatefrom != null)
                    sqlConsolidatedHistoNotification += string.Format(@" AND CREATIONDATE >= {0}",
                        Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture),
                        p_oLoggedUser.Workgroup));

                // The upper bound is exclusive, so rows created on the searchdateto day itself are
                // left out.
                if (p_oParams.filter.searchdateto != null)
                    sqlConsolidatedHistoNotification += string.Format(@" AND CREATIONDATE < {0}",
                        Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture),
                        p_oLoggedUser.Workgroup));

                // Groups the filtered rows by CREATIONDATE. A currency is kept only when every row
                // of that date shares it; two rows in different currencies give NULL. NBTYPE
                // counts the distinct BTCINTERNE values among entries of notifications created
                // that date whose VPNAME equals the origin, using the same group accounts and
                // status filter and ignoring the _NO_MVT_SAGE_ marker.
                sqlConsolidatedHistoNotification =
                    @"(SELECT " +
                    @"CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN NULL ELSE MIN(ACCOUNTCURRENCY) END AS ACCOUNTCURRENCY, CREATIONDATE, COUNT(LOCALACCOUNTID) AS NBACCOUNTS, " +
                    string.Format(@"(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2, DTSACCTNTF_NOTIFICATION T2, DTSGROUP WHERE E2.IDNTF = T2.IDNTF AND " + m_CastTimeStampFieldToSQLDate("T2.CREATIONDATETIME", bIsOracle) + " = T.CREATIONDATE AND T2.VPNAME = ? AND " +
                        @"T2.LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN(SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = ?) " +
                        @"UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = ?) " +
                        @"UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = ?)) " +
                        @"AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' {0} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE, ", m_GetStatusSQL("E2", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus)) +
                        @"SUM(TOTDEB) AS TOTDEB, SUM(TOTCRED) AS TOTCRED, SUM(NBOPE) AS NBOPE, SUM(CORRDOM) AS CORRDOM " +
                        string.Format(@"FROM ({0}) T GROUP BY CREATIONDATE) T", sqlConsolidatedHistoNotification);

                // Numbers the dates newest first and keeps one page. For example, page 3 with size
                // 20 gives rows 41 to 60.
                oCommand.CommandText =
                     @"SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY CREATIONDATE DESC) SQLROWNUM, T.* " +
                     string.Format(@"FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}", sqlConsolidatedHistoNotification, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);
                // Parameters are positional, so they are appended after the final text is set and
                // in the order of its ? marks.
                m_AppendConsolidatedFilterParameters(oCommand, sGroup, sOrigin);

                object oRecordsAffected;
                object oParameters = Type.Missing;
                oRecordset = oCommand.Execute(out oRecordsAffected, ref oParameters, -1);

                while (!oRecordset.EOF)
                {
                    OperationConsolidatedNotificationHisto oOperationConsolidatedNotification = new OperationConsolidatedNotificationHisto();
                    m_FillOperationConsolidatedNotificationHisto(oOperationConsolidatedNotification, oRecordset, p_oLoggedUser.GetUserLanguageCulture(), ccyList);
                    lstConsolidatedNotification.Add(oOperationConsolidatedNotification);
                    oRecordset.MoveNext();
                }
                oRecordset.Close();

                oCommand = null;

                // Counts grouped dates, not history rows. It runs on a fresh command that is given
                // the same eight bindings.
                if (p_oParams.bGetCount)
                {
                    _Command oCommand2 = new Command();
                    oCommand2.ActiveConnection = oConnection;
                    oCommand2.CommandType = CommandTypeEnum.adCmdText;
                    oCommand2.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sqlConsolidatedHistoNotification);
                    m_AppendConsolidatedFilterParameters(oCommand2, sGroup, sOrigin);
                    oParameters = Type.Missing;
                    Recordset oRecordsetCount = oCommand2.Execute(out oRecordsAffected, ref oParameters, -1);

                    if (!oRecordsetCount.EOF)
                        p_iCount = (int)oRecordsetCount.Fields[0].Value;
                }

                oConnection.Close();
                oConnection = null;
            }
            catch (Exception ex)
            {
                // Only an open connection is closed before the exception is rethrown.
                if (oConnection != null && oConnection.State == (int)ObjectStateEnum.adStateOpen)
                    oConnection.Close();
                throw ex;
            }
            return lstConsolidatedNotification;
        }

        private static void m_AppendConsolidatedFilterParameters(_Command p_oCommand, string p_sGroup, string p_sOrigin)
        {
            // Follows the order of the ? marks in the final text. The NBTYPE subquery comes first,
            // with T2.VPNAME taking the origin and its three lookups taking the group. The inner
            // ORIGIN filter and its three group lookups come after it.
            string[] aValues = { p_sOrigin, p_sGroup, p_sGroup, p_sGroup, p_sOrigin, p_sGroup, p_sGroup, p_sGroup };
            foreach (string sValue in aValues)
            {
                string sText = sValue ?? string.Empty;
                // A null value becomes empty, and the declared size is at least 1 so that an empty
                // value still gets a nonzero length.
                p_oCommand.Parameters.Append(p_oCommand.CreateParameter(string.Empty, DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, sText.Length), sText));
            }
        }
    }
}

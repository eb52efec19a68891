/*
 * Returns one page of operation notification history rows for a single origin, account and
 * currency. OperationNotificationsHisto wraps the SQL from m_GetHistoSQL in a filter and numbers
 * the rows newest first. It then fetches one page over an ADODB connection and turns each row into
 * culture-formatted strings through m_FillOperationNotificationHisto. A currency list, loaded on
 * every call, gives the decimal places used for amounts. When asked, a second COUNT query over the
 * same filter returns the total through a ref parameter.
 */
namespace DALLEMEX
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Data.Common;
    using UMAPILib;

    using DTSCOMMONPAY;
    using ADODB;

    /// <summary>
    /// Classe des opérations de relevé de compte / Class of operations of account statement
    /// </summary>
    public partial class OPESTMT
    {
        #region Méthodes privées / Private methods
        /// <summary>
        /// Copies the current recordset row into the notification object. Dates and amounts are
        /// turned into display strings in the given culture.
        /// </summary>
        private static void m_FillOperationNotificationHisto(OPESTMT.OperationNotificationHisto p_oOperationNotificationHisto
                                                                , ADODB.Recordset p_oRs
                                                                , CultureInfo culture
                                                                , List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy)
        {
            // The "d" short date pattern depends on the culture, so the same date can read
            // 31/12/2023 or 12/31/2023.
            p_oOperationNotificationHisto.creationdate = Convert.ToDateTime(p_oRs["CREATIONDATE"]).ToString("d", culture);
            p_oOperationNotificationHisto.accountcurr = Convert.ToString(p_oRs["ACCOUNTCURRENCY"]);
            // The number of decimals comes from the account currency. With 2, the format is "N2",
            // so 1234.5 in en-US becomes "1,234.50".
            short nbdec = m_GetCurrencynbDec(l_lstCcy, p_oOperationNotificationHisto.accountcurr) ;
            // A database NULL count becomes 0 here and in the NBOPE and CORRDOM fields below.
            p_oOperationNotificationHisto.nbtype = DBNull.Value.Equals(p_oRs["NBTYPE"]) ? 0 : Convert.ToInt32(p_oRs["NBTYPE"]);
            // A NULL total is read as 0 before formatting, so an account with no debits shows
            // "0.00" when nbdec is 2.
            p_oOperationNotificationHisto.totdebit = Convert.ToDecimal(System.DBNull.Value.Equals(p_oRs["TOTDEB"]) ? 0 : p_oRs["TOTDEB"]).ToString(string.Format("N{0}", nbdec), culture);
            p_oOperationNotificationHisto.totcredit = Convert.ToDecimal(System.DBNull.Value.Equals(p_oRs["TOTCRED"]) ? 0 : p_oRs["TOTCRED"]).ToString(string.Format("N{0}", nbdec), culture);
            p_oOperationNotificationHisto.nbope = DBNull.Value.Equals(p_oRs["NBOPE"]) ? 0 : Convert.ToInt32(p_oRs["NBOPE"]);
            p_oOperationNotificationHisto.corrdom = DBNull.Value.Equals(p_oRs["CORRDOM"]) ? 0 : Convert.ToInt32(p_oRs["CORRDOM"]);
        }

        /// <summary>
        /// Double les apostrophes d'une valeur littérale SQL / Doubles the quotes of a SQL literal value
        /// </summary>
        private static string m_SqlEscape(string p_sValue)
        {
            // A null value stays null. For example, O'Neil becomes O''Neil, so the value stays
            // inside one SQL string literal.
            return p_sValue == null ? null : p_sValue.Replace("'", "''");
        }
        #endregion Méthodes privées / Private methods

        #region Méthodes publiques / Public methods
        /// <summary>
        /// Retourne la liste paginée des notifications d'opérations de l'historique 
        /// </summary>
        /// <param name="p_oLoggedUser">Utilisateur connecté / Logged user</param>
        /// <param name="p_oParams">Filtre et pagination / Filter and paging</param>
        /// <param name="p_iCount">Nombre total d'enregistrements / Total record count</param>
        /// <returns>Liste des notifications d'opérations de la page demandée / List of operation notifications of the requested page</returns>
        public List<OPESTMT.OperationNotificationHisto> OperationNotificationsHisto(UMAPIUser p_oLoggedUser
                                                                                        , OPESTMT.sqlparamsnotif p_oParams
                                                                                        , ref int p_iCount)
        {
            List<OPESTMT.OperationNotificationHisto> opeList = new List<OPESTMT.OperationNotificationHisto>();
            Connection oRSConn = new ADODB.Connection();
            Command oRSCommand = new ADODB.Command();
            Recordset oRSHisto = new ADODB.Recordset();

            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency cur = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // Maps the user's language code to a culture ID for the currency names: "0C" gives
                // 1036, "0A" gives 1034, and any other code gives 1033.
                int lang = p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033;
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> l_lstCcy = cur.GetCcyList(lang);

                oRSConn.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                oRSCommand.ActiveConnection = oRSConn;

                // The Oracle flag is passed to m_GetHistoSQL so the inner SQL can suit that
                // database.
                var bIs12C = p_oLoggedUser.IsOracleConnection();
                // The history query becomes a derived table named T. Both the paging query and the
                // COUNT query select from this same filter text, so they always match.
                string sqlfilter = string.Format("({0}) T WHERE ORIGIN = N'{1}' AND LOCALACCOUNTID = N'{2}' AND ACCOUNTCURRENCY = N'{3}'"
                                    , m_GetHistoSQL(false, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, bIs12C)
                                    , m_SqlEscape(p_oParams.filter.origin)
                                    , m_SqlEscape(p_oParams.filter.account)
                                    , m_SqlEscape(p_oParams.filter.accountcurr));
                // Dates must be exactly yyyy-MM-dd, or ParseExact throws. The start date is
                // inclusive, while the end date below is exclusive.
                if (p_oParams.filter.searchdatefrom != null) sqlfilter += string.Format(" AND CREATIONDATE >= {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchdateto != null) sqlfilter += string.Format(" AND CREATIONDATE < {0}", Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                // Row numbers start at 1 and follow CREATIONDATE descending. For example,
                // currentPage 3 with pageSize 20 gives rows 41 to 60.
                oRSCommand.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY CREATIONDATE DESC) SQLROWNUM, T.* FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}"
                                                        , sqlfilter
                                                        , (p_oParams.currentPage - 1) * p_oParams.pageSize + 1
                                                        , p_oParams.currentPage * p_oParams.pageSize);
                oRSHisto = oRSCommand.Execute();

                while (!oRSHisto.EOF)
                {
                    OPESTMT.OperationNotificationHisto oOperationNotificationHisto = new OPESTMT.OperationNotificationHisto();
                    m_FillOperationNotificationHisto(oOperationNotificationHisto
                                                    , oRSHisto
                                                    , p_oLoggedUser.GetUserLanguageCulture(), l_lstCcy);
                    opeList.Add(oOperationNotificationHisto);
                    oRSHisto.MoveNext();
                }
                oRSHisto.Close();
                // When bGetCount is false, no count query runs and p_iCount keeps the value the
                // caller passed in.
                oRSCommand = null;
                if (p_oParams.bGetCount)
                {
                    oRSCommand = new Command();
                    oRSCommand.ActiveConnection = oRSConn;
                    oRSCommand.CommandText = string.Format("SELECT COUNT(*) FROM {0}", sqlfilter);
                    oRSHisto = oRSCommand.Execute();
                    // The count is the first column of the single result row.
                    if (!oRSHisto.EOF) p_iCount = (int)oRSHisto.Fields[0].Value;
                }

                oRSConn.Close();
                oRSConn = null;
            }
            catch (Exception ex)
            {
                // The connection is closed only if it is still open, and the exception is then
                // passed on to the caller.
                if (oRSConn != null && oRSConn.State == (int)ObjectStateEnum.adStateOpen) oRSConn.Close();
                throw ex;
            }
            return opeList;
        }
        #endregion Méthodes publiques / Public methods
    }
}

/*
 * Builds and runs one paged SQL query that gives consolidated balance history for a group of
 * accounts, with one row per event date, and turns each row into an
 * AccountConsolidatedBalanceHisto. The SQL is built in layers: an account filter taken from group
 * definitions, a FROM clause that pairs accounts with booking or value dates, per-account balance
 * SQL from m_GetBalanceHistoSQL or m_GetBalanceValueHistoSQL, optional date and balance filters, a
 * GROUP BY EVTDATE aggregation, and ROW_NUMBER paging. When asked, the same unpaged aggregation is
 * reused for a COUNT(*). One ADODB connection serves both commands and is closed at the end or on
 * error.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using UMAPILib;

using ADODB;

namespace DALLEMEX
{
   public partial class ACCTSTMT
    {
          /// <summary>
          /// p_bOpeDate picks booking dates over value dates, and p_bUseIntradays adds the
          /// DTSACCTRPT report tables through UNION. p_iCount is written only when
          /// p_oParams.bGetCount is set and the count query returns a row.
          /// </summary>
          public List<AccountConsolidatedBalanceHisto> AccountConsolidatedBalancesHisto(UMAPIUser p_oLoggedUser, ACCTSTMT.sqlparamsbal p_oParams, ref int p_iCount, bool p_bOpeDate, bool p_bUseIntradays)
        {
            List<AccountConsolidatedBalanceHisto> oRet = new List<AccountConsolidatedBalanceHisto>();

            ADODB.Connection oConn = new ADODB.Connection();
            ADODB.Command oCmd = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();

            try
            {
                DTSCOMMONPAY.SERVEROBRLib.Currency oCcyParser = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                // The currency list is loaded once, before the connection opens, and is handed to
                // every row fill. The user's Lang code picks the numeric argument, and any other
                // code falls through to 1033.
                List<DTSCOMMONPAY.SERVEROBRLib.Ccy> lstCcy = oCcyParser.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033);


                m_OpenConnection(oConn, p_oLoggedUser);

                oCmd.ActiveConnection = oConn;

                bool bIsOracle = p_oLoggedUser.IsOracleConnection();

                // These cast expressions are built for the database kind in bIsOracle and are
                // reused in several fragments below.
                string strEntryValueDate = m_CastTimeStampFieldToSQLDate("VALUEDATETIME", bIsOracle);
                string strEntryBookDate = m_CastTimeStampFieldToSQLDate("BOOKINGDATETIME", bIsOracle);

                // Quotes are doubled so the values can sit inside N'...' literals. A null filter
                // becomes an empty string, so the query then compares VPNAME or GRPNAME with N''.
                string strOrigin = (p_oParams.filter.origin ?? "").Replace("'", "''");
                string strGroup = (p_oParams.filter.group ?? "").Replace("'", "''");

                // LOCALACCOUNTID must belong to the union of three kinds of group element.
                // GRPSUBTYPE 0 matches elements against the VPNAME of DTSPAYCPTE, subtype 1
                // matches them against the bank label through the agency join, and subtype 2
                // matches account numbers directly. Duplicates from UNION ALL do not change the IN
                // test.
                string strAdd = string.Format
                (@" AND LOCALACCOUNTID IN 
                    (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 0 AND E.GRPNAME = N'{0}')
                    UNION ALL
                    SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 1 AND E.GRPNAME = N'{0}')
                    UNION ALL
                    SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT E, DTSGROUP G WHERE E.GRPNAME = G.GRPNAME AND G.GRPTYPE = 0 AND G.GRPSUBTYPE = 2 AND E.GRPNAME = N'{0}')) ", strGroup
                );

                // T10 holds the accounts and T11 the dates, and the comma join crosses them, so
                // every account gets a row for every date found in any matching entry. Without
                // intradays, GROUP BY and DISTINCT remove duplicates; with intradays those
                // keywords are dropped and UNION removes them instead. The value-date branch also
                // keeps only account and currency pairs that have a non-null DATE_SVALEUR and
                // SOLDE_VALEUR, and only entry value dates strictly after DATE_SVALEUR.
                string strBalFrom = p_bOpeDate ?
                    string.Format
                    (@"(SELECT T10.LOCALACCOUNTID, T10.ACCOUNTCURRENCY, T10.VPNAME, {1} AS BOOKINGDATETIME FROM
                        (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME FROM DTSACCTSTMT_STATEMENT S WHERE S.VPNAME = N'{0}' {2}{3}{4}) T10, (
                        SELECT {5}{6} AS BOOKINGDATETIME FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S WHERE S.IDSTMT = E.IDSTMT AND E.BOOKINGDATETIME IS NOT NULL AND S.VPNAME = N'{0}' {2}{7}) T11) T1 ",
                        strOrigin, m_CastTimeStampFieldToSQLDate("T11.BOOKINGDATETIME", bIsOracle), strAdd,
                        p_bUseIntradays ? "" : " GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME",
                        p_bUseIntradays ? string.Format(" UNION SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, R.VPNAME FROM DTSACCTRPT_REPORT R WHERE R.VPNAME = N'{0}' {1}", strOrigin, strAdd) : " ",
                        p_bUseIntradays ? "" : "DISTINCT ", strEntryBookDate,
                        p_bUseIntradays ? string.Format(" UNION SELECT {1} AS BOOKINGDATETIME FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R WHERE R.IDRPT = E.IDRPT AND E.BOOKINGDATETIME IS NOT NULL AND R.VPNAME = N'{0}' {2}", strOrigin, strEntryBookDate, strAdd) : " ")
                    :
                    string.Format
                    (@"(SELECT T10.LOCALACCOUNTID, T10.ACCOUNTCURRENCY, T10.VPNAME, {1} AS VALUEDATETIME  FROM
                        (SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME FROM DTSACCTSTMT_STATEMENT S, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE_CURRENCY) C WHERE S.LOCALACCOUNTID = C.COMPTE AND S.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.SOLDE_VALEUR IS NOT NULL AND S.VPNAME = N'{0}' {2}{3}{4}) T10, (
                        SELECT {5}{6} AS VALUEDATETIME FROM DTSACCTSTMT_ENTRY E, DTSACCTSTMT_STATEMENT S, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE_CURRENCY) C WHERE S.IDSTMT = E.IDSTMT AND S.LOCALACCOUNTID = C.COMPTE AND S.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.SOLDE_VALEUR IS NOT NULL 
                        AND E.VALUEDATETIME IS NOT NULL AND {7} > C.DATE_SVALEUR AND S.VPNAME = N'{0}' {2}{8}) T11) T1 ",
                        strOrigin, m_CastTimeStampFieldToSQLDate("T11.VALUEDATETIME", bIsOracle), strAdd,
                        p_bUseIntradays ? "" : " GROUP BY LOCALACCOUNTID, ACCOUNTCURRENCY, S.VPNAME",
                        p_bUseIntradays ? string.Format(" UNION SELECT LOCALACCOUNTID, ACCOUNTCURRENCY, R.VPNAME FROM DTSACCTRPT_REPORT R, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE_CURRENCY) C WHERE R.LOCALACCOUNTID = C.COMPTE AND R.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.SOLDE_VALEUR IS NOT NULL AND R.VPNAME = N'{0}' {1}", strOrigin, strAdd) : " ",
                        p_bUseIntradays ? "" : "DISTINCT ", strEntryValueDate,
                        m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", bIsOracle),
                        p_bUseIntradays ? string.Format(" UNION SELECT {1} AS VALUEDATETIME FROM DTSACCTRPT_ENTRY E, DTSACCTRPT_REPORT R, (SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE UNION ALL SELECT COMPTE, DEVISE, DATE_SVALEUR, SOLDE_VALEUR FROM DTSPAYCPTE_CURRENCY) C WHERE R.IDRPT = E.IDRPT AND R.LOCALACCOUNTID = C.COMPTE AND R.ACCOUNTCURRENCY = C.DEVISE AND C.DATE_SVALEUR IS NOT NULL AND C.SOLDE_VALEUR IS NOT NULL AND E.VALUEDATETIME IS NOT NULL AND {2} > C.DATE_SVALEUR AND R.VPNAME = N'{0}' {3}", strOrigin, strEntryValueDate, m_CastTimeStampFieldToSQLDate("E.VALUEDATETIME", bIsOracle), strAdd) : " ");

                // The per-account balance SQL supplies the EVTDATE, BALANCE and VARIATION columns
                // that the filters and the outer aggregation use. Rows with no account are dropped
                // here.
                string strOneQueryBal = string.Format("SELECT * FROM ({0}) T WHERE LOCALACCOUNTID IS NOT NULL", p_bOpeDate ? m_GetBalanceHistoSQL(strBalFrom, p_bUseIntradays, bIsOracle) : m_GetBalanceValueHistoSQL(strBalFrom, p_bUseIntradays, bIsOracle));

                // The dates must be exactly yyyy-MM-dd, otherwise ParseExact throws and the catch
                // below passes the error on. The range includes searchdatefrom and excludes
                // searchdateto itself.
                if (p_oParams.filter.searchdatefrom != null) strOneQueryBal += string.Format(" AND EVTDATE >= {0}", UMAPILib.Schema.SQLDate(System.DateTime.ParseExact(p_oParams.filter.searchdatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));
                if (p_oParams.filter.searchdateto != null) strOneQueryBal += string.Format(" AND EVTDATE < {0}", UMAPILib.Schema.SQLDate(System.DateTime.ParseExact(p_oParams.filter.searchdateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup));

                // The amounts are parsed and written back with the invariant culture, so the SQL
                // always gets a dot as decimal separator whatever the server culture is. Both
                // balance bounds are inclusive.
                if (p_oParams.filter.searchclosbalfrom != null)
                    strOneQueryBal += string.Format(" AND BALANCE >= {0}", Convert.ToDecimal(p_oParams.filter.searchclosbalfrom, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture));
                if (p_oParams.filter.searchclosbalto != null)
                    strOneQueryBal += string.Format(" AND BALANCE <= {0}", Convert.ToDecimal(p_oParams.filter.searchclosbalto, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture));

                // Groups every account row of one EVTDATE. If the accounts hold more than one
                // currency, the currency is NULL and BALANCE and VARIATION are 0. For example, EUR
                // balances of 100 and 50 give EUR, 150 and NBACCOUNTS 2, while one EUR and one USD
                // account give NULL, 0 and 2. In booking mode TYPE_BALANCE and TYPE_VARIATION
                // count the rows with codes 4 and 3; in value mode they are 0.
                string strOuterQuery =
                    string.Format(@"(SELECT
                                        CASE
                                            WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN NULL
                                            ELSE MIN(ACCOUNTCURRENCY)
                                        END AS ACCOUNTCURRENCY,
                                    EVTDATE, {0} AS TYPE_BALANCE, {1} AS TYPE_VARIATION,
                                        CASE
                                            WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0
                                            ELSE SUM(BALANCE)
                                        END AS BALANCE,
                                        CASE
                                            WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN 0
                                            ELSE SUM(VARIATION)
                                        END AS VARIATION,
                                    COUNT(LOCALACCOUNTID) AS NBACCOUNTS 
                                    FROM ({2}) T
                                    GROUP BY EVTDATE
                                    ) T",
                    p_bOpeDate ? "SUM(CASE WHEN TYPE_BALANCE = 4 THEN 1 ELSE 0 END)" : "0",
                    p_bOpeDate ? "SUM(CASE WHEN TYPE_VARIATION = 3 THEN 1 ELSE 0 END)" : "0",
                    strOneQueryBal);

                // Rows are numbered newest date first. A pageSize of 20 gives rows 1 to 20 on page
                // 1 and rows 41 to 60 on page 3. A currentPage of 0 gives BETWEEN -19 AND 0, which
                // matches no row.
                oCmd.CommandText = string.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY EVTDATE DESC) SQLROWNUM, T.* FROM {0}) TAB WHERE TAB.SQLROWNUM BETWEEN {1} AND {2}", strOuterQuery, (p_oParams.currentPage - 1) * p_oParams.pageSize + 1, p_oParams.currentPage * p_oParams.pageSize);

                Object oAffected;
                oRs = oCmd.Execute(out oAffected, System.Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                while (!oRs.EOF)
                {
                    AccountConsolidatedBalanceHisto oBalance = new AccountConsolidatedBalanceHisto();

                    // Each current row is mapped with the user's culture and the currency list
                    // loaded above.
                    m_FillAccountConsolidatedBalanceHisto(oBalance, oRs, p_oLoggedUser.GetUserLanguageCulture(), lstCcy);

                    oRet.Add(oBalance);

                    oRs.MoveNext();
                }

                oRs.Close();

                // The paging command is released, and oRs is reused below for the count result.
                oCmd = null;

                if (p_oParams.bGetCount)
                {
                    ADODB.Command oCount = new ADODB.Command();

                    oCount.ActiveConnection = oConn;

                    // Counts the unpaged aggregated rows, that is, the distinct event dates after
                    // filtering, not accounts.
                    oCount.CommandText = string.Format("SELECT COUNT(*) FROM {0}", strOuterQuery);

                    oRs = oCount.Execute(out oAffected, System.Type.Missing, (int)ADODB.CommandTypeEnum.adCmdUnspecified);

                    // If no row comes back, p_iCount keeps the value the caller passed in.
                    if (!oRs.EOF)
                        p_iCount = (int)oRs.Fields[0].Value;

                }

                oConn.Close();

                oConn = null;
            }
            catch (System.Exception e)
            {
                // On failure the shared connection is closed if it is still open, and the
                // exception goes on to the caller.
                if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen) oConn.Close();

                throw e;
            }

            return oRet;
        }
    }
}

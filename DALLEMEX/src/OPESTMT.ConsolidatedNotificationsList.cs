/*
 * Builds and runs a paged SQL query that lists consolidated notification totals the logged-in user
 * can see, keeping only the latest creation date for each group and origin, and maps each row into
 * an OperationConsolidatedNotification. The notification SQL from m_GetNotificationSQL is wrapped
 * in an aggregate that is limited to public or user-owned groups. A second wrapper picks the
 * latest date, adds an NBTYPE count and applies the group and origin filters. ROW_NUMBER then
 * selects one page. Optionally, the same FROM expression is counted to fill p_iCount, all over one
 * ADODB connection that is closed on success or failure.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Newtonsoft.Json;
using UMAPILib;
using DTSCOMMONPAY.SERVEROBRLib;

namespace DALLEMEX
{
    public partial class OPESTMT
    {

		public List<OperationConsolidatedNotification> OperationConsolidatedNotificationsList(UMAPILib.UMAPIUser p_oLoggedUser, sqlparamsnotif p_oParams, ref int p_iCount)
        {
            List<OperationConsolidatedNotification> _esresultFinal = new List<OperationConsolidatedNotification>();
            ADODB.Connection _oconnection = new ADODB.Connection();
            ADODB.Command _ocmdGetNotification = new ADODB.Command();
            ADODB.Recordset _oRecord = new ADODB.Recordset(); 
            try
            {
                Currency _oCurrency = new Currency();
                // Maps the user's Lang code to the value passed to GetCcyList: "0C" gives 1036,
                // "0A" gives 1034, and anything else gives 1033.
                List<Ccy> _ocurrencies = _oCurrency.GetCcyList(p_oLoggedUser.Lang == "0C" ? 1036 : p_oLoggedUser.Lang == "0A" ? 1034 : 1033); 


                string _GroupFilter = "";
                // These filters go on the outer LST alias, so they apply after the latest-date
                // selection. Single quotes are doubled to keep the value a literal, so O'Neil
                // becomes O''Neil.
                if (p_oParams.filter.group != null) _GroupFilter += string.Format(" AND LST.GRPNAME = N'{0}'", p_oParams.filter.group.Replace("'", "''"));
                if (p_oParams.filter.origin != null) _GroupFilter += string.Format(" AND LST.ORIGIN = N'{0}'", p_oParams.filter.origin.Replace("'", "''"));
                _oconnection.Open(p_oLoggedUser.ActiveConnection, "", "", -1);
                _ocmdGetNotification.ActiveConnection = _oconnection;
                bool _bOracle = p_oLoggedUser.IsOracleConnection();
                // The currency is reported only when every account in the group shares it. If a
                // group mixes EUR and USD accounts, MIN differs from MAX and ACCOUNTCURRENCY is
                // NULL.
                string _Notif = string.Format(
                        "SELECT GRPNAME, ORIGIN, CASE WHEN MIN(ACCOUNTCURRENCY) <> MAX(ACCOUNTCURRENCY) THEN NULL ELSE MIN(ACCOUNTCURRENCY) END AS ACCOUNTCURRENCY, COUNT(*) AS NBACCOUNTS, CREATIONDATE, SUM(SUMOFDEBITENTRIES) AS SUMOFDEBITENTRIES, SUM(SUMOFCREDITENTRIES) AS SUMOFCREDITENTRIES, SUM(NBOPE) AS NBOPE, SUM(CORRDOM) AS CORRDOM FROM ({0} " , m_GetNotificationSQL(true, p_oParams.filter.type, p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus, _bOracle));
                // An account counts for a group when the group is public or owned by the user, and
                // a type-0 group element matches it by VP name (subtype 0), bank label (subtype 1)
                // or account number (subtype 2).
                _Notif = _Notif + string.Format(@") T, DTSGROUP WHERE (DTSGROUP.GRPPUBLIC <> 0 OR DTSGROUP.GRPOWNER = N'{0}') AND T.LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 0) UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 1) UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 2))"
                        , p_oLoggedUser.Code
                        );
                // Add account filters
                _Notif = _Notif + (p_oParams.filter.account == null ? "" : string.Format(" AND LOCALACCOUNTID LIKE N'%{0}%'", p_oParams.filter.account.Replace("'", "''")));
                _Notif = _Notif + (p_oParams.filter.bank == null ? "" : string.Format(" AND LIBBANK = N'{0}'", p_oParams.filter.bank.Replace("'", "''")));
                _Notif = _Notif + (p_oParams.filter.description == null ? "" :
                    string.Format(" AND LIBBANK IN (SELECT LIBBANK FROM DTSPAYAGENCE WHERE ({0} = LIBBANK) LIKE N'%{1}%')", m_strBankDesc, p_oParams.filter.description.Replace("'", "''")));

                // One aggregated row is produced per group, origin and creation date. Later steps
                // keep only the newest date of each pair.
                _Notif = _Notif + " GROUP BY GRPNAME, ORIGIN, CREATIONDATE";

                // _Notif is inserted twice: once as LST2 and once as LST3 to find
                // MAX(CREATIONDATE) for the same group and origin. NBTYPE counts distinct
                // BTCINTERNE values on that date and origin, excluding '_NO_MVT_SAGE_' and
                // filtered by the status clause.
                string _From = string.Format(
                    @"(SELECT LST2.*, " +
                    string.Format(@"(SELECT COUNT(*) FROM (SELECT BTCINTERNE FROM DTSACCTNTF_ENTRY E2, DTSACCTNTF_NOTIFICATION T2, DTSGROUP WHERE E2.IDNTF = T2.IDNTF AND {2} = LST2.CREATIONDATE AND T2.VPNAME = LST2.ORIGIN AND (DTSGROUP.GRPPUBLIC <> 0 OR DTSGROUP.GRPOWNER = N'{0}') AND T2.LOCALACCOUNTID IN (SELECT COMPTE FROM DTSPAYCPTE WHERE VPNAME IN (SELECT CAST(TVARCHAR AS NCHAR(128)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 0) UNION ALL SELECT COMPTE FROM DTSPAYCPTE, DTSPAYAGENCE WHERE DTSPAYCPTE.CODEAGENCE = DTSPAYAGENCE.CODEAGENCE AND LIBBANK IN (SELECT TVARCHAR FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 1) UNION ALL SELECT COMPTE FROM DTSPAYCPTE WHERE COMPTE IN (SELECT CAST(TVARCHAR AS NCHAR(50)) FROM DTSGROUP_ELEMT WHERE DTSGROUP_ELEMT.GRPNAME = DTSGROUP.GRPNAME AND DTSGROUP.GRPTYPE = 0 AND DTSGROUP.GRPSUBTYPE = 2)) AND E2.BTCINTERNE <> N'_NO_MVT_SAGE_' {1} GROUP BY BTCINTERNE) NBTYPE) AS NBTYPE ", p_oLoggedUser.Code, m_GetStatusSQL("E2", p_oParams.filter.withpendingstatus, p_oParams.filter.withinfostatus), m_CastTimeStampFieldToSQLDate("T2.CREATIONDATETIME", _bOracle)) +
                    @" FROM ({0}) LST2 WHERE LST2.CREATIONDATE = (SELECT MAX(CREATIONDATE) FROM ({0}) LST3 WHERE LST3.GRPNAME = LST2.GRPNAME AND LST3.ORIGIN = LST2.ORIGIN)) LST WHERE GRPNAME IS NOT NULL {1}" ,
                    _Notif, _GroupFilter);


                // Page bounds are 1-based and inclusive. For currentPage 3 and pageSize 20, rows
                // 41 to 60 are returned.
                _ocmdGetNotification.CommandText = string.Format(@"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, LST.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}", 
                    m_GetConsolidatedNotificationSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder), 
                    _From,
                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                    p_oParams.currentPage * p_oParams.pageSize);


                object oaffectedrows;
                object oOption = Type.Missing;
                _oRecord = _ocmdGetNotification.Execute(out oaffectedrows, ref oOption, -1);
                while (!_oRecord.EOF)
                {
                    OperationConsolidatedNotification _r = new OperationConsolidatedNotification();
                    // Each row is converted using the user's culture and the currency list loaded
                    // above.
                    m_FillOperationConsolidatedNotification(_r, _oRecord, p_oLoggedUser.GetUserLanguageCulture(), _ocurrencies);
                    _esresultFinal.Add(_r);
                    _oRecord.MoveNext();
                }
                _oRecord.Close();
                // The paged command is released before the optional count reuses the still-open
                // connection.
                _ocmdGetNotification = null;
                if (p_oParams.bGetCount)
                {
                    var _ocmdGetCountNotification = new ADODB.Command();
                    _ocmdGetCountNotification.ActiveConnection = _oconnection;
                    // The count runs on the unpaged FROM expression, so p_iCount is the total
                    // number of rows across all pages.
                    _ocmdGetCountNotification.CommandText = string.Format(@"SELECT COUNT(*) FROM {0}", _From);
                    oOption = Type.Missing;
                    _oRecord = _ocmdGetCountNotification.Execute(out oaffectedrows, ref oOption, -1);
                    // If the count returns no row, or bGetCount is false, p_iCount keeps the value
                    // passed in.
                    if (!_oRecord.EOF) p_iCount = (int)_oRecord.Fields[0].Value;
                }
                _oconnection.Close();
                // Setting the connection to null after closing it means the catch block will not
                // try to close it a second time.
                _oconnection = null;
            }
            catch (Exception _ex) {
                // The connection is closed only if it is still open, so a failure before Open or
                // after the normal Close does not call Close again.
                if (_oconnection != null && _oconnection.State == (int)ADODB.ObjectStateEnum.adStateOpen) _oconnection.Close();
                throw _ex;
            }
            return _esresultFinal;  
        }

    }
}

/*
 * Returns one page of status-statement messages for the logged user as StatusFile objects,
 * filtered, sorted and, on request, counted. m_GetFileSQL builds the base query, limited by rights
 * fragments kept in instance fields. StatusFilesList adds filter conditions, wraps that query in a
 * derived table T and numbers its rows with ROW_NUMBER in the order from m_GetFileSortedOrder,
 * keeping only the requested page. The same derived-table text feeds the count query, so the count
 * matches the filters. m_FillStatusFile maps each row using the user's culture.
 */
using ADODB;
using DTSCOMMONPAY;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Web;
using System.Xml.Serialization;
using UMAPILib;
using _Connection = ADODB._Connection;

namespace DALLEMEX
{
    public partial class STATUSSTMT
    {
        /// <summary>
        /// Turns a UI column key into ORDER BY text. Any direction other than DESC in any case,
        /// null included, becomes ASC. Example: ("idmes", "desc") falls to the default branch and
        /// gives "idmes desc", keeping the caller's casing.
        /// </summary>
        private static string m_GetFileSortedOrder(string p_sSortedColumn, string p_sSortedOrder)
        {
            if (!String.Equals(p_sSortedOrder, "DESC", StringComparison.OrdinalIgnoreCase))
            {
                p_sSortedOrder = "ASC";
            }

            // The keys are matched in upper case only. The default branch still uses the column
            // name as passed.
            switch (p_sSortedColumn.ToUpper())
            {
                case "BANK":
                    // Bank sorting breaks ties by newest creation date first, whatever the chosen
                    // direction.
                    return String.Format("MESSAGEBIC {0}, CREATIONDATETIME DESC", p_sSortedOrder);
                case "LIBBANK":
                    return String.Format("BANKDESC {0}", p_sSortedOrder);
                case "ORIGIN":
                    return String.Format("VPNAME {0}", p_sSortedOrder);
                case "MSGID":
                    return String.Format("MESSAGEIDENTIFICATION {0}", p_sSortedOrder);
                case "REFERENCE":
                    return String.Format("ORIGINALMESSAGEIDENTIFICATION {0}", p_sSortedOrder);
                case "STATUS":
                    return String.Format("GROUPSTATUS {0}", p_sSortedOrder);
                case "STATUSDATE":
                    return String.Format("CREATIONDATETIME {0}", p_sSortedOrder);
                default:
                    // The name is spliced into ORDER BY. Names with characters other than letters,
                    // digits or underscores are replaced by the creation date column.
                    if (!p_sSortedColumn.All(ch => char.IsLetterOrDigit(ch) || ch == '_'))
                    {
                        p_sSortedColumn = "CREATIONDATETIME";
                    }
                    return String.Format("{1} {0}", p_sSortedOrder, p_sSortedColumn);
            }
        }

        /// <summary>
        /// The three fields are inserted as raw SQL. The two rights fragments must each complete a
        /// predicate, since they follow VPNAME and MESSAGEBIC directly. NBREM counts a message's
        /// remittances, and NBTRN counts the transactions across those remittances.
        /// </summary>
        public string m_GetFileSQL()
        {
            string sqlString;


            sqlString = String.Format("SELECT IDMES, VPNAME, MESSAGEBIC, ({0} = MESSAGEBIC) AS BANKDESC, MESSAGEIDENTIFICATION, " +
                               "GROUPSTATUS, ORIGINALMESSAGEIDENTIFICATION, CREATIONDATETIME, ORIGINALMESSAGENAMEIDENTIFICAT, " +
                               "ORIGINALNUMBEROFTRANSACTIONS, REASONCODE, ORIGINATORNAME, ORIGINATORID, ADDITIONALINFORMATION, " +
                               "(SELECT COUNT(*) FROM DTSACCTSTATUS_REMITTANCE REM " +
                               "WHERE REM.IDMES = MSG.IDMES) AS NBREM, (SELECT COUNT(*) FROM DTSACCTSTATUS_TRANSACTIONS TRN, DTSACCTSTATUS_REMITTANCE REM " +
                               "WHERE TRN.IDRM = REM.IDRM AND REM.IDMES = MSG.IDMES ) AS NBTRN FROM DTSACCTSTATUS_MESSAGE MSG" +
                               " WHERE VPNAME {1} AND MESSAGEBIC {2}",
                               m_strBankDesc,
                               m_strOriginRights,
                               m_strBankBicRights);

            return sqlString;
        }

        /// <summary>
        /// p_iCount is only written when bGetCount is set and the count query returns a row.
        /// Otherwise the caller's value stays.
        /// </summary>
        public List<StatusFile> StatusFilesList(UMAPIUser p_oLoggedUser, sqlparamsfile p_oParams, ref int p_iCount)
        {
            List<StatusFile> statusFileList = new List<StatusFile>();
            ADODB.Connection dataBaseConnection = new ADODB.Connection();
            ADODB.Command command = new ADODB.Command();
            ADODB.Recordset recordset = new ADODB.Recordset();

            try
            {
                // Each filter doubles single quotes inside an N'' literal. libbank, reference and
                // statusorigin match substrings through LIKE with % on both sides. BANKDESC exists
                // only as an alias of the inner select, so the filters must apply to the derived
                // table T.
                string filters = "";
                if (p_oParams.filter.origin != null)
                {
                    filters += $" AND VPNAME = N'{p_oParams.filter.origin.Replace("'", "''")}'";
                }
                if (p_oParams.filter.bank != null)
                {
                    filters += $" AND MESSAGEBIC = N'{p_oParams.filter.bank.Replace("'", "''")}'";
                }
                if (p_oParams.filter.libbank != null)
                {
                    filters += $" AND BANKDESC LIKE N'%{p_oParams.filter.libbank.Replace("'", "''")}%'";
                }
                if (p_oParams.filter.status != null)
                {
                    filters += $" AND GROUPSTATUS = N'{p_oParams.filter.status.Replace("'", "''")}'";
                }
                if (p_oParams.filter.reference != null)
                {
                    filters += $" AND ORIGINALMESSAGEIDENTIFICATION LIKE N'%{p_oParams.filter.reference.Replace("'", "''")}%'";
                }
                if (p_oParams.filter.statusorigin != null)
                {
                    string statusOrigin = p_oParams.filter.statusorigin.Replace("'", "''");
                    filters += $" AND (ORIGINATORNAME LIKE N'%{statusOrigin}%' OR ORIGINATORID LIKE N'%{statusOrigin}%')";
                }
                // Keeps only messages whose creation time equals the latest one for their BIC. If
                // several messages of a BIC share that time, all of them stay.
                if (p_oParams.filter.laststatus == "1")
                {
                    filters += " AND EXISTS (SELECT 1 FROM (SELECT MESSAGEBIC AS LAST_BIC, MAX(CREATIONDATETIME) AS LAST_DATE FROM DTSACCTSTATUS_MESSAGE GROUP BY MESSAGEBIC) MSG2 WHERE MESSAGEBIC = LAST_BIC AND CREATIONDATETIME = LAST_DATE)";
                }
                // Dates must be exactly yyyy-MM-dd, or ParseExact throws and the catch block
                // closes the connection and rethrows.
                if (p_oParams.filter.statusdatefrom != null)
                {
                    filters += $" AND CREATIONDATETIME >= {Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdatefrom, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup)}"; // Start date
                }
                if (p_oParams.filter.statusdateto != null)
                {
                    // The upper bound is exclusive, so a message created exactly at midnight of
                    // the stop date is left out.
                    filters += $" AND CREATIONDATETIME < {Schema.SQLDate(DateTime.ParseExact(p_oParams.filter.statusdateto, "yyyy-MM-dd", CultureInfo.InvariantCulture), p_oLoggedUser.Workgroup)}"; // Stop date
                }

                dataBaseConnection.Open(p_oLoggedUser.ActiveConnection);
                command.ActiveConnection = dataBaseConnection;

                string sqlString = String.Format("({0}) T WHERE IDMES IS NOT NULL {1}", m_GetFileSQL(), filters);
                // Row bounds for the page: currentPage 3 with pageSize 20 gives rows 41 to 60, and
                // currentPage 1 gives 1 to pageSize.
                command.CommandText = String.Format("SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY {0}) SQLROWNUM, T.* FROM {1}) TAB WHERE TAB.SQLROWNUM BETWEEN {2} AND {3}",
                                                    m_GetFileSortedOrder(p_oParams.sortedColumn, p_oParams.sortOrder),
                                                    sqlString,
                                                    (p_oParams.currentPage - 1) * p_oParams.pageSize + 1,
                                                    p_oParams.currentPage * p_oParams.pageSize);

                object recordsAffected;
                object parameters = Type.Missing;
                recordset = command.Execute(out recordsAffected, ref parameters, -1);

                while (!recordset.EOF)
                {
                    StatusFile statusFile = new StatusFile();
                    // Rows are mapped in the order the paged query returns them.
                    m_FillStatusFile(statusFile, recordset, p_oLoggedUser.GetUserLanguageCulture());
                    statusFileList.Add(statusFile);
                    recordset.MoveNext();
                }
                recordset.Close();
                command = null;

                // The count runs over the same filtered derived table without paging, so it gives
                // the total across all pages.
                if (p_oParams.bGetCount)
                {
                    ADODB.Command countCommand = new ADODB.Command();
                    countCommand.ActiveConnection = dataBaseConnection;
                    countCommand.CommandText = String.Format("SELECT COUNT(*) FROM {0}", sqlString);
                    parameters = Type.Missing;
                    recordset = countCommand.Execute(out recordsAffected, ref parameters, -1);
                    if (!recordset.EOF)
                    {
                        // The cast expects the provider to return COUNT(*) as a 32-bit integer.
                        p_iCount = (int)recordset.Fields[0].Value;
                    }
                }

                dataBaseConnection.Close();
                dataBaseConnection = null;
            }
            catch (Exception)
            {
                // The connection is closed only if it is still open, then the original exception
                // is rethrown unchanged.
                if (dataBaseConnection != null && dataBaseConnection.State == (int)ObjectStateEnum.adStateOpen)
                {
                    dataBaseConnection.Close();
                }
                throw;
            }

            return statusFileList;
        }
    }
}

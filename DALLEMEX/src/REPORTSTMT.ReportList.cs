/*
 * Reads the stored statement reports from the database and turns them into Report objects,
 * optionally keeping only reports linked to a matching account. ReportList opens its own
 * connection from the logged-in user, builds one SELECT over DTSREPORT and hands each row to
 * m_FillReport. m_FillReportData is the companion that copies one DTSREPORTDATA name/value row
 * into a ReportData. Every value it copies is stored as text, so numbers and dates leave it as
 * strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using UMAPILib;
using ADODB;
using Newtonsoft.Json;
using System.Globalization;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {

        /// <summary>
        /// Copies one name/value row into p_oReportData. RPTDATANAME picks the target field and the
        /// column to read: TSHORT for numeric settings, TDATETIME for dates and TVARCHAR for
        /// accounts and banks. Callers pass one row per call, so a full ReportData needs a call for
        /// each of its rows.
        /// </summary>
        private static void m_FillReportData(ReportData p_oReportData, ADODB.Recordset p_oRs)
        {
            // A name that matches no case leaves p_oReportData unchanged, since the switch has no
            // default branch.
            switch (Convert.ToString(p_oRs["RPTDATANAME"]))
            {
                case "IMPPERTYP":
                    // Numeric settings go through Int16 and back to text, so a stored short 3
                    // becomes "3".
                    p_oReportData.imppertyp = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "CURIMPPERVAL":
                    p_oReportData.curimpperval = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "FIXIMPDATEFROM":
                    // Dates are written with the invariant culture as year-month-day with hyphens,
                    // so the text does not change with the server's regional settings.
                    p_oReportData.fiximpdatefrom = Convert.ToDateTime(p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    break;
                case "FIXIMPDATETO":
                    p_oReportData.fiximpdateto = Convert.ToDateTime(p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    break;
                case "ALLACCOUNTS":
                    p_oReportData.allaccounts = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "ACCOUNT":
                    // ACCOUNT may occur on several rows; each one appends to the accounts list
                    // instead of overwriting it, so the list must already exist before the first
                    // call.
                    p_oReportData.accounts.Add(p_oRs["TVARCHAR"]);
                    break;
                case "ALLBANKS":
                    p_oReportData.allbanks = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "BANK":
                    // BANK rows build up the banks list in the same way as ACCOUNT rows.
                    p_oReportData.banks.Add(p_oRs["TVARCHAR"]);
                    break;
                case "GROUP":
                    p_oReportData.group = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "SUBGROUP":
                    p_oReportData.subgroup = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "SORT1":
                    p_oReportData.sort1 = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "SORT2":
                    p_oReportData.sort2 = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "SORT3":
                    p_oReportData.sort3 = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "EXECDATEFROM":
                    p_oReportData.execdatefrom = Convert.ToDateTime(p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    break;
                case "EXECDATETO":
                    // EXECDATETO is read from TSHORT as a number, while the date form is kept
                    // under EXECDATETODATE and a count under EXECDATETONB.
                    p_oReportData.execdateto = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "EXECDATETODATE":
                    p_oReportData.execdatetodate = Convert.ToDateTime(p_oRs["TDATETIME"]).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                    break;
                case "EXECDATETONB":
                    p_oReportData.execdatetonb = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODTYPE":
                    p_oReportData.periodtype = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODDAY":
                    p_oReportData.periodday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODDAYNB":
                    p_oReportData.perioddaynb = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKNB":
                    p_oReportData.periodweeknb = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKMONDAY":
                    p_oReportData.periodweekmonday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKTUESDAY":
                    p_oReportData.periodweektuesday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKWEDNESDAY":
                    p_oReportData.periodweekwednesday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKTHURSDAY":
                    p_oReportData.periodweekthursday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKFRIDAY":
                    p_oReportData.periodweekfriday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKSATURDAY":
                    p_oReportData.periodweeksaturday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODWEEKSUNDAY":
                    p_oReportData.periodweeksunday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTH":
                    p_oReportData.periodmonth = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTHNUMDAY":
                    p_oReportData.periodmonthnumday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTHNUMNB":
                    p_oReportData.periodmonthnumnb = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTHRANKPOS":
                    p_oReportData.periodmonthrankpos = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTHRANKDAY":
                    p_oReportData.periodmonthrankday = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
                case "PERIODMONTHRANKNB":
                    p_oReportData.periodmonthranknb = Convert.ToInt16(p_oRs["TSHORT"]).ToString();
                    break;
            }
        }

        /// <summary>
        /// Returns the reports of types 1 to 4 that pass the m_strOriginRights condition. When
        /// p_accountnumber is given, only reports with an ACCOUNT entry containing it are kept. The
        /// list is empty when no row matches.
        /// </summary>
        public List<Report> ReportList(UMAPIUser p_oLoggedUser, string p_accountnumber)
        {
            List<Report> oReportList = new List<Report>();
            ADODB.Connection oConn = null;
            ADODB.Command oCmd = null;
            // This initial Recordset is replaced by the one that Execute returns.
            ADODB.Recordset oRs = new Recordset();
            try
            {
                oConn = new ADODB.Connection();
                oConn.Open(p_oLoggedUser.ActiveConnection);
                oCmd = new ADODB.Command();
                oCmd.ActiveConnection = oConn;
                // RPTLASTGENDATE is the latest DATECREA among the report's DTSSTMTRPTJOB rows, and
                // it is NULL for a report with no job rows. m_strOriginRights is appended directly
                // after RPTVPNAME, so it must supply the rest of that comparison.
                oCmd.CommandText = string.Format("SELECT DTSREPORT.*, (SELECT MAX(DATECREA) FROM DTSSTMTRPTJOB WHERE DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID) AS RPTLASTGENDATE FROM DTSREPORT WHERE RPTTYPE IN (1,2,3,4) AND RPTVPNAME {0}", m_strOriginRights);
                if (!string.IsNullOrEmpty(p_accountnumber))
                {
                    oCmd.CommandText += " AND EXISTS(SELECT 1 FROM DTSREPORTDATA WHERE DTSREPORTDATA.RPTID = DTSREPORT.RPTID AND RPTDATANAME = N'ACCOUNT' AND TVARCHAR LIKE ?)";
                    // The number is wrapped in wildcards for a substring match, so "123" becomes
                    // "%123%" and matches any stored account that contains 123.
                    string strAccountPattern = "%" + p_accountnumber + "%";
                    // The parameter size is the length of the wrapped pattern, so the whole
                    // pattern fits.
                    oCmd.Parameters.Append(oCmd.CreateParameter("ACCOUNT", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, strAccountPattern.Length, strAccountPattern));
                }
                object oRecordsAffected;
                // Passing Type.Missing makes Execute use the parameters appended to oCmd instead
                // of a new array.
                object oParameters = Type.Missing;
                oRs = oCmd.Execute(out oRecordsAffected, ref oParameters);
                // Each row becomes one Report, in the order the query returns them. The true flag
                // is passed to m_FillReport for every row.
                while (!oRs.EOF)
                {
                    Report report = new Report();
                    m_FillReport(report, oRs, true);
                    oReportList.Add(report);
                    oRs.MoveNext();
                }
                oCmd = null;
                oConn.Close();
                oConn = null;
            }
            catch (Exception ex)
            {
                // The connection is closed only if it is still open, and the exception is then
                // thrown again, so callers see the failure and get no partial list.
                if (oConn != null && oConn.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    oConn.Close();
                throw ex;
            }
            return oReportList;
        }
    }
}

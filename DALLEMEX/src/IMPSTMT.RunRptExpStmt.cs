/*
 * Runs one stored report, export or purge job, picked by the RPTID parameter, against the DsnFi
 * database through ADODB. RunRptExpStmt reads the DTSREPORT row for that id and copies its format,
 * locale and type to the caller. It then loads the DTSREPORTDATA rows into a report, export or
 * delete settings holder chosen by that type. A second dispatch on the same type turns those
 * settings into SQL condition text. Report and export jobs pass that text and an output path to a
 * CFFmtRun work execution and return its trace and error text. Delete jobs run a DELETE directly
 * and write a small JSON summary to the output file.
 */
using System;
using ADODB;
using CFFMTMODLib;
using System.Globalization;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections;
using RptData = DALLEMEX.REPORTSTMT.ReportData;
using DelData = DALLEMEX.DELETESTMT.DeleteData;
using ExportData = DALLEMEX.EXPORTSTMT.ExportData;

namespace DALLEMEX
{
    public partial class IMPSTMT
    {
        /// <summary>
        /// Returns the value's text with each single quote doubled, the form SQL needs inside a
        /// quoted literal. Null becomes an empty string. Example: ab'c becomes ab''c. Callers add
        /// the surrounding quotes themselves, and every settings value placed inside a quoted
        /// literal in this file passes through here.
        /// </summary>
        private static string EscapeSqlLiteral(object p_value)
        {
            return p_value == null ? "" : p_value.ToString().Replace("'", "''");
        }

        /// <summary>
        /// p_hashParams must hold RPTID as a boxed int, and may hold STMTINFILE and STMTOUTFILE as
        /// strings. STMTOUTFILE is used as the output path on every path that runs a job.
        /// p_iRptFormat, p_iRptLcid and p_iType are set only when a DTSREPORT row is found.
        /// p_iNbrDel is set only by delete jobs. p_strTrace and p_strError are set only by report
        /// and export jobs. Any exception is caught, the connection is closed, and a new exception
        /// carrying only the message is thrown.
        /// </summary>
        public void RunRptExpStmt(Hashtable p_hashParams, ref string p_strTrace, ref string p_strError, ref int p_iRptFormat, ref int p_iRptLcid, ref int p_iNbrDel, ref int p_iType)        {
            Connection mcna = new Connection();
            Command mcmd = new Command(); 
            Recordset mrst = null;
            // This starting value is only a placeholder. Each Execute call below overwrites it
            // through its out argument. After the DELETE, it holds the number of rows removed.
            object recaffect = Type.Missing;
            // mrpt keeps its constructed defaults when RPTID is not positive or no DTSREPORT row
            // matches. The second dispatch below then runs on those defaults.
            ExpRptCommon mrpt = new ExpRptCommon();
            // Only one of these three settings holders is filled, the one matching mrpt.type. The
            // other two stay at their defaults and are ignored by the branch that runs.
            RptData mrd = new RptData();
            ExportData med = new ExportData();
            DelData mdd = new DelData();
            // Receives the status code from FMTWorkExecute. A nonzero value means the work failed
            // and the error text is then read.
            long lret = 0;
            try
            {
                // The same open connection is shared by mcmd, by the DELETE and by CFFmtRun. It is
                // closed at the end of the try block or in the catch block.
                mcna.Open(DsnFi);
                mcmd.ActiveConnection = mcna;
                // The unboxing cast needs RPTID stored as an int. A missing key or another numeric
                // type throws here and lands in the catch block.
                if ((int)p_hashParams["RPTID"]>0)
                {
                    // RPTID is formatted straight into the statement as a number. It is not placed
                    // inside a quoted literal.
                    mcmd.CommandText = string.Format("SELECT * FROM DTSREPORT WHERE RPTID = {0}", p_hashParams["RPTID"]);
                    mrst = mcmd.Execute(out recaffect);
                    // Only the first returned row is used. With no row, the three output
                    // parameters keep whatever the caller passed in.
                    if (!mrst.EOF)
                    {
                        m_FillExpRpt(ref mrpt, ref mrst);
                        p_iRptFormat = mrpt.format;
                        p_iRptLcid = mrpt.lcid;
                        p_iType = mrpt.type;
                    }
                    mrst.Close();
                    mrst = null;
                        // Picks the settings holder from the report type. Types 1 to 4 fill mrd,
                        // types 101, 103 and 104 fill med, and types 201 to 204 fill mdd. Every
                        // DTSREPORTDATA row for the report goes, in order, to the same holder. Any
                        // other type throws "Data Type Not Implemented.".
                        if (mrpt.type == 1 || mrpt.type == 2 || mrpt.type == 3 || mrpt.type == 4)
                        {
                            mcmd.CommandText = string.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}", p_hashParams["RPTID"]);
                            mrst = mcmd.Execute(out recaffect);
                            while (!mrst.EOF)
                            {
                                // The recordset cursor is advanced here after each fill. The fill
                                // method is given the current row only.
                                m_FillRptData(mrd, mrst);
                                mrst.MoveNext();
                            }
                            mrst.Close();
                            mrst = null;
                        }
                        else if (mrpt.type == 101 || mrpt.type == 103 || mrpt.type == 104)
                        {
                            mcmd.CommandText = string.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}", p_hashParams["RPTID"]);
                            mrst = mcmd.Execute(out recaffect);
                            while (!mrst.EOF)
                            {
                                m_FillExportData(med, mrst);
                                mrst.MoveNext();
                            }
                            mrst.Close();
                            mrst = null;
                        }
                        else if (mrpt.type == 201 || mrpt.type == 202 || mrpt.type == 203 || mrpt.type == 204)
                        {
                            mcmd.CommandText = string.Format("SELECT * FROM DTSREPORTDATA WHERE RPTID = {0}", p_hashParams["RPTID"]);
                            mrst = mcmd.Execute(out recaffect);
                            while (!mrst.EOF)
                            {
                                m_FillDelData(mdd, mrst);
                                mrst.MoveNext();
                            }
                            mrst.Close();
                            mrst = null;
                        }
                        else
                            throw new Exception("Data Type Not Implemented.");
                }
                else if(!string.IsNullOrEmpty((string)p_hashParams["STMTINFILE"]))
                    throw new Exception("Request Is Incorrect.");

                // Report path. Types 3 and 4 also pass this test and build their conditions. They
                // then reach neither the type 1 nor the type 2 branch, so the final else throws
                // "Report Type not implemented".
                if (mrpt.type == 1 || mrpt.type == 2 || mrpt.type == 3 || mrpt.type == 4)
                {
                    // strDBOrder starts as the bare " ORDER BY " keyword. Later steps compare
                    // against that exact text to tell whether a first sort key must be added
                    // without a leading comma. If nothing is appended, it is cleared further down
                    // so no empty ORDER BY reaches the formatter.
                    string strDBModuleName = "", strDBAccess = "", strDBProc = "", strDBCond = "", strDBOrder = " ORDER BY ";
                    // strDTSWork is passed as the second token of the argument string.
                    // strExportFile gathers a text label of the selected period. The ".pdf"
                    // extension is appended to the STMTOUTFILE path.
                    string strDTSWork = "P", strExportFile = "", strExportFileExt = ".pdf";
                    // These base WHERE clauses matter because every later filter is appended with
                    // a leading AND. Type 1 always requires STATEMENTID. Type 2 requires REPORTID
                    // for subtype 2, NOTIFICATIONID for subtype 3, and STATEMENTID otherwise.
                    if (mrpt.type == 1)
                    {
                        strDBCond = " WHERE STATEMENTID IS NOT NULL ";
                    }
                    else if (mrpt.type == 2)
                    {
                        if (mrpt.subtype == 2)
                            strDBCond = " WHERE REPORTID IS NOT NULL ";
                        else if (mrpt.subtype == 3)
                            strDBCond = " WHERE NOTIFICATIONID IS NOT NULL ";
                        else
                            strDBCond = " WHERE STATEMENTID IS NOT NULL ";
                    }
                    // Grouping only affects types 1 and 2, and only for group codes "2" and "3".
                    // Example: group "2" with subgroup "3" gives " ORDER BY  CPTECOMPANY ASC ,
                    // BICBANK ASC ". Group "3" alone gives " ORDER BY  BICBANK ASC ".
                    if (!string.IsNullOrWhiteSpace(mrd.group))
                    {
                        if ((mrpt.type == 1 || mrpt.type == 2) && (mrd.group == "2" || mrd.group == "3"))
                        {
                            if (mrd.group == "2")
                                strDBOrder += " CPTECOMPANY ASC ";
                            else if(mrd.group == "3")
                                strDBOrder += " BICBANK ASC ";
                            // The subgroup key is always added with a comma, which is valid
                            // because the group key was just appended. A subgroup equal to the
                            // group repeats the same column.
                            if (!string.IsNullOrWhiteSpace(mrd.subgroup))
                            {
                                if (mrd.subgroup == "2")
                                    strDBOrder += ", CPTECOMPANY ASC ";
                                else if (mrd.subgroup == "3")
                                    strDBOrder += ", BICBANK ASC ";
                            }
                        }
                    }
                    // sort1 chooses the first date or error key, and sort2 or sort3 add a
                    // secondary key. Type 1 uses codes "1", "2" and "3". Type 2 uses "1", "4" and
                    // "5". Other codes add nothing. Example for type 1, no grouping, sort1 "1",
                    // sort2 "3": the result is " ORDER BY  CREADATE ASC , CASE ... END DESC ".
                    if (!string.IsNullOrWhiteSpace(mrd.sort1)){
                        if (mrpt.type == 1 && (mrd.sort1 == "1" || mrd.sort1 == "2" || mrd.sort1 == "3"))
                        {
                            if(mrd.sort1 == "1"){
                                // Adds a comma only when a grouping key is already present, which
                                // keeps the ORDER BY list valid.
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CREADATE ASC ";
                                else
                                    strDBOrder += ", CREADATE ASC ";
                                // The ERROR column is cast to VARCHAR(1024), with NULL mapped to a
                                // single space, before it is compared. NULL errors therefore sort
                                // as a blank string, first when ascending and last when
                                // descending.
                                if(mrd.sort2 == "2")
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                if(mrd.sort2 == "3")
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                            }
                            if(mrd.sort1 == "2"){
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                else
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                // When the first key is the error text, CREADATE becomes the
                                // tiebreaker if either sort2 or sort3 is "1".
                                if (mrd.sort2 == "1" || mrd.sort3 == "1")
                                    strDBOrder += ", CREADATE ASC ";
                            }
                            if(mrd.sort1 == "3"){
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                                else
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                                if (mrd.sort2 == "1" || mrd.sort3 == "1")
                                    strDBOrder += ", CREADATE ASC ";
                            }

                        }
                        // Type 2 follows the same scheme as type 1, but error ascending is code
                        // "4" and error descending is code "5" instead of "2" and "3".
                        if (mrpt.type == 2 && (mrd.sort1 == "1" || mrd.sort1 == "4" || mrd.sort1 == "5")){
                            if(mrd.sort1 == "1"){
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CREADATE ASC ";
                                else
                                    strDBOrder += ", CREADATE ASC ";
                                if(mrd.sort2 == "4")
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                if(mrd.sort2 == "5")
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                            }
                            if(mrd.sort1 == "4"){
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                else
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END ASC ";
                                if (mrd.sort2 == "1" || mrd.sort3 == "1")
                                    strDBOrder += ", CREADATE ASC ";
                            }
                            if (mrd.sort1 == "5"){
                                if(strDBOrder == " ORDER BY ")
                                    strDBOrder += " CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                                else
                                    strDBOrder += ", CASE WHEN ERROR IS NULL THEN ' ' ELSE CAST (ERROR AS VARCHAR(1024)) END DESC ";
                                if (mrd.sort2 == "1" || mrd.sort3 == "1")
                                    strDBOrder += ", CREADATE ASC ";                                
                            }
                        }
                    }
                    // No grouping or sort key was added, so the bare keyword is dropped to avoid
                    // passing an empty ORDER BY.
                    if (strDBOrder == " ORDER BY ")
                        strDBOrder = "";
                    // The fixed lower bound starts at midnight of the given day. The raw date text
                    // also begins the period label.
                    if (!string.IsNullOrWhiteSpace(mrd.fiximpdatefrom))
                    {
                        strDBCond += " AND CREADATE >= {ts '" + EscapeSqlLiteral(mrd.fiximpdatefrom) + " 00:00:00'} ";
                        strExportFile += mrd.fiximpdatefrom;
                    }
                    // The fixed upper bound is also midnight at the start of the given day. The
                    // label becomes "from-to", or just "-to" when no lower bound was set.
                    if (!string.IsNullOrWhiteSpace(mrd.fiximpdateto))
                    {
                        strDBCond += " AND CREADATE <= {ts '" + EscapeSqlLiteral(mrd.fiximpdateto) + " 00:00:00'} ";
                        strExportFile += "-" + mrd.fiximpdateto;
                    }
                    // Relative periods are ANDed with any fixed dates set above, and they
                    // overwrite the label with "start 00:00:00 - end 23:59:59". Every date is
                    // formatted with the invariant culture, so the {ts} literal keeps the
                    // yyyy-MM-dd form whatever the machine's locale.
                    if (!string.IsNullOrWhiteSpace(mrd.curimpperval))
                    {
                        if (mrd.curimpperval == "1")
                        {
                            // "1" covers the current day only, from 00:00:00 to 23:59:59.
                            string strDateCur = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateCur + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateCur + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "2")
                        {
                            // "2" runs from seven days back to the end of today, so it spans eight
                            // calendar days.
                            string strDateCur = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "3")
                        {
                            // "3" runs from thirty days back to the end of today.
                            string strDateCur = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "4")
                        {
                            // "4" goes back twelve calendar months from today.
                            string strDateCur = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "5")
                        {
                            // DayOfWeek counts Sunday as 0, so subtracting it from today's date
                            // lands on the most recent Sunday. Example: on a Wednesday, DayOfWeek
                            // is 3 and the range starts three days earlier.
                            string strDateCur = DateTime.Now.Date.AddDays(-1 * (int)DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "6")
                        {
                            // The last day of the month is found by adding one month to the first
                            // of this month and stepping back one day. Example: in a 30-day month
                            // this yields day 30. The start comes from the format string with a
                            // literal "01" day.
                            DateTime fdayMonth = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-MM-01", CultureInfo.InvariantCulture);
                            string strDateBeg = fdayMonth.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                        else if (mrd.curimpperval == "7")
                        {
                            // The "01-01" and "12-31" parts are literal text in the format string,
                            // so the range is the whole current calendar year whatever today's
                            // date is.
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-01-01", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-12-31", CultureInfo.InvariantCulture);
                            strDBCond += " AND CREADATE >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND CREADATE <= {ts '" + strDateBeg + " 23:59:59'} ";
                            strExportFile = strDateCur + " 00:00:00 - " + strDateBeg + " 23:59:59";
                        }
                    }
                    // Account ids become a quoted, comma-separated IN list. Example: accounts A1
                    // and B'2 give " AND LOCALACCOUNTID in ('A1','B''2')". An empty list adds no
                    // condition.
                    if (mrd.accounts != null)
                    {
                        string strIn = "";
                        for (int i = 0; i < mrd.accounts.Count; i++)
                        {
                            if (string.IsNullOrEmpty(strIn))
                                strIn = "'" + EscapeSqlLiteral(mrd.accounts[i]) + "'"; 
                            else
                                strIn += ",'" + EscapeSqlLiteral(mrd.accounts[i]) + "'";
                        }
                        if (!string.IsNullOrEmpty(strIn))
                            strDBCond += " AND LOCALACCOUNTID in (" + strIn + ")";
                    }

                    // Subtype 8 is rejected for every report type before any formatter work
                    // starts.
                    if (mrpt.subtype == 8)
                    {
                        throw new Exception("Report Type " + mrpt.type + " with Sub Type 8 (status statements) not implemented");
                    }
                    // The access name passed to the formatter depends on the group and subgroup
                    // pair. Group "2" or "3", with no subgroup or subgroup "0", picks the
                    // single-level name. The pairs "2"/"3" and "3"/"2" pick the two-level names.
                    // Any other combination falls back to ACCOUNT_VISU_CTRL.
                    if (mrpt.type == 1)
                    {
                        if (mrd.group == "2" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                        {
                            strDBAccess = "COMP_VISU_CTRL";
                        }
                        else if (mrd.group == "3" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                        {
                            strDBAccess = "BIC_VISU_CTRL";
                        }
                        else if (mrd.group == "2" && mrd.subgroup == "3")
                        {
                            strDBAccess = "COMPBIC_VISU_CTRL";
                        }
                        else if (mrd.group == "3" && mrd.subgroup == "2")
                        {
                            strDBAccess = "BICCOMP_VISU_CTRL";
                        }
                        else
                        {
                            strDBAccess = "ACCOUNT_VISU_CTRL";
                        }
                        strDBModuleName = "STMT_REPORT";
                        // Builds one string of double-quoted arguments in a fixed order: an empty
                        // argument, the work letter, the output path with .pdf, the DSN, the WHERE
                        // text, the period label, and the ORDER BY text. A LANG token follows.
                        // Quotes inside DsnFi are backslash-escaped so the DSN stays one argument.
                        // lcid 1036 maps to 0C, 1034 to 0A, and any other value to 09.
                        strDBProc = "\"\" " + strDTSWork 
                            + " \"" + p_hashParams["STMTOUTFILE"].ToString() + strExportFileExt 
                            + "\" \"" + DsnFi.Replace("\"","\\\"") 
                            + "\" \"" + strDBCond + "\" \"" + strExportFile + "\" \"" + strDBOrder + "\""
                            + " LANG:" + (mrpt.lcid == 1036 ? "0C" : mrpt.lcid == 1034 ? "0A" : "09");
                    } 
                    else if (mrpt.type == 2)
                    {
                        // Subtype 3 uses the RELOP_ family of access names. Every other type 2
                        // subtype uses the plain _VISU_DET names. Both families follow the same
                        // group and subgroup rules as type 1.
                        if (mrpt.subtype == 3)
                        {
                            if (mrd.group == "2" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                            {
                                strDBAccess = "RELOP_COMP_VISU_DET";
                            }
                            else if (mrd.group == "3" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                            {
                                strDBAccess = "RELOP_BIC_VISU_DET";
                            }
                            else if (mrd.group == "2" && mrd.subgroup == "3")
                            {
                                strDBAccess = "RELOP_COMPBIC_VISU_DET";
                            }
                            else if (mrd.group == "3" && mrd.subgroup == "2")
                            {
                                strDBAccess = "RELOP_BICCOMP_VISU_DET";
                            }
                            else
                            {
                                strDBAccess = "RELOP_VISU_DET";
                            }
                        }
                        else {
                            if (mrd.group == "2" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                            {
                                strDBAccess = "COMP_VISU_DET";
                            }
                            else if (mrd.group == "3" && (string.IsNullOrWhiteSpace(mrd.subgroup) || mrd.subgroup == "0"))
                            {
                                strDBAccess = "BIC_VISU_DET";
                            }
                            else if (mrd.group == "2" && mrd.subgroup == "3")
                            {
                                strDBAccess = "COMPBIC_VISU_DET";
                            }
                            else if (mrd.group == "3" && mrd.subgroup == "2")
                            {
                                strDBAccess = "BICCOMP_VISU_DET";
                            }
                            else
                            {
                                strDBAccess = "ACCOUNT_VISU_DET";
                            }
                        }
                        strDBModuleName = "STMT_REPORT";
                        // Uses the same argument layout and LANG mapping as the type 1 string
                        // above. Only the access name differs.
                        strDBProc = "\"\" " + strDTSWork + " \"" + p_hashParams["STMTOUTFILE"].ToString() + strExportFileExt + "\" \"" 
                            + DsnFi.Replace("\"","\\\"") + "\" \"" + strDBCond + "\" \"" + strExportFile + "\" \"" + strDBOrder + "\""
                            + " LANG:" + (mrpt.lcid == 1036 ? "0C" : mrpt.lcid == 1034 ? "0A" : "09");
                    }
                    else 
                        throw new Exception("RunRptExpStmt error : Report Type ["+mrpt.type+"] not implemented");
                    // The formatter runs on the already open ADODB connection. The handle from
                    // FMTConnect must be given back to FMTDisconnect once the trace has been read.
                    CFFmtRun mfmtrun = new CFFmtRun();
                    mfmtrun.ActiveConnection = mcna;
                    int lHandle = mfmtrun.FMTConnect("DTS");
                    // These values are passed to FMTWorkExecute as they are. modeExecute starts at
                    // 0 and is changed only by the two m_UpdateWorkType calls that follow.
                    int recordsCount = 10;
                    int modeExecute = 0;
                    int iErrCode;
                    // Both calls must run before FMTWorkExecute, because they build the
                    // modeExecute value passed to it.
                    m_UpdateWorkType(ref modeExecute, 1, false);
                    m_UpdateWorkType(ref modeExecute, 3, false);
                    // For reports the arguments after "DTS" are the module name, the access name,
                    // the argument string and an empty string. The export path below passes the
                    // access name, the procedure and the parameters in those same positions.
                    lret = mfmtrun.FMTWorkExecute("DTS", strDBModuleName, strDBAccess, strDBProc, "", false, recordsCount, modeExecute);
                    // The error text is fetched only on a nonzero return. On success, p_strError
                    // keeps the caller's value.
                    if (lret != 0)
                        mfmtrun.FMTGetErrorString(out p_strError, out iErrCode);
                    // The trace is read whether or not the work failed, and before the disconnect.
                    p_strTrace = mfmtrun.FMTReadTraceEx(); 
                    mfmtrun.FMTDisconnect(lHandle);
                }
                else if (mrpt.type == 101 || mrpt.type == 103 || mrpt.type == 104)
                {
                    // The module name is also the table name that prefixes every column in the
                    // conditions. Type 104 uses the notification table, 103 the report table and
                    // 101 the statement table.
                    string strDBModuleName = mrpt.type == 104 ? "dtsacctntf_notification" : (mrpt.type == 103 ? "dtsacctrpt_report" : "dtsacctstmt_statement");
                    // Every export is limited to rows whose VPNAME equals the report's origin.
                    // That gives the later filters a WHERE clause to append to with AND.
                    string strDBAccess = "", strDBProc = "", strDBParams = "", strDBCond = " WHERE " + strDBModuleName + ".VPNAME = '" + EscapeSqlLiteral(mrpt.origin) + "' "; 
                    // These key columns always lead the field list. Type 101 also includes
                    // S_CLOSINGBALANCEDATETIME. The list reaches the formatter only for format 11.
                    string strDBFields = (mrpt.type == 103 || mrpt.type == 104 ? "S_IDSTMT;E_IDENTRY;IDENTRYDETAILS;S_IBANACCOUNTID;S_ACCOUNTCURRENCY;E_CHGS_ID;E_INTEREST_ID;ED_CHGS_ID;ED_INTEREST_ID" : "S_IDSTMT;E_IDENTRY;IDENTRYDETAILS;S_IBANACCOUNTID;S_CLOSINGBALANCEDATETIME;S_ACCOUNTCURRENCY;E_CHGS_ID;E_INTEREST_ID;ED_CHGS_ID;ED_INTEREST_ID");
                    // Fixed creation-date bounds work as in the report path. Both bounds use
                    // midnight at the start of the given day.
                    if (!string.IsNullOrWhiteSpace(med.fiximpdatefrom))
                    {
                        strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + EscapeSqlLiteral(med.fiximpdatefrom) + " 00:00:00'} ";
                    }
                    if (!string.IsNullOrWhiteSpace(med.fiximpdateto))
                    {
                        strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + EscapeSqlLiteral(med.fiximpdateto) + " 00:00:00'} ";
                    }
                    // Only statements (type 101) carry a closing balance date, so only they get
                    // these extra bounds on dtsacctstmt_statement.
                    if (mrpt.type == 101)
                    {
                        if (!string.IsNullOrWhiteSpace(med.fixopedatedatefrom))
                        {
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + EscapeSqlLiteral(med.fixopedatedatefrom) + " 00:00:00'} ";
                        }
                        if (!string.IsNullOrWhiteSpace(med.fixopedatedateto))
                        {
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + EscapeSqlLiteral(med.fixopedatedateto) + " 00:00:00'} ";
                        }
                    }
                    // Keeps only rows created at or after the latest ENDJOB recorded in
                    // DTSSTMTRPTJOB for this RPTID. If no job row exists, MAX yields NULL and the
                    // comparison matches no row.
                    if (!string.IsNullOrWhiteSpace(med.onlynotexported) && med.onlynotexported == "1"){
                        strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= (SELECT MAX(ENDJOB) FROM DTSSTMTRPTJOB WHERE RPTID = "+p_hashParams["RPTID"]?.ToString()+") ";
                    }
                    // Each selected field name is turned into a column name by its prefix. The
                    // result is appended after a semicolon. Example for type 101: "STMT.ACCOUNTID"
                    // becomes "S_ACCOUNTID", and "DET.X" becomes "X". Plain mapped names are cut
                    // to their first 30 characters.
                    if (med.fields != null)
                    {
                        for (int i = 0; i < med.fields.Count; i++)
                        {
                            string strField = "";
                            if (mrpt.type == 101)
                            {
                                if (med.fields[i].StartsWith("STMT."))
                                {
                                    strField = med.fields[i].Replace("STMT.", "S_");
                                    if (strField.Length > 30)
                                        strField = strField.Substring(0, 30);
                                }
                                else if (med.fields[i].StartsWith("NTRY."))
                                {
                                    // The charges and interest entries expand to a fixed set of
                                    // columns, twelve for charges and four for interest, instead
                                    // of one mapped name.
                                    if (med.fields[i] == "NTRY.CHRGS")
                                        strField = "E_CHGS_TYPE;E_CHGS_AMOUNT;E_CHGS_CURRENCY;E_CHGS_CREDITINDICATOR;E_CHGS_TAXRATE;E_CHGS_TAXAMOUNT;E_CHGS_TAXCURRENCY;E_CHGS_TOTALCHGANDTAXAMOUNT;E_CHGS_TOTALCHGANDTAXCURRENCY;E_CHGS_RATE;E_CHGS_BEARER;E_CHGS_TAXID";
                                    else if (med.fields[i] == "NTRY.INTEREST")
                                        strField = "E_INTEREST_TYPE;E_INTEREST_AMOUNT;E_INTEREST_CURRENCY;E_INTEREST_CREDITINDICATOR";
                                    else
                                    {
                                        strField = med.fields[i].Replace("NTRY.", "E_");
                                        if (strField.Length > 30)
                                            strField = strField.Substring(0, 30);
                                    }

                                }
                                else if (med.fields[i].StartsWith("DET."))
                                {
                                    strField = med.fields[i].Replace("DET.","");
                                    if(strField.Length>30)
                                        strField = strField.Substring(0, 30);
                                }
                                // A field with none of the expected prefixes leaves strField
                                // empty, so only a bare separator is appended.
                                strDBFields += ";" + strField;
                            }
                            else if (mrpt.type == 103)
                            {
                                // Type 103 uses the RPTENTRY. and RPTDET. prefixes with the same
                                // mapping rules as the statement branch.
                                if (med.fields[i].StartsWith("RPTENTRY."))
                                {
                                    if (med.fields[i] == "RPTENTRY.CHRGS")
                                        strField = "E_CHGS_TYPE;E_CHGS_AMOUNT;E_CHGS_CURRENCY;E_CHGS_CREDITINDICATOR;E_CHGS_TAXRATE;E_CHGS_TAXAMOUNT;E_CHGS_TAXCURRENCY;E_CHGS_TOTALCHGANDTAXAMOUNT;E_CHGS_TOTALCHGANDTAXCURRENCY;E_CHGS_RATE;E_CHGS_BEARER;E_CHGS_TAXID";
                                    else if (med.fields[i] == "RPTENTRY.INTEREST")
                                        strField = "E_INTEREST_TYPE;E_INTEREST_AMOUNT;E_INTEREST_CURRENCY;E_INTEREST_CREDITINDICATOR";
                                    else
                                    {
                                        strField = med.fields[i].Replace("RPTENTRY.", "E_");
                                        if (strField.Length > 30)
                                            strField = strField.Substring(0, 30);
                                    }
                                }
                                else if (med.fields[i].StartsWith("RPTDET."))
                                {
                                    strField = med.fields[i].Replace("RPTDET.", "");
                                    if (strField.Length > 30)
                                        strField = strField.Substring(0, 30);
                                }
                                strDBFields += ";" + strField;
                            }
                            else if (mrpt.type == 104)
                            {
                                // Type 104 uses the OPEENTRY. and OPEDET. prefixes with the same
                                // mapping rules.
                                if (med.fields[i].StartsWith("OPEENTRY."))
                                {
                                    if (med.fields[i] == "OPEENTRY.CHRGS")
                                        strField = "E_CHGS_TYPE;E_CHGS_AMOUNT;E_CHGS_CURRENCY;E_CHGS_CREDITINDICATOR;E_CHGS_TAXRATE;E_CHGS_TAXAMOUNT;E_CHGS_TAXCURRENCY;E_CHGS_TOTALCHGANDTAXAMOUNT;E_CHGS_TOTALCHGANDTAXCURRENCY;E_CHGS_RATE;E_CHGS_BEARER;E_CHGS_TAXID";
                                    else if (med.fields[i] == "OPEENTRY.INTEREST")
                                        strField = "E_INTEREST_TYPE;E_INTEREST_AMOUNT;E_INTEREST_CURRENCY;E_INTEREST_CREDITINDICATOR";
                                    else
                                    {
                                        strField = med.fields[i].Replace("OPEENTRY.", "E_");
                                        if (strField.Length > 30)
                                            strField = strField.Substring(0, 30);
                                    }
                                }
                                else if (med.fields[i].StartsWith("OPEDET."))
                                {
                                    strField = med.fields[i].Replace("OPEDET.", "");
                                    if (strField.Length > 30)
                                        strField = strField.Substring(0, 30);
                                }
                                strDBFields += ";" + strField;
                            }
                        }
                    }
                    else
                        strDBFields = "";
                    // Same relative periods as the report path, applied to the module table's
                    // CREATIONDATETIME. No period label is built here.
                    if (!string.IsNullOrWhiteSpace(med.curimpperval))
                    {
                        if (med.curimpperval == "1")
                        {
                            string strDateCur = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateCur + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "2")
                        {
                            string strDateCur = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "3")
                        {
                            string strDateCur = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "4")
                        {
                            string strDateCur = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "5")
                        {
                            string strDateCur = DateTime.Now.Date.AddDays(-1 * (int)DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "6")
                        {
                            DateTime fdayMonth = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-MM-01", CultureInfo.InvariantCulture);
                            string strDateBeg = fdayMonth.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curimpperval == "7")
                        {
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-01-01", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-12-31", CultureInfo.InvariantCulture);
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND " + strDBModuleName + ".CREATIONDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                    }
                    // The relative operation-date period applies only to type 101. It filters
                    // dtsacctstmt_statement.CLOSINGBALANCEDATETIME with the same seven codes.
                    if (!string.IsNullOrWhiteSpace(med.curopedateperval) && mrpt.type == 101)
                    {
                        if (med.curopedateperval == "1")
                        {
                            string strDateCur = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateCur + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "2")
                        {
                            string strDateCur = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "3")
                        {
                            string strDateCur = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "4")
                        {
                            string strDateCur = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "5")
                        {
                            string strDateCur = DateTime.Now.Date.AddDays(-1 * (int)DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "6")
                        {
                            DateTime fdayMonth = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-MM-01", CultureInfo.InvariantCulture);
                            string strDateBeg = fdayMonth.AddMonths(1).AddDays(-1).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                        else if (med.curopedateperval == "7")
                        {
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-01-01", CultureInfo.InvariantCulture);
                            string strDateBeg = DateTime.Now.ToString("yyyy-12-31", CultureInfo.InvariantCulture);
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME >= {ts '" + strDateCur + " 00:00:00'} ";
                            strDBCond += " AND dtsacctstmt_statement.CLOSINGBALANCEDATETIME <= {ts '" + strDateBeg + " 23:59:59'} ";
                        }
                    }
                    // Builds the same account IN list as the report path, qualified with the
                    // module table name.
                    if (med.accounts != null)
                    {
                        string strIn = "";
                        for (int i = 0; i < med.accounts.Count; i++)
                        {
                            if (string.IsNullOrEmpty(strIn))
                                strIn = "'" + EscapeSqlLiteral(med.accounts[i]) + "'";
                            else
                                strIn += ",'" + EscapeSqlLiteral(med.accounts[i]) + "'";
                        }
                        if (!string.IsNullOrEmpty(strIn))
                            strDBCond += " AND " + strDBModuleName + ".LOCALACCOUNTID in (" + strIn + ")";
                    }
                    // The format code picks the access name and procedure. Formats 20 to 23 pass
                    // three quoted parameters: the DSN, the WHERE text and the output path. Format
                    // 11 adds the field list as a fourth. Any other format throws before the
                    // formatter is created.
                    if (mrpt.format == 20)
                    {
                        strDBAccess = "E_REL120";
                        strDBProc = "DBDTSACCTSTMT_TO_AFB120";
                        strDBParams = "\"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + strDBCond + "\" \"" + p_hashParams["STMTOUTFILE"].ToString() + "\"";
                    }
                    else if (mrpt.format == 21)
                    {
                        strDBAccess = "MT940";
                        strDBProc = "DBDTSACCTSTMT_TO_MT940";
                        strDBParams = "\"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + strDBCond + "\" \"" + p_hashParams["STMTOUTFILE"].ToString() + "\"";

                    }
                    else if (mrpt.format == 22)
                    {
                        strDBAccess = "XML_CAMT053";
                        strDBProc = "DBDTSACCTSTMT_TO_CAMT053";
                        strDBParams = "\"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + strDBCond + "\" \"" + p_hashParams["STMTOUTFILE"].ToString() + "\"";
                    }
                    else if (mrpt.format == 23)
                    {
                        strDBAccess = "AEB43";
                        strDBProc = "DBDTSACCTSTMT_TO_AEB43";
                        strDBParams = "\"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + strDBCond + "\" \"" + p_hashParams["STMTOUTFILE"].ToString() + "\"";
                    }
                    else if (mrpt.format == 11 )
                    {
                        // For format 11 the procedure follows the export type. A type outside 101,
                        // 103 and 104 cannot reach here because of the enclosing branch.
                        if (mrpt.type == 101)
                        {
                            strDBProc = "DBDTSACCTSTMT_TO_XML";
                        }
                        else if (mrpt.type == 103)
                        {
                            strDBProc = "DBDTSACCTRPT_TO_XML";
                        }
                        else if (mrpt.type == 104)
                        {
                            strDBProc = "DBDTSACCTNTF_TO_XML";
                        }
                        strDBAccess = "XML";
                        strDBParams = "\"" + DsnFi.Replace("\"", "\\\"") + "\" \"" + strDBCond + "\" \"" + p_hashParams["STMTOUTFILE"].ToString() + "\" \"" + strDBFields + "\"";
                    }
                    else
                        throw new Exception("RunRptExpStmt error : Format [" + mrpt.format + "] not implemented");
                    CFFmtRun mfmtrun = new CFFmtRun();
                    mfmtrun.ActiveConnection = mcna;
                    int lHandle = mfmtrun.FMTConnect("DTS");
                    int recordsCount = 10;
                    int modeExecute = 0;
                    int iErrCode;
                    m_UpdateWorkType(ref modeExecute, 1, false);
                    m_UpdateWorkType(ref modeExecute, 3, false);
                    // Here the arguments after "DTS" are the access name, the procedure and the
                    // parameter string, in that order. Setup, error fetch, trace read and
                    // disconnect follow the same order as the report path.
                    lret = mfmtrun.FMTWorkExecute("DTS", strDBAccess, strDBProc, strDBParams, "", false, recordsCount, modeExecute);
                    if (lret != 0)
                        mfmtrun.FMTGetErrorString(out p_strError, out iErrCode);
                    p_strTrace = mfmtrun.FMTReadTraceEx(); 
                    mfmtrun.FMTDisconnect(lHandle);
                }
                else if (mrpt.type == 201 || mrpt.type == 202 || mrpt.type == 203 || mrpt.type == 204)
                {
                    // Each delete type names its table and a key column that must not be NULL. The
                    // date filters below then choose which of those rows to remove.
                    string strDelWhere = (mrpt.type==201 ? "STATEMENTID" : (mrpt.type == 202 ? "REPORTID" : (mrpt.type==203 ? "NOTIFICATIONID" : (mrpt.type == 204 ? "MESSAGEIDENTIFICATION" : "FIELD_ERROR1")))) + " IS NOT NULL ";
                    string strDelTable = (mrpt.type==201 ? "DTSACCTSTMT_STATEMENT" : (mrpt.type == 202 ? "DTSACCTRPT_REPORT" : (mrpt.type==203 ? "DTSACCTNTF_NOTIFICATION" : (mrpt.type == 204 ? "DTSACCTSTATUS_MESSAGE" : "TABLE_ERROR"))));
                    // The creation-date filters for every delete type use this column.
                    string strDelDateCol = "CREATIONDATETIME";
                    // Only statements (type 201) get closing-balance conditions. Each condition
                    // selects rows outside the given dates, so those rows are the ones deleted.
                    if(mrpt.type == 201){
                        // With both bounds set, the two comparisons are joined with OR inside
                        // parentheses. Rows before the from day or after the to day are deleted,
                        // and rows inside the range are kept. With a single bound, only one side
                        // is removed.
                        if(!string.IsNullOrWhiteSpace(mdd.fiximpdatefromope) && !string.IsNullOrWhiteSpace(mdd.fiximpdatetoope)){
                            strDelWhere += " AND (CLOSINGBALANCEDATETIME < {ts '" + EscapeSqlLiteral(mdd.fiximpdatefromope) + " 00:00:00'} ";
                            strDelWhere += " OR CLOSINGBALANCEDATETIME > {ts '" + EscapeSqlLiteral(mdd.fiximpdatetoope) + " 00:00:00'}) ";
                        }else{
                            if (!string.IsNullOrWhiteSpace(mdd.fiximpdatefromope))
                            {
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + EscapeSqlLiteral(mdd.fiximpdatefromope) + " 00:00:00'} ";
                            }
                            if (!string.IsNullOrWhiteSpace(mdd.fiximpdatetoope))
                            {
                                strDelWhere += " AND CLOSINGBALANCEDATETIME > {ts '" + EscapeSqlLiteral(mdd.fiximpdatetoope) + " 00:00:00'} ";
                            }
                        }
                        // Each relative code sets a cutoff, and only rows with a closing balance
                        // earlier than that cutoff are deleted. "1" is today at midnight, "2"
                        // seven days back, "3" thirty days back, "4" twelve months back, "5" the
                        // latest Sunday, "6" the first of this month and "7" the first of this
                        // year.
                        if (!string.IsNullOrWhiteSpace(mdd.curimppervalope))
                        {
                            if (mdd.curimppervalope == "1")
                            {
                                string strDateCur = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "2")
                            {
                                string strDateCur = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "3")
                            {
                                string strDateCur = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "4")
                            {
                                string strDateCur = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "5")
                            {
                                string strDateCur = DateTime.Now.Date.AddDays(-1 * (int)DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "6")
                            {
                                string strDateCur = DateTime.Now.Date.ToString("yyyy-MM-01", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                            else if (mdd.curimppervalope == "7")
                            {
                                string strDateCur = DateTime.Now.Date.ToString("yyyy-01-01", CultureInfo.InvariantCulture);
                                strDelWhere += " AND CLOSINGBALANCEDATETIME < {ts '" + strDateCur + " 00:00:00'} ";
                            }
                        }
                    }
                    // Applies the same outside-the-range rule to the creation date for every
                    // delete type.
                    if(!string.IsNullOrWhiteSpace(mdd.fiximpdatefrom) && !string.IsNullOrWhiteSpace(mdd.fiximpdateto)){
                        strDelWhere += " AND (" + strDelDateCol + " < {ts '" + EscapeSqlLiteral(mdd.fiximpdatefrom) + " 00:00:00'} ";
                        strDelWhere += " OR " + strDelDateCol + " > {ts '" + EscapeSqlLiteral(mdd.fiximpdateto) + " 00:00:00'}) ";
                    }else{
                        if (!string.IsNullOrWhiteSpace(mdd.fiximpdatefrom))
                        {
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + EscapeSqlLiteral(mdd.fiximpdatefrom) + " 00:00:00'} ";
                        }
                        if (!string.IsNullOrWhiteSpace(mdd.fiximpdateto))
                        {
                            strDelWhere += " AND " + strDelDateCol + " > {ts '" + EscapeSqlLiteral(mdd.fiximpdateto) + " 00:00:00'} ";
                        }
                    }
                    // Same cutoff codes as the closing-balance block, here applied to the creation
                    // date, so rows created before the cutoff are removed.
                    if (!string.IsNullOrWhiteSpace(mdd.curimpperval))
                    {
                        if (mdd.curimpperval == "1")
                        {
                            string strDateCur = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "2")
                        {
                            string strDateCur = DateTime.Now.AddDays(-7).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "3")
                        {
                            string strDateCur = DateTime.Now.AddDays(-30).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "4")
                        {
                            string strDateCur = DateTime.Now.AddMonths(-12).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "5")
                        {
                            string strDateCur = DateTime.Now.Date.AddDays(-1 * (int)DateTime.Now.DayOfWeek).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "6")
                        {
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-MM-01", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                        else if (mdd.curimpperval == "7")
                        {
                            string strDateCur = DateTime.Now.Date.ToString("yyyy-01-01", CultureInfo.InvariantCulture);
                            strDelWhere += " AND " + strDelDateCol + " < {ts '" + strDateCur + " 00:00:00'} ";
                        }
                    }
                    // The account IN list is ANDed on as well, so only rows of the listed accounts
                    // are deleted.
                    if (mdd.accounts != null)
                    {
                        string strIn = "";
                        for (int i = 0; i < mdd.accounts.Count; i++)
                        {
                            if (string.IsNullOrEmpty(strIn))
                                strIn = "'" + EscapeSqlLiteral(mdd.accounts[i]) + "'";
                            else
                                strIn += ",'" + EscapeSqlLiteral(mdd.accounts[i]) + "'";
                        }
                        if (!string.IsNullOrEmpty(strIn))
                            strDelWhere += " AND LOCALACCOUNTID in (" + strIn + ")";
                    }
                    // Example: type 202 with creation cutoff code "1" gives "DELETE FROM
                    // DTSACCTRPT_REPORT WHERE REPORTID IS NOT NULL  AND CREATIONDATETIME < {ts
                    // '<today> 00:00:00'} ". With no filters, every row with a non-null key is
                    // deleted.
                    mcmd.CommandText = string.Format("DELETE FROM {0} WHERE {1} ", strDelTable, strDelWhere);
                    // adExecuteNoRecords tells ADODB that the statement returns no recordset. The
                    // out argument then receives the number of affected rows.
                    mcmd.Execute(out recaffect, Options: (int)ADODB.ExecuteOptionEnum.adExecuteNoRecords);
                    // The count comes back boxed and is unboxed to int for the caller.
                    p_iNbrDel = (int)recaffect;
                    // Writes a one-line JSON summary holding the deleted count, the table name and
                    // the report id, all as strings. Example: {"nbrdel":"5", "tabdel":
                    // "DTSACCTRPT_REPORT", "rptiddel":"12"}. Any existing file at that path is
                    // overwritten.
                    File.WriteAllText(p_hashParams["STMTOUTFILE"].ToString(), "{\"nbrdel\":\"" + recaffect.ToString() + "\", \"tabdel\": \"" + strDelTable + "\", \"rptiddel\":\"" + p_hashParams["RPTID"]?.ToString() + "\"}");
                }
                // On success the command is released and the connection is closed here. A failure
                // skips these lines and reaches the catch block instead.
                mcmd = null;
                mcna.Close();
                mcna = null;
            }
            catch (Exception exc)
            {
                // With Debug on, the full HResult, message and stack trace are written to the
                // console before the exception is replaced.
                if (Debug) Console.WriteLine("RecordJob error : HResult = [" + exc.HResult + "] ," +
                 "Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");
                // The connection is closed only if it is still open, because the failure may have
                // happened before Open succeeded or after the close above.
                if (mcna != null && mcna.State == (int)(ADODB.ObjectStateEnum.adStateOpen)) mcna.Close();
                // Only the message is passed on. The original exception type, HResult and stack
                // trace do not reach the caller.
                throw new Exception(exc.Message);
            }
        }   
    }

}

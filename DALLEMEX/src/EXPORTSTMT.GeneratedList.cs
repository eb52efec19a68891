/*
 * Returns one page of report-generation job rows, joined to their report definitions and limited
 * to report types 101 to 104, and reports the total number of matching rows. One filter string is
 * built from the optional filter fields and used by both queries. The first query, a COUNT, fills
 * the caller's total; the second numbers rows with ROW_NUMBER in the chosen sort order and keeps
 * only the requested page. Each row is mapped to an ExpGenList item. On any error the open
 * recordset and connection are closed and a new exception is thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Net.Mail;
using System.Xml.Schema;
using ADODB;
using UMAPILib;                   //*** UMapi
using DTSCOMMONPAY;
using Newtonsoft.Json;
using System.Web.Routing;
using System.Web.SessionState;

namespace DALLEMEX
{
    public partial class EXPORTSTMT

    {
        /// <summary>
        /// p_itotalRecords is set only when the count query returns a row; otherwise it keeps
        /// whatever value the caller passed in.
        /// </summary>
        public List<ExpGenList> ExpGeneratedList(ExpGenListParams p_oExpGenListParams, ref int p_itotalRecords)
        {
            List<ExpGenList> _oExpGeneratedList = new List<ExpGenList>();
            ADODB.Connection cnADOCnx = new ADODB.Connection();
            ADODB.Command cmdADO = new ADODB.Command();
            ADODB.Recordset rdADO = null;
            object missing = Type.Missing;
            // Every optional condition is appended to this clause with AND. The COUNT query and
            // the page query share it, so the total always matches the rows being paged.
            string sZFilter = " WHERE DTSREPORT.RPTTYPE in (101,102,103,104) ";
            try
            {
                cnADOCnx.Open(DsnFi);

                cmdADO.ActiveConnection = cnADOCnx;

                if (p_oExpGenListParams.filter != null)
                {
                    //*** voie de paiement
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.expori))
                    {
                        // Doubling each single quote keeps the value inside its SQL string
                        // literal.
                        sZFilter += " AND DTSSTMTRPTJOB.VPNAME = '" + p_oExpGenListParams.filter.expori.Replace("'", "''") + "'";
                    }
                    //*** typologie
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.exptype))
                    {
                        // Parsing and re-formatting means only an integer reaches the SQL text. A
                        // non-numeric value throws here, and the catch block rethrows it.
                        sZFilter += " AND DTSREPORT.RPTTYPE = " + int.Parse(p_oExpGenListParams.filter.exptype).ToString();
                    }
                    //*** statut
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.expsubtype))
                    {
                        sZFilter += " AND DTSREPORT.RPTSUBTYPE = " + int.Parse(p_oExpGenListParams.filter.expsubtype).ToString();
                    }
                    //*** libelle
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.explabel))
                    {
                        sZFilter += " AND DTSREPORT.RPTNAME LIKE '%" + p_oExpGenListParams.filter.explabel.Replace("'", "''") + "%'";
                    }
                    //*** date debut
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.expendjobbegin))
                    {
                        // The date is placed in an ODBC timestamp escape. The begin bound is set
                        // to 00:00:00, so the whole of that day is included.
                        sZFilter += " AND DTSSTMTRPTJOB.ENDJOB >= {ts '" + p_oExpGenListParams.filter.expendjobbegin.Replace("'", "''") + " 00:00:00'}";
                    }
                    //*** date fin
                    if (!string.IsNullOrEmpty(p_oExpGenListParams.filter.expendjobend))
                    {
                        // The test is strictly less than 23:59:59 of the end day, so rows in that
                        // day's last second are excluded.
                        sZFilter += " AND DTSSTMTRPTJOB.ENDJOB < {ts '" + p_oExpGenListParams.filter.expendjobend.Replace("'", "''") + " 23:59:59'}";
                    }
                }

                cmdADO.CommandText = "SELECT COUNT(*) AS RPTGENCOUNT FROM " +
                                        "DTSSTMTRPTJOB LEFT OUTER JOIN DTSREPORT " +
                                        "ON DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID " +
                                        sZFilter;

                rdADO = cmdADO.Execute(out missing, Type.Missing, (int)(CommandTypeEnum.adCmdUnspecified));
                if (!rdADO.EOF)
                {
                    // COUNT(*) is unboxed directly to int.
                    p_itotalRecords = (int)(rdADO.Fields["RPTGENCOUNT"].Value);
                }

                rdADO.Close();
                rdADO = null;

                // sortedcolumn and sortorder must not be null, because ToUpper is called on both.
                // The column name goes straight into ORDER BY, so any name outside this list falls
                // back to IDJOB.
                string sSortColumn = p_oExpGenListParams.sortedcolumn.ToUpper();
                string[] sAllowedColumns = { "IDJOB", "VPNAME", "RPTNAME", "RPTTYPE", "RPTSUBTYPE", "RPTFORMAT", "JOBSTATUS", "DATECREA", "STARTJOB", "ENDJOB", "JOBERROR" };
                if (Array.IndexOf(sAllowedColumns, sSortColumn) < 0)
                {
                    sSortColumn = "IDJOB";
                }
                // Anything other than DESC, in any letter case, sorts ascending.
                string sSortOrder = (p_oExpGenListParams.sortorder.ToUpper() == "DESC") ? "DESC" : "ASC";

                // Rows are numbered from 1 in sort order, and page n of size s keeps rows
                // (n-1)*s+1 to n*s. For example, page 3 with size 20 keeps rows 41 to 60. A page
                // past the end, or a page or size of zero or less, returns an empty list.
                cmdADO.CommandText = "SELECT * FROM " +
                     "(SELECT ROW_NUMBER() OVER(ORDER BY T." + sSortColumn + " " + sSortOrder + ") SQLROWNUM," +
                     " T.IDJOB, T.VPNAME, T.RPTNAME, T.RPTTYPE, T.RPTSUBTYPE, T.RPTFORMAT, T.JOBSTATUS, T.DATECREA, T.STARTJOB, T.ENDJOB, T.JOBERROR " +
                     " from " +
                     " (SELECT DTSSTMTRPTJOB.IDJOB, DTSSTMTRPTJOB.VPNAME, DTSREPORT.RPTNAME, DTSREPORT.RPTTYPE, DTSREPORT.RPTSUBTYPE, DTSSTMTRPTJOB.RPTFORMAT, DTSSTMTRPTJOB.JOBSTATUS, DTSSTMTRPTJOB.DATECREA, DTSSTMTRPTJOB.STARTJOB, DTSSTMTRPTJOB.ENDJOB, DTSSTMTRPTJOB.JOBERROR" +
                        " FROM " +
                        " DTSSTMTRPTJOB LEFT OUTER JOIN DTSREPORT " +
                        " ON DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID " + sZFilter + ") T ) TAB " +
                        " WHERE TAB.SQLROWNUM BETWEEN " + (((p_oExpGenListParams.currentpage - 1) * p_oExpGenListParams.pagesize) + 1).ToString() + " AND " + (p_oExpGenListParams.currentpage * p_oExpGenListParams.pagesize).ToString();

                rdADO = cmdADO.Execute(out missing, Type.Missing, (int)(CommandTypeEnum.adCmdUnspecified));

                while (!rdADO.EOF)
                {
                    ExpGenList _oExpGenListItem = new ExpGenList();

                    // Job columns are read without a DBNull check. The report columns below are
                    // checked because the LEFT OUTER JOIN leaves them null for jobs with no
                    // matching report.
                    _oExpGenListItem.expidjob = (rdADO.Fields["IDJOB"].Value).ToString().Trim();
                    _oExpGenListItem.expori = (rdADO.Fields["VPNAME"].Value).ToString().Trim();
                    _oExpGenListItem.explabel = (DBNull.Value.Equals(rdADO.Fields["RPTNAME"].Value)) ? "" : (rdADO.Fields["RPTNAME"].Value).Trim();
                    _oExpGenListItem.exptype = (DBNull.Value.Equals(rdADO.Fields["RPTTYPE"].Value)) ? "" : (rdADO.Fields["RPTTYPE"].Value).ToString();
                    _oExpGenListItem.expsubtype = (DBNull.Value.Equals(rdADO.Fields["RPTSUBTYPE"].Value)) ? "" : (rdADO.Fields["RPTSUBTYPE"].Value).ToString();
                    _oExpGenListItem.expformat = (rdADO.Fields["RPTFORMAT"].Value).ToString();
                    _oExpGenListItem.expstatus = (rdADO.Fields["JOBSTATUS"].Value).ToString();
                    // Each date is parsed from its string form in the current culture, then
                    // written invariantly as yyyy-MM-dd HH:mm:ss, so callers get one fixed format.
                    _oExpGenListItem.expdatecrea = (DBNull.Value.Equals(rdADO.Fields["DATECREA"].Value)) ? "" : DateTime.Parse(rdADO.Fields["DATECREA"].Value.ToString()).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                    _oExpGenListItem.expstartjob = (DBNull.Value.Equals(rdADO.Fields["STARTJOB"].Value)) ? "" : DateTime.Parse(rdADO.Fields["STARTJOB"].Value.ToString()).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                    _oExpGenListItem.expendjob = (DBNull.Value.Equals(rdADO.Fields["ENDJOB"].Value)) ? "" : DateTime.Parse(rdADO.Fields["ENDJOB"].Value.ToString()).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture);
                    // The error text is JavaScript-string encoded, which escapes quotes,
                    // backslashes and control characters.
                    _oExpGenListItem.expjoberror = (DBNull.Value.Equals(rdADO.Fields["JOBERROR"].Value)) ? "" : System.Web.HttpUtility.JavaScriptStringEncode(rdADO.Fields["JOBERROR"].Value.ToString());

                    _oExpGeneratedList.Add(_oExpGenListItem);
                    rdADO.MoveNext();
                }

                // On success the recordset, command and connection are released in that order
                // before the list is returned.
                rdADO.Close();
                rdADO = null;
                cmdADO = null;

                cnADOCnx.Close();
                cnADOCnx = null;

            }
            catch (Exception ex)
            {
                if ((Debug))
                {
                    Console.WriteLine("ExpGenList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                // Only a recordset that is still open is closed; it is null if the failure came
                // before the first query returned.
                if ((rdADO != null) && (rdADO.State == (int)(ObjectStateEnum.adStateOpen)))
                {
                    rdADO.Close();
                    rdADO = null;
                }
                if ((cnADOCnx != null) && (cnADOCnx.State == (int)(ObjectStateEnum.adStateOpen)))
                {
                    cnADOCnx.Close();
                }
                // Only the message is carried over. The original exception type, HResult and stack
                // trace are lost unless Debug printed them above.
                throw new Exception(ex.Message);
            }

            return _oExpGeneratedList;
        }


    }

}

/*
 * Reads one page of generated report jobs from DTSSTMTRPTJOB, left-joined to DTSREPORT, over an
 * ADODB connection opened with DsnFi. The optional filter is built once into a WHERE clause and
 * shared by two queries: a COUNT for the total and a ROW_NUMBER query for the requested page. The
 * count must run first, because it fills the ref total even when the page comes back empty. Each
 * page row becomes a RptGenList whose fields are all strings.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

using System.Xml.Serialization;
using System.Globalization;
using System.Net.Mail;
using System.Reflection;
using Newtonsoft.Json.Linq;
using ADODB;
using UMAPILib;

using Newtonsoft.Json;
using System.Web;

namespace DALLEMEX
{
    public partial class REPORTSTMT
    {
        /// <summary>
        /// Returns the requested page. It sets p_itotalRecords only when the count query returns a
        /// row, so otherwise the caller's value is kept.
        /// </summary>
        public List<RptGenList> RptGeneratedList(RptGenListParams p_oRptGenListParams, ref Int32 p_itotalRecords)
        {
            List<RptGenList> returnList = new List<RptGenList>();

            // The base clause keeps report types 1 to 4, and every filter below is appended with
            // AND, so filters can only narrow that set.
            string strFilter = " WHERE DTSREPORT.RPTTYPE IN (1,2,3,4) ";
            ADODB.Connection ralmedex_conn = new ADODB.Connection();
            ADODB.Command ralmedex_cmd = new ADODB.Command();
            ADODB.Recordset ralmedex_rs = null;
            // Type.Missing is the placeholder passed as the out records-affected argument of
            // Execute.
            Object ralmedex_rows = System.Type.Missing;

            try
            {
                ralmedex_conn.Open(DsnFi);
                ralmedex_cmd.ActiveConnection = ralmedex_conn;

                // With a null filter object, only the base clause applies.
                if (p_oRptGenListParams.filter != null)
                {
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rptori))
                    {
                        // Single quotes are doubled so the text stays inside one SQL string
                        // literal. For example, O'Neil becomes O''Neil.
                        strFilter += " AND DTSSTMTRPTJOB.VPNAME = '" + p_oRptGenListParams.filter.rptori.Replace("'", "''") + "'";
                    }
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rpttype))
                    {
                        // The value is parsed as an integer before it is concatenated, so
                        // non-numeric text throws here and ends in the catch block.
                        strFilter += " AND DTSREPORT.RPTTYPE = " + Convert.ToInt32(p_oRptGenListParams.filter.rpttype).ToString();
                    }
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rptsubtype))
                    {
                        strFilter += " AND DTSREPORT.RPTSUBTYPE = " + Convert.ToInt32(p_oRptGenListParams.filter.rptsubtype).ToString();
                    }
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rptlabel))
                    {
                        // Matches the label anywhere in RPTNAME through a %...% pattern.
                        strFilter += " AND DTSREPORT.RPTNAME LIKE '%" + p_oRptGenListParams.filter.rptlabel.Replace("'", "''") + "%'";
                    }
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rptendjobbegin))
                    {
                        // The date text is placed inside an ODBC timestamp escape with midnight
                        // appended, giving an inclusive start of that day.
                        strFilter += " AND DTSSTMTRPTJOB.ENDJOB >= {ts '" + p_oRptGenListParams.filter.rptendjobbegin.Replace("'", "''") + " 00:00:00'}";
                    }
                    if (!string.IsNullOrEmpty(p_oRptGenListParams.filter.rptendjobend))
                    {
                        // ENDJOB must fall strictly before 23:59:59 of the given end day.
                        strFilter += " AND DTSSTMTRPTJOB.ENDJOB < {ts '" + p_oRptGenListParams.filter.rptendjobend.Replace("'", "''") + " 23:59:59'}";
                    }
                }

                //Count
                ralmedex_cmd.CommandText = @"SELECT COUNT(*) AS RPTGENCOUNT FROM DTSSTMTRPTJOB LEFT OUTER JOIN DTSREPORT ON DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID " + strFilter + "";
                // Uses the same strFilter as the page query, so the total always describes the
                // same row set that is paged.
                ralmedex_rs = ralmedex_cmd.Execute(out ralmedex_rows);
                if (!ralmedex_rs.EOF)
                    p_itotalRecords = Convert.ToInt32(ralmedex_rs["RPTGENCOUNT"]);
                ralmedex_rs.Close();
                ralmedex_rs = null;


                // Only the listed column names reach ORDER BY, and any other value falls back to
                // IDJOB.
                string sSortColumn = p_oRptGenListParams.sortedcolumn.ToUpper();
                if (!new string[] { "IDJOB", "VPNAME", "RPTNAME", "RPTTYPE", "RPTSUBTYPE", "RPTFORMAT", "JOBSTATUS", "DATECREA", "STARTJOB", "ENDJOB", "JOBERROR" }.Contains(sSortColumn))
                    sSortColumn = "IDJOB";
                // Any value other than desc, in any letter case, sorts ascending.
                string sSortOrder = (p_oRptGenListParams.sortorder.ToUpper() == "DESC") ? "DESC" : "ASC";
                string sOrderBy = sSortColumn + " " + sSortOrder;
                // Rows are numbered in the chosen order, then kept between (page-1)*size+1 and
                // page*size. For example, currentpage 3 with pagesize 20 keeps rows 41 to 60.
                ralmedex_cmd.CommandText = @"SELECT * FROM (SELECT ROW_NUMBER() OVER(ORDER BY T." + sOrderBy + ") SQLROWNUM, T.IDJOB, T.VPNAME, T.RPTNAME, T.RPTTYPE, T.RPTSUBTYPE, T.RPTFORMAT, T.JOBSTATUS, T.DATECREA, T.STARTJOB, T.ENDJOB, T.JOBERROR " +
                                        "  from (SELECT DTSSTMTRPTJOB.IDJOB, DTSSTMTRPTJOB.VPNAME, DTSREPORT.RPTNAME, DTSREPORT.RPTTYPE, DTSREPORT.RPTSUBTYPE, DTSSTMTRPTJOB.RPTFORMAT, DTSSTMTRPTJOB.JOBSTATUS, DTSSTMTRPTJOB.DATECREA, DTSSTMTRPTJOB.STARTJOB, DTSSTMTRPTJOB.ENDJOB, DTSSTMTRPTJOB.JOBERROR " +
                                        "     FROM DTSSTMTRPTJOB LEFT OUTER JOIN DTSREPORT ON DTSSTMTRPTJOB.RPTID = DTSREPORT.RPTID " + strFilter + ") T " +
                                        ") TAB " +
                                        " WHERE TAB.SQLROWNUM BETWEEN " + 
                                        ((p_oRptGenListParams.currentpage - 1) * p_oRptGenListParams.pagesize + 1).ToString() + 
                                        " AND " + (p_oRptGenListParams.currentpage * p_oRptGenListParams.pagesize).ToString() + "";

                ralmedex_rs = ralmedex_cmd.Execute(out ralmedex_rows);
                while (!ralmedex_rs.EOF)
                {
                    RptGenList oRptGenList = new RptGenList();
                    // IDJOB and VPNAME are trimmed with no DBNull check, unlike the columns below.
                    oRptGenList.rptidjob = Convert.ToString(ralmedex_rs["IDJOB"]).Trim().ToString();
                    oRptGenList.rptori = Convert.ToString(ralmedex_rs["VPNAME"]).Trim().ToString();
                    // DBNull values in this and the following nullable columns become empty
                    // strings.
                    oRptGenList.rptlabel = ((System.DBNull.Value.Equals(ralmedex_rs["RPTNAME"])) ? "" : Convert.ToString(ralmedex_rs["RPTNAME"]).Trim());
                    oRptGenList.rpttype = ((System.DBNull.Value.Equals(ralmedex_rs["RPTTYPE"])) ? "" : Convert.ToString(ralmedex_rs["RPTTYPE"]));
                    oRptGenList.rptsubtype = ((System.DBNull.Value.Equals(ralmedex_rs["RPTSUBTYPE"])) ? "" : Convert.ToString(ralmedex_rs["RPTSUBTYPE"]));
                    oRptGenList.rptformat = Convert.ToString(ralmedex_rs["RPTFORMAT"]);
                    oRptGenList.rptstatus = Convert.ToString(ralmedex_rs["JOBSTATUS"]);
                    // Each date is converted to text, parsed back to a DateTime, and written as
                    // yyyy-MM-dd HH:mm:ss with the invariant culture, so the output does not
                    // depend on the server's locale.
                    oRptGenList.rptdatecrea = ((System.DBNull.Value.Equals(ralmedex_rs["DATECREA"])) ? "" : Convert.ToDateTime(Convert.ToString(ralmedex_rs["DATECREA"])).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                    oRptGenList.rptstartjob = ((System.DBNull.Value.Equals(ralmedex_rs["STARTJOB"])) ? "" : Convert.ToDateTime(Convert.ToString(ralmedex_rs["STARTJOB"])).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                    oRptGenList.rptendjob = ((System.DBNull.Value.Equals(ralmedex_rs["ENDJOB"])) ? "" : Convert.ToDateTime(Convert.ToString(ralmedex_rs["ENDJOB"])).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                    // Quotes, backslashes and control characters in the error text are escaped for
                    // use inside a JavaScript string literal.
                    oRptGenList.rptjoberror = ((System.DBNull.Value.Equals(ralmedex_rs["JOBERROR"])) ? "" : System.Web.HttpUtility.JavaScriptStringEncode(Convert.ToString(ralmedex_rs["JOBERROR"])));

                    returnList.Add(oRptGenList);
                    ralmedex_rs.MoveNext();
                }
                // Releases the recordset, command and connection on the normal path. The catch
                // block below closes whatever is still open.
                ralmedex_rs.Close();
                ralmedex_rs = null;
                ralmedex_cmd = null;
                ralmedex_conn.Close();
                ralmedex_conn = null;
            }
            catch (Exception err_caught)
            {
                // The diagnostic output is written only when Debug is set.
                if (Debug) Console.WriteLine("RptGenList error : HResult = [" + err_caught.HResult.ToString() + "] ,Message = [" + err_caught.Message + "], StackTrace = [" + err_caught.StackTrace + "]");
                if (ralmedex_rs != null)
                {
                    if (ralmedex_rs.State == (int)ADODB.ObjectStateEnum.adStateOpen)
                    {
                        ralmedex_rs.Close();
                        ralmedex_rs = null;
                    }
                }
                if (ralmedex_conn != null)
                {
                    if (ralmedex_conn.State == (int)ADODB.ObjectStateEnum.adStateOpen) ralmedex_conn.Close();
                }
                // Rethrows a new Exception that carries only the original message.
                throw new Exception(err_caught.Message);
            }
    
            // If no rows fall in the page, an empty list is returned.
            return returnList;
        }
    }
}

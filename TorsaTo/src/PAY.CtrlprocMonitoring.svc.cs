/*
 * Returns one page of payment procedure executions for the monitoring screen, after checking that
 * the logged user holds the monitoring right. A SQL query is built whose visible products depend
 * on the widget's profile, and filter, sort and paging values from the request are added to it.
 * When asked, a COUNT over the same query fills totalRecords. Each row is mapped into the reply,
 * and its packed task string is split into task entries. Failures are reported through the reply's
 * error object rather than thrown, and the finally block closes the connection if it is still
 * open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel.Web;
using System.ServiceModel.Activation;
using System.ServiceModel;
using DevTrends.WCFDataAnnotations;
using System.Web.Configuration;
using UMAPILib;
using System.Globalization;
using System.Reflection;
using System.Data.SqlClient;
using System.IO.Compression;
using System.Globalization;
using CYVOVO;
using DTSCOMMONPAY;
using ZALDALIN;
using SELLATOR;
using DALLEMEX;
using Microsoft.Win32;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    /// <summary>
    ///  API PAY code
    /// </summary>   
    public partial class PAY : IPAY
    {
        #region Controle ordres bancaires

        /// <summary>
        /// CtrlprocMonitoring Service
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT")]
        public CtrlprocMonitoringRep CtrlprocMonitoring(CtrlprocMonitoringReq p_oReq)
        {
            if (Debug) Console.WriteLine("CtrlprocMonitoring method has been called");

            // The reply's error and list are created before anything can fail, so the permission
            // return and the catch path also hand back non-null objects.
            CtrlprocMonitoringRep oRep = new CtrlprocMonitoringRep();
            oRep.error = new Erreur();
            oRep.ctrlprocs = new List<Ctrlprocmonitoring>();
            ADODB.Connection oConnection = new ADODB.Connection();
            ADODB.Command oCommand = new ADODB.Command();
            ADODB.Recordset oRs = new ADODB.Recordset();
            // Receives the affected-record count through Execute's out parameter.
            object oAffected = Type.Missing;

            try
            {
                // This check runs before any connection is opened; a refused user gets the right's
                // own code as the error number.
                if (!m_oLoggedUser.IsAllowedTo(((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_CTRLPROC_MONITORING_)))
                {
                    oRep.error.number = _RIGHT_CTRLPROC_MONITORING_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The profile of the PAYCTRLPROC widget in the web workgroup decides which
                // products (VPNAME) the query may return.
                string strWidgetProfil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYCTRLPROC"].Profile;
                string strWhereInProfiles = "";
                // SELFWORKING excludes the products linked to any of the user's profiles; any
                // other value keeps only that single product.
                if (strWidgetProfil == "SELFWORKING")
                {
                    string strProfileList = "";
                    // Builds quoted, comma-separated literals; for example, profiles A and B give
                    // N'A',N'B'.
                    for (int idx = 0; idx < m_oLoggedUser.Profiles.Count; idx++)
                    {
                        if (idx != 0) strProfileList += ",";
                        strProfileList += "N'" + ((UMAPILib.UMAPIProfile)m_oLoggedUser.Profiles[idx]).Code + "'";
                    }

                    // With no profiles, N'' keeps the IN list valid, so nothing is excluded.
                    strWhereInProfiles = string.Format(
                            " NOT IN (SELECT VPNAME FROM UM_PROFILES_ORIGIN WHERE PROFILE_CODE IN ({0})) " ,
                            m_oLoggedUser.Profiles.Count == 0 ? "N''" : strProfileList);
                }
                else 
                {
                    strWhereInProfiles = string.Format(" IN ('{0}') ", strWidgetProfil);
                }

                oConnection.Open(m_oLoggedUser.ActiveConnection);
                oCommand.ActiveConnection = oConnection;

                // For each execution, the tasks are joined in TASKPOS order as "type~status"
                // pieces separated by 'µ'. Tasks with no history row for this file get the _NULL_
                // marker. Oracle uses LISTAGG; SQL Server uses FOR XML PATH, and STUFF drops the
                // leading separator.
                string strTaskList = m_oLoggedUser.IsOracleConnection() ? "(SELECT LISTAGG(TO_NCHAR(T.TASKTYPE) || N'~' || CASE WHEN H.STATUS IS NULL THEN N'" + _NULL_ + "' ELSE TO_NCHAR(H.STATUS) END, N'µ') WITHIN GROUP (ORDER BY T.TASKPOS ASC) FROM DTSPAYPROC_TASK T LEFT OUTER JOIN DTSAFPROC_EXEC_HST H ON T.IDPROC = H.IDPROC AND T.IDTASK = H.IDTASK AND H.FILE_ID = E.FILE_ID WHERE T.IDPROC = E.IDPROC)" :
                                                                         "(SELECT STUFF((SELECT N'µ' + CAST(T.TASKTYPE AS NVARCHAR(5)) + N'~' + CASE WHEN H.STATUS IS NULL THEN N'" + _NULL_ + "' ELSE CAST(H.STATUS AS NVARCHAR(16)) END FROM DTSPAYPROC_TASK T LEFT OUTER JOIN DTSAFPROC_EXEC_HST H ON T.IDPROC = H.IDPROC AND T.IDTASK = H.IDTASK AND H.FILE_ID = E.FILE_ID WHERE T.IDPROC = E.IDPROC ORDER BY T.TASKPOS ASC FOR XML PATH('')), 1, 1, ''))";
                // {0} is the profile condition and {1} the task subquery. DATE_BEGIN and DATE_END
                // are the earliest start and latest end in the history for the same procedure and
                // file. The aliases exist so that the outer filter and ORDER BY can name them.
                string strExecRequest = string.Format("SELECT E.IDPROC, P.LABEL AS DESCRIPTION, E.STATUS, (SELECT MIN(DATE_BEGIN) FROM DTSAFPROC_EXEC_HST H WHERE H.IDPROC = E.IDPROC AND H.FILE_ID = E.FILE_ID) AS DATE_BEGIN, (SELECT MAX(DATE_END) FROM DTSAFPROC_EXEC_HST H WHERE H.IDPROC = E.IDPROC AND H.FILE_ID = E.FILE_ID) AS DATE_END, E.FILE_ID AS IDFILE, P.VPNAME AS PRODUCT, {1} AS TASKS FROM DTSAFPROC_EXEC E, DTSPAYPROC P WHERE E.IDPROC = P.IDPROC AND P.VPNAME {0}", strWhereInProfiles, strTaskList);

                // The filter applies to the aliased columns of the inner query. It starts with a
                // base condition so that each criterion can be appended with AND.
                string strFilterRequest = "IDPROC IS NOT NULL";
                // Status is converted to an integer before being placed in the SQL.
                if (p_oReq.filter.searchstatus != null) strFilterRequest += string.Format(" AND STATUS = {0}", Convert.ToInt32(p_oReq.filter.searchstatus, CultureInfo.InvariantCulture));
                // Text filters are substring LIKE matches, with single quotes doubled.
                if (p_oReq.filter.searchdescription != null) strFilterRequest += string.Format(" AND DESCRIPTION LIKE N'%{0}%'", p_oReq.filter.searchdescription.Replace("'", "''") );
                if (p_oReq.filter.searchidfile != null) strFilterRequest += string.Format(" AND IDFILE LIKE N'%{0}%'", p_oReq.filter.searchidfile.Replace("'", "''"));
                if (p_oReq.filter.searchproduct != null) strFilterRequest += string.Format(" AND PRODUCT LIKE N'%{0}%'", p_oReq.filter.searchproduct.Replace("'", "''"));
                // Dates must be yyyy-MM-dd, otherwise ParseExact throws and the catch block
                // reports error 44. The "from" date is inclusive and the "to" date is exclusive.
                if (p_oReq.filter.searchbegindatefrom != null) strFilterRequest += string.Format(" AND DATE_BEGIN >= {0}", UMAPILib.Schema.SQLDate( DateTime.ParseExact(p_oReq.filter.searchbegindatefrom, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), m_oLoggedUser.Workgroup));
                if (p_oReq.filter.searchbegindateto != null) strFilterRequest += string.Format(" AND DATE_BEGIN < {0}", UMAPILib.Schema.SQLDate( DateTime.ParseExact(p_oReq.filter.searchbegindateto, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), m_oLoggedUser.Workgroup));

                // Get number of records without pagination
                if (p_oReq.bGetCount)
                {
                    // The count uses the same request and filter without paging, so totalRecords
                    // covers every matching row.
                    oCommand.CommandText = string.Format("SELECT COUNT(*) AS NB FROM ({0}) T WHERE {1}", strExecRequest, strFilterRequest);
                    oRs = oCommand.Execute(out oAffected, Type.Missing, (Int32)ADODB.CommandTypeEnum.adCmdUnspecified);
                    if (!oRs.EOF)
                    {
                        oRep.totalRecords = ((int)oRs["NB"]);
                    }
                    // The recordset is closed before oRs is reused for the page query.
                    oRs.Close();
                    oRs = null;
                }
                
                // BEGIN and END are accepted as short forms, and any name outside the list falls
                // back to IDPROC. The order is DESC only when sortOrder equals DESC, ignoring case
                // and surrounding spaces.
                string strSortColumn = p_oReq.sortedColumn.ToUpper();
                if (strSortColumn == "BEGIN" || strSortColumn == "END") strSortColumn = "DATE_" + strSortColumn;
                if (!new[] { "IDPROC", "DESCRIPTION", "STATUS", "DATE_BEGIN", "DATE_END", "IDFILE", "PRODUCT", "TASKS" }.Contains(strSortColumn)) strSortColumn = "IDPROC";
                string strOrderby = string.Format("{0} {1}", strSortColumn, string.Equals((p_oReq.sortOrder ?? "").Trim(), "DESC", StringComparison.OrdinalIgnoreCase) ? "DESC" : "ASC");
                // Row numbers are assigned after filtering; for example, currentPage 3 with
                // pageSize 20 selects rows 41 to 60.
                oCommand.CommandText = "SELECT * FROM (" +
                                      "SELECT ROW_NUMBER() OVER(ORDER BY " + strOrderby + ") SQLROWNUM, T.* " +
                                      "from (" + strExecRequest + ") T " +
                                      "WHERE " + strFilterRequest + 
                                      ") TAB  WHERE TAB.SQLROWNUM BETWEEN " + ((p_oReq.currentPage - 1) * p_oReq.pageSize + 1).ToString() + " AND " + (p_oReq.currentPage * p_oReq.pageSize).ToString();
                
                oRs = oCommand.Execute(out oAffected, Type.Missing, (Int32)ADODB.CommandTypeEnum.adCmdUnspecified);

                while (!oRs.EOF)
                {
                    Ctrlprocmonitoring oCtrlproc = new Ctrlprocmonitoring();
                    
                    oCtrlproc.idproc = oRs["IDPROC"].ToString();
                    oCtrlproc.description = oRs["DESCRIPTION"].Trim();
                    oCtrlproc.status = oRs["STATUS"].ToString();
                    // Dates are formatted with the "G" pattern in the user's language culture, and
                    // stay null when the column is DBNull.
                    oCtrlproc.begin = (!System.DBNull.Value.Equals(oRs["DATE_BEGIN"]) ? oRs["DATE_BEGIN"].ToString("G", m_oLoggedUser.GetUserLanguageCulture()) : null);
                    oCtrlproc.end = (!System.DBNull.Value.Equals(oRs["DATE_END"]) ? oRs["DATE_END"].ToString("G", m_oLoggedUser.GetUserLanguageCulture()) : null);
                    oCtrlproc.idfile = oRs["IDFILE"].Trim();
                    oCtrlproc.product = oRs["PRODUCT"].Trim();
                    oCtrlproc.ctrltasks = new List<Ctrltask>();

                    // A NULL task string leaves ctrltasks as an empty list.
                    if (!System.DBNull.Value.Equals(oRs["TASKS"]))
                    {
                        // Each 'µ' piece splits at '~' into the task type and the status.
                        foreach (string strTask in ((string)oRs["TASKS"]).Split('µ'))
                        {
                            string[] arrTask = strTask.Split('~');
                            
                            Ctrltask oTask = new Ctrltask();
                            oTask.type = arrTask[0].Trim();
                            oTask.status = arrTask[1] == _NULL_ ? "0" : arrTask[1].Trim(); //0 means not executed 
                            oCtrlproc.ctrltasks.Add(oTask);
                        }
                    }

                    oRep.ctrlprocs.Add(oCtrlproc);
                    oRs.MoveNext();
                }
                
                oCommand = null;

                oConnection.Close();
                oConnection = null;

            }
            catch (Exception exc)
            {
                oRep.error.number = 44;
                oRep.error.description = exc.Message;

                if (Debug) Console.WriteLine("CtrlprocMonitoring error : HResult = [" + exc.HResult + "] ,Message = [" + exc.Message + "], StackTrace = [" + exc.StackTrace + "]");                
            }
            finally
            {
                // Covers exceptions raised after Open; on success, oConnection was already closed
                // and set to null, so this does nothing.
                if ((oConnection != null) && (oConnection.State == (Int32 )ADODB.ObjectStateEnum.adStateOpen)) oConnection.Close();
            }

            // Return Ctrlproc
            return oRep;
        }
        #endregion
    } 
}

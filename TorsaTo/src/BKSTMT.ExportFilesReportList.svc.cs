/*
 * Serves the bank statement operations for export setups, generated export files and report
 * setups. The export operations activate or deactivate export setups, list, delete or download
 * generated export files. The report operations list report setups or load the data and lookup
 * lists for one report. Each operation creates its reply with an empty error object, checks a
 * right on the logged user, and builds an EXPORTSTMT or REPORTSTMT helper from the profile and
 * catalog stored for the current web workgroup under BKEXPORT or BKREPORT. Exceptions inside each
 * operation's main block become the reply's error number and description, so callers must read the
 * error field rather than expect a fault. The activate and deactivate paths also audit each item
 * and can refuse items last acted on by the current user.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Runtime.Remoting;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.Text;
using System.Xml.XPath;
using DevTrends.WCFDataAnnotations;
using DALLEMEX;
using ZALDALIN;
using UMAPILib;
using static UMAPILib.UmapiEnums;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        /// <summary>
        /// Groups the operation under the bank statement tag in the generated Swagger description.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ExportingExportActivate
        public ExportingExportActivateRep ExportingExportActivate(ExportingExportActivateReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ExportingExportActivate method has been called");

            ExportingExportActivateRep oRep = new ExportingExportActivateRep();
            // The error object is created before any check so that the early returns below still
            // hand back a non-null error.
            oRep.error = new Erreur();

            // A missing or empty list returns at once, before successlist is created, so the
            // reply's successlist stays null rather than empty.
            if (p_oReq.exportslist == null || p_oReq.exportslist.Length == 0)
                return oRep;

            // This first audit text holds only the raw id of the first entry, so the catch block
            // has something to log if loading that export fails; once the export is read it is
            // replaced by the name-and-origin text.
            string s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Activate.Id", m_oAuditLang), p_oReq.exportslist[0]);
            oRep.successlist = new List<string>();
            // Holds the id being processed; the catch block copies it into itemerror so the caller
            // knows which entry failed, and it stays null when the failure comes before the loop.
            string exportsCode = null;
            try
            {
                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog,
                                m_oLoggedUser);

                oExportStmt.Debug = Debug;

                EXPORTSTMT.Export export = new EXPORTSTMT.Export();
                // The first export is read before the rights check only so that a refusal can be
                // audited with its name and origin; Int64.Parse throws on a non-numeric id, which
                // ends the call through the catch block.
                oExportStmt.GetExportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.exportslist[0]), ref export);

                s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Activate", m_oAuditLang), export.name, export.origin);

                // The right is checked once for the whole batch; a refusal is audited, returns the
                // right constant as error number, and leaves successlist empty.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_ACTIVATE_))
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, _PERMISSION_ERROR_MSG_));
                    oRep.error.number = _RIGHT_EXPORT_SETUP_ACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The policy flag is read once for the batch; when it is on, an export whose
                // lastactionuser equals the current web user is refused below.
                bool b4eyes = (new PasswordPolicyWeb(m_oLoggedUser)).FourEyesBankexport;
                bool err4eyes = false;

                // Ids are handled in order, reloading the same export object by ref each time. A
                // same-user refusal only skips that item, but an exception on any item stops the
                // loop, so earlier items stay activated and remain listed in successlist.
                for (int i = 0; i < p_oReq.exportslist.Length; i++)
                {

                    oExportStmt.GetExportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.exportslist[i]), ref export);
                    s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Activate", m_oAuditLang), export.name, export.origin);

                    exportsCode = p_oReq.exportslist[i];

                    // Example: flag on, ids A, B, C, and B was last acted on by this user; A and C
                    // are activated and listed, B is audited as an error, and the reply also
                    // carries the same-user error after the loop.
                    if (b4eyes && export.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, _4EYES_ERROR_MSG_));
                        err4eyes = true;
                        continue;
                    }

                    // After each activation the workgroup's event is signalled with Set if one is
                    // registered for that workgroup; workgroups without an entry are skipped.
                    oExportStmt.ExportActivate(m_oLoggedUser, export);
                    if (ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup))
                        ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set();

                    oRep.successlist.Add(exportsCode);
                    m_oLoggedUser.StmtExpAudit.AddStmtexpInfoLog(s_audit_id_event);
                }

                // Partial success is reported by returning both: successlist holds the activated
                // ids while the error fields say at least one item was refused.
                if (err4eyes == true)
                {
                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;
                    return oRep;
                }
            }
            catch (Exception e)
            {
                // The logged text is whatever was built last: the raw-id text if the first export
                // could not be read, otherwise the name and origin of the export in progress.
                m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, e.Message));
                if (exportsCode != null)
                    oRep.itemerror = exportsCode;
                // The error number is the exception's HResult, not one of the right constants, so
                // callers can tell rights refusals from failures.
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ExportingExportActivate error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ExportingExportDeactivate
        public ExportingExportDeactivateRep ExportingExportDeactivate(ExportingExportDeactivateReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ExportingExportDeactivate method has been called");

            ExportingExportDeactivateRep oRep = new ExportingExportDeactivateRep();
            oRep.error = new Erreur();

            if (p_oReq.exportslist == null || p_oReq.exportslist.Length == 0)
                return oRep;

            // Mirrors activation: the raw-id audit text covers a failure while the first export is
            // read.
            string s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Deactivate.Id", m_oAuditLang), p_oReq.exportslist[0]);
            oRep.successlist = new List<string>();
            string exportsCode = null;
            try
            {
                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog,
                                m_oLoggedUser);

                oExportStmt.Debug = Debug;

                EXPORTSTMT.Export export = new EXPORTSTMT.Export();
                // Read before the rights check only to build the audit text with the export's name
                // and origin.
                oExportStmt.GetExportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.exportslist[0]), ref export);

                s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Deactivate", m_oAuditLang), export.name, export.origin);

                // One rights check covers the whole batch; a refusal is audited and returns with
                // successlist empty.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_DEACTIVATE_))
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, _PERMISSION_ERROR_MSG_));
                    oRep.error.number = _RIGHT_EXPORT_SETUP_DEACTIVATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                bool b4eyes = (new PasswordPolicyWeb(m_oLoggedUser)).FourEyesBankexport;
                bool err4eyes = false;

                // Same per-item flow as activation: same-user refusals are skipped with continue,
                // while an exception stops the loop with earlier deactivations already done.
                for (int i = 0; i < p_oReq.exportslist.Length; i++)
                {
                    oExportStmt.GetExportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.exportslist[i]), ref export);
                    s_audit_id_event = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Deactivate", m_oAuditLang), export.name, export.origin);

                    exportsCode = p_oReq.exportslist[i];

                    if (b4eyes && export.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, _4EYES_ERROR_MSG_));
                        err4eyes = true;
                        continue;
                    }

                    // Unlike activation, no workgroup event is signalled after a deactivation.
                    oExportStmt.ExportDeactivate(m_oLoggedUser, export);

                    oRep.successlist.Add(exportsCode);
                    m_oLoggedUser.StmtExpAudit.AddStmtexpInfoLog(s_audit_id_event);
                }

                // Returned ids in successlist plus this error mean some items were deactivated and
                // others refused.
                if (err4eyes == true)
                {
                    oRep.error.number = _4EYES_ERROR_;
                    oRep.error.description = _4EYES_ERROR_MSG_;
                    return oRep;
                }
            }
            catch (Exception e)
            {
                m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", s_audit_id_event, e.Message));
                if (exportsCode != null)
                    oRep.itemerror = exportsCode;
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ExportingExportDeactivate error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ExpGenList
        public ExpGenListRep ExpGenList(ExpGenListReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ExpGenList method has been called");

            ExpGenListRep oRep = new ExpGenListRep();
            oRep.error = new Erreur();

            try
            {
                // Refusals in the list, delete and download operations are returned without an
                // audit entry, unlike the setup operations.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_EXPORT_DOC_LIST_))
                {
                    oRep.error.number = _RIGHT_EXPORT_DOC_LIST_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                // DsnFi is set from the logged user's active connection through the initializer,
                // as in the delete and download operations.
                EXPORTSTMT oStmt = new EXPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog,
                                m_oLoggedUser)
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection
                };

                EXPORTSTMT.ExpGenListParams v_oParams = new EXPORTSTMT.ExpGenListParams();

                // Client column names are mapped case-insensitively to stored column names, e.g.
                // "exptype" becomes RPTTYPE and "EXPORI" becomes VPNAME; any other value passes
                // through unchanged and is checked below.
                v_oParams.sortedcolumn = string.Compare(p_oReq.sortedColumn, "EXPSUBTYPE", true) == 0 ? "RPTSUBTYPE" :
                                         string.Compare(p_oReq.sortedColumn, "EXPTYPE",    true) == 0 ? "RPTTYPE" :
                                         string.Compare(p_oReq.sortedColumn, "EXPORI",     true) == 0 ? "VPNAME" :
                                         string.Compare(p_oReq.sortedColumn, "EXPLABEL",   true) == 0 ? "RPTNAME" :
                                         string.Compare(p_oReq.sortedColumn, "EXPENDJOB",  true) == 0 ? "ENDJOB" : p_oReq.sortedColumn;

                // Because unmapped names pass through, a non-empty name must consist only of
                // letters, digits and underscores; otherwise an ArgumentException is thrown and
                // returned as an error reply.
                if (!string.IsNullOrEmpty(v_oParams.sortedcolumn) && !IsSortColumnName(v_oParams.sortedcolumn))
                    throw new ArgumentException("Invalid sort column", "sortedColumn");

                v_oParams.sortorder = p_oReq.sortOrder;
                v_oParams.pagesize = p_oReq.pageSize;
                v_oParams.currentpage = p_oReq.currentPage;
                v_oParams.usercode = m_oLoggedUser.Code;
                // A filter object is created in every case, empty when the request has none, so
                // the list call never receives a null filter.
                v_oParams.filter = new EXPORTSTMT.ExpGenListFilter();

                if (p_oReq.filter != null)
                {
                    v_oParams.filter.expori = p_oReq.filter.expori;
                    v_oParams.filter.exptype = p_oReq.filter.exptype;
                    v_oParams.filter.expsubtype = p_oReq.filter.expsubtype;
                    v_oParams.filter.explabel = p_oReq.filter.explabel;
                    v_oParams.filter.expendjobbegin = p_oReq.filter.expendjobbegin;
                    v_oParams.filter.expendjobend = p_oReq.filter.expendjobend;
                }

                // The total record count is written into the reply by ref together with the
                // requested page of rows.
                oRep.expgenlist = oStmt.ExpGeneratedList(v_oParams, ref oRep.totalRecords);

                // Looked up even when filter lists are not requested; it is null when no model
                // matches the profile.
                XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKEXPORT']/model[@m = '" + strWigetProfile + "']");

                // Origins are loaded for the SELFWORKING profile, and for other profiles only if
                // their model's display/origin text is not "false"; with no matching model,
                // originlist is left as the reply type created it.
                if (p_oReq.bGetFiltersList)
                {
                    if (strWigetProfile == "SELFWORKING")
                    {
                        oRep.originlist = oStmt.OriginList(m_oLoggedUser);
                    }
                    else if (modelNavigator != null)
                    {
                        if (modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oStmt.OriginList(m_oLoggedUser);
                        }
                    }
                }

            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("RptGenList error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Accepts a name only if every character is a letter, digit or underscore, e.g. RPT_NAME1
        /// passes while "RPTNAME DESC" fails on the space. char.IsLetterOrDigit also accepts
        /// non-Latin letters, and an empty string passes because the loop never runs.
        /// </summary>
        private static bool IsSortColumnName(string p_strColumn)
        {
            foreach (char c in p_strColumn)
            {
                if (!char.IsLetterOrDigit(c) && c != '_')
                    return false;
            }
            return true;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ExpGenDelete
        public ExpGenDeleteRep ExpGenDelete(ExpGenDeleteReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ExpGenDelete method has been called");

            ExpGenDeleteRep oRep = new ExpGenDeleteRep();
            oRep.error = new Erreur();

            try
            {
                // Deleting and downloading generated files share the same manage right.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_EXPORT_DOC_MANAGE_))
                {
                    oRep.error.number = _RIGHT_EXPORT_DOC_MANAGE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oStmt = (new EXPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog,
                                m_oLoggedUser)
                {
                    Debug = Debug,
                    DsnFi = m_oLoggedUser.ActiveConnection
                });


                // The job list is passed straight to the helper; the reply carries only the error
                // object, so success is a reply whose error was not filled.
                oStmt.ExpGeneratedDelete(p_oReq.listexpjob);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ExpGenDelete error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ExpGenGetFile
        public ExpGenGetFileRep ExpGenGetFile(ExpGenGetFileReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ExpGenGetFile method has been called");

            ExpGenGetFileRep oRep = new ExpGenGetFileRep();
            oRep.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_EXPORT_DOC_MANAGE_))
                {
                    oRep.error.number = _RIGHT_EXPORT_DOC_MANAGE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oStmt = new EXPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog,
                                m_oLoggedUser);
                oStmt.Debug = Debug;
                // DsnFi is set from the user's active connection before the file is read, as in
                // the list and delete operations.
                oStmt.DsnFi = m_oLoggedUser.ActiveConnection;

                // The file for the requested job is returned in expfile; an exception leaves
                // expfile unset and fills the error fields instead.
                oRep.expfile = oStmt.ExpGeneratedGetFile(p_oReq.expjob);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ExpGenGetFile error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ReportingReportList
        public ReportingReportListRep ReportingReportList(ReportingReportListReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ReportingReportList method has been called");

            ReportingReportListRep oRep = new ReportingReportListRep();
            oRep.error = new Erreur();
            // Starts as an empty list so a refused or failed call returns no reports rather than
            // null.
            oRep.reports = new List<DALLEMEX.REPORTSTMT.Report>();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_ACCESS_))
                {
                    oRep.error.number = _RIGHT_REPORT_SETUP_ACCESS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                REPORTSTMT oStmt = new REPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                m_oLoggedUser);
                oStmt.Debug = Debug;

                // The account number from the request is passed to the helper together with the
                // logged user to select the reports.
                oRep.reports = oStmt.ReportList(m_oLoggedUser, p_oReq.accountnumber);
                oRep.widgetprofile = strWigetProfile;

                // Lookup lists are filled only when getlist is exactly the string "1"; any other
                // value, including null, returns just the reports and the profile.
                if (p_oReq.getlist == "1")
                {
                    oRep.userlist = oStmt.UserList(m_oLoggedUser);

                    // For SELFWORKING the helper supplies the origins; other profiles get a
                    // one-item list holding the profile name, unless their model hides origins
                    // with display/origin set to "false".
                    if (strWigetProfile == "SELFWORKING")
                    {
                        oRep.originlist = oStmt.OriginList(m_oLoggedUser);
                    }
                    else
                    {
                        XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKREPORT']/model[@m = '" + strWigetProfile + "']");

                        if (modelNavigator != null && modelNavigator.SelectSingleNode("display/copyrights").ToString() == "false")
                        {
                            oRep.copyrights = false;
                        }

                        if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = new List<string>();
                            oRep.originlist.Add(strWigetProfile);
                        }
                    }

                    oRep.accountlist = oStmt.AccountList(m_oLoggedUser);
                    oRep.banklist = oStmt.BankList(m_oLoggedUser);
                }
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ReportingReportList error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ReportingReportData
        public ReportingReportDataRep ReportingReportData(ReportingReportDataReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ReportingReportData method has been called");

            ReportingReportDataRep oRep = new ReportingReportDataRep();
            oRep.error = new Erreur();
            // data and its account and bank lists start empty so a refused or failed call still
            // returns them non-null.
            oRep.data = new REPORTSTMT.ReportData();
            oRep.data.accounts = new List<string>();
            oRep.data.banks = new List<string>();

            try
            {
                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;

                REPORTSTMT oStmt = new REPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                m_oLoggedUser);
                oStmt.Debug = Debug;

                // Origin handling matches the report list: SELFWORKING asks the helper, other
                // profiles return their own profile name unless the model hides origins.
                if (strWigetProfile == "SELFWORKING")
                {
                    oRep.originlist = oStmt.OriginList(m_oLoggedUser);
                }
                else
                {
                    XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKREPORT']/model[@m = '" + strWigetProfile + "']");

                    if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                    {
                        oRep.originlist = null;
                    }
                    else
                    {
                        oRep.originlist = new List<string>();
                        oRep.originlist.Add(strWigetProfile);
                    }
                }

                oRep.accountlist = oStmt.AccountList(m_oLoggedUser);
                oRep.banklist = oStmt.BankList(m_oLoggedUser);

                REPORTSTMT.Report report = new REPORTSTMT.Report();

                // The report is read from the numeric elmntid; Int64.Parse throws on a non-numeric
                // value, which returns through the catch block with the lists already filled.
                oStmt.GetReportFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.elmntid), ref report);

                // The edit right is checked only after the lists and report are loaded, so a
                // refusal clears the three lists to null before returning.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_EDIT_))
                {
                    oRep.originlist = null;
                    oRep.accountlist = null;
                    oRep.banklist = null;
                    oRep.error.number = _RIGHT_REPORT_SETUP_EDIT_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Fills oRep.data by ref from the loaded report.
                oStmt.ReportGetData(m_oLoggedUser, report, ref oRep.data);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ReportingReportData error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        #region ReportingReportForUserList
        public ReportingReportForUserListRep ReportingReportForUserList(ReportingReportForUserListReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("ReportingReportForUserList method has been called");

            ReportingReportForUserListRep oRep = new ReportingReportForUserListRep();
            oRep.error = new Erreur();

            try
            {
                // Either the create or the update right is enough; when both are missing, the
                // create right is reported as the error number.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_CREATE_) &&
                    !m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_REPORT_SETUP_UPDATE_))
                {
                    oRep.error.number = _RIGHT_REPORT_SETUP_CREATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWigetProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;
                // Unlike the other report operations, the requested foruser value is passed to the
                // helper's constructor along with the logged user.
                REPORTSTMT oStmt = new REPORTSTMT(
                                m_objNavXmlWidget,
                                strWigetProfile,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                m_oLoggedUser,
                                p_oReq.foruser);
                oStmt.Debug = Debug;

                // Same origin rule as the other report operations: SELFWORKING asks the helper,
                // other profiles get their profile name unless the model hides origins.
                if (strWigetProfile == "SELFWORKING")
                {
                    oRep.originlist = oStmt.OriginList(m_oLoggedUser);
                }
                else
                {
                    XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKREPORT']/model[@m = '" + strWigetProfile + "']");

                    if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                    {
                        oRep.originlist = null;
                    }
                    else
                    {
                        oRep.originlist = new List<string>();
                        oRep.originlist.Add(strWigetProfile);
                    }
                }

                // Only origins and accounts are returned here; no user or bank list is built.
                oRep.accountlist = oStmt.AccountList(m_oLoggedUser);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("ReportingReportForUserList error : HResult = [" + e.HResult.ToString() +
                                      "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return oRep;
            }

            return oRep;
        }
        #endregion
    }

}

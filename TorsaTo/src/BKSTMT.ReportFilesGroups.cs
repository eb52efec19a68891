/*
 * Exposes service operations on the BKSTMT partial class for listing, deleting and downloading
 * generated report jobs, and for listing, reading, creating, updating, deleting and
 * batch-importing statement groups. Every operation follows the same path. It creates a reply
 * holding a fresh Erreur and checks one right on m_oLoggedUser. It then builds a REPORTSTMT or
 * GRPSTMT helper from the "BKREPORT" or "BKGROUP" widget entry of m_dicWidgetInfo for
 * m_strWebWorkgroup, copies Debug onto it and points its DsnFi at the user's active connection
 * before any helper call. Finally it maps the request onto the helper's own parameter types.
 * Exceptions are turned into the reply's error, and the group operations also write to the user's
 * StmtGrpAudit log.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.IO;
using System.Xml.XPath;
using System.Text;
using System.Xml.Serialization;
using DALLEMEX;
using System.ServiceModel;
using System.ServiceModel.Configuration;
using System.ServiceModel.Channels;
using System.ServiceModel.Activation;
using DevTrends.WCFDataAnnotations;

using UMAPILib;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region REPORTS PART
        #region REPORTS MANAGEMENT
        /// <summary>
        /// Get generated reports list
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public RptGenListRep RptGenList(RptGenListReq p_oReq)
        {
            // Returns one page of generated report jobs, plus the total record count and, on
            // request, the list of report origins used by the front-end filters.
            if (Debug)
                Console.WriteLine("RptGenList method has been called");

            // INITIALISATION
            RptGenListRep oRep = new RptGenListRep() { error = new Erreur() };

            // The rights check and every helper call sit inside the try, so any exception,
            // including a missing dictionary key or a database failure, ends as an error in the
            // reply rather than escaping the service call.
            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_DOC_LIST_))
                {
                    // A denied right is reported with the right's own constant as the error
                    // number, whereas exceptions below report their HResult, so the two kinds of
                    // failure can be told apart.
                    oRep.error.number = _RIGHT_REPORT_DOC_LIST_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The profile string chooses both the helper's mode and, further down, the XML
                // model node that is read. Both dictionary indexers throw KeyNotFoundException
                // when the workgroup or the "BKREPORT" widget is not configured, and that
                // exception is caught below.
                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;
                REPORTSTMT oReport = new REPORTSTMT(m_objNavXmlWidget,
                                                    strWidgetMode,
                                                    m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                                    m_oLoggedUser,
                                                    null);
                // Copying Debug keeps the helper's console tracing in step with this service's
                // tracing.
                oReport.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly us
                oReport.DsnFi = m_oLoggedUser.ActiveConnection;


                // The parameters object translates request fields into the helper's column and
                // filter names.
                REPORTSTMT.RptGenListParams rptGenListParams = new REPORTSTMT.RptGenListParams();
                // Front-end column names are mapped case-insensitively to helper names: "rptLabel"
                // compares equal to "RPTLABEL" and becomes "RPTNAME", "RPTORI" becomes "VPNAME"
                // and "RPTENDJOB" becomes "ENDJOB". Any other value, including null
                // (String.Compare returns nonzero for null), is passed through unchanged.
                rptGenListParams.sortedcolumn = String.Compare(p_oReq.sortedColumn, "RPTORI", true) == 0 ? "VPNAME" :
                                                    String.Compare(p_oReq.sortedColumn, "RPTLABEL", true) == 0 ? "RPTNAME" :
                                                    String.Compare(p_oReq.sortedColumn, "RPTENDJOB", true) == 0 ? "ENDJOB" : p_oReq.sortedColumn;
                // Sort order, page size and page number are forwarded as given, with no range
                // checks at this level.
                rptGenListParams.sortorder = p_oReq.sortOrder;
                rptGenListParams.pagesize = p_oReq.pageSize;
                rptGenListParams.currentpage = p_oReq.currentPage;
                // The user code comes from the logged user rather than from the request, so the
                // listing is scoped to the caller's identity on the server.
                rptGenListParams.usercode = m_oLoggedUser.Code;
                // A filter object is always created, so the helper receives a non-null filter even
                // when the request carries none. In that case its fields keep their defaults.
                rptGenListParams.filter = new REPORTSTMT.RptGenListFilter();
                if (p_oReq.filter != null)
                {
                    // When a request filter exists, all six criteria are copied: origin, type,
                    // subtype, label and the two end-of-job bounds.
                    rptGenListParams.filter.rptori = p_oReq.filter.rptori;
                    rptGenListParams.filter.rpttype = p_oReq.filter.rpttype;
                    rptGenListParams.filter.rptsubtype = p_oReq.filter.rptsubtype;
                    rptGenListParams.filter.rptlabel = p_oReq.filter.rptlabel;
                    rptGenListParams.filter.rptendjobbegin = p_oReq.filter.rptendjobbegin;
                    rptGenListParams.filter.rptendjobend = p_oReq.filter.rptendjobend;
                }

                // CALL API
                oRep.rptgenlist = oReport.RptGeneratedList(rptGenListParams, ref oRep.totalRecords);

                // GET WIDGET XML NODE
                XPathNavigator objNavModel = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKREPORT']/model[@m = '" +
                                                                                  strWidgetMode + "']");

                // The origin list is filled only when the request asks for filter lists, and
                // otherwise stays unset.
                if (p_oReq.bGetFiltersList == true)
                {
                    // In SELFWORKING mode origins are always loaded, and the XML display setting
                    // is not consulted.
                    if (strWidgetMode == "SELFWORKING")
                        oRep.originlist = oReport.AdditionalList(m_oLoggedUser, 1000);
                    else if (objNavModel != null)
                    {
                        // XPathNavigator.ToString returns the node's text, so only the exact text
                        // "false" suppresses the origin list. When no model node matches the
                        // profile, objNavModel is null and originlist is left unset.
                        if (objNavModel.SelectSingleNode("display/origin").ToString() == "false")
                            oRep.originlist = null;
                        else
                            oRep.originlist = oReport.AdditionalList(m_oLoggedUser, 1000); //<- MAX value for code field    
                    }

                    //CORRESPONDANT FILTERS ARE MANAGED IN FRONT SIDE.                    
                }

            }
            catch (Exception e)
            {
                // HResult and Message are copied into the reply, so the caller sees the exception
                // text itself.
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("RptGenList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                // The early return and the final return hand back the same reply object, which has
                // error fields set only on failure.
                return oRep;
            }

            return oRep;
        }

        /// <summary>
        /// Delete a report job
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public RptGenDeleteRep RptGenDelete(RptGenDeleteReq p_oReq)
        {
            // Deletes the listed report jobs after checking the report-management right. On
            // success the reply holds only its untouched error object.
            if (Debug)
                Console.WriteLine("RptGenDelete method has been called");

            // INITIALISATION
            RptGenDeleteRep oRep = new RptGenDeleteRep() { error = new Erreur() };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_DOC_MANAGE_))
                {
                    oRep.error.number = _RIGHT_REPORT_DOC_MANAGE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;
                REPORTSTMT oReport = new REPORTSTMT(m_objNavXmlWidget,
                                                    strWidgetMode,
                                                    m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                                    m_oLoggedUser,
                                                    null);
                oReport.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oReport.DsnFi = m_oLoggedUser.ActiveConnection;

                // The whole job list is passed to the helper in one call, and no audit entry is
                // written here, whether the call succeeds or fails.
                oReport.RptGeneratedDelete(p_oReq.listrptjob);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("RptGenDelete error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }
        /// <summary>
        /// Get a report file
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public RptGenGetFileRep RptGenGetFile(RptGenGetFileReq p_oReq)
        {
            // Fetches the file of one generated report job. It requires the management right
            // rather than the listing right used by RptGenList.
            if (Debug)
                Console.WriteLine("RptGenGetFile method has been called");

            // INITIALISATION
            RptGenGetFileRep oRep = new RptGenGetFileRep() { error = new Erreur() };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_REPORT_DOC_MANAGE_))
                {
                    oRep.error.number = _RIGHT_REPORT_DOC_MANAGE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].Profile;
                REPORTSTMT oReport = new REPORTSTMT(m_objNavXmlWidget,
                                                    strWidgetMode,
                                                    m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKREPORT"].InitCatalog,
                                                    m_oLoggedUser,
                                                    null);
                oReport.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oReport.DsnFi = m_oLoggedUser.ActiveConnection;

                // Whatever the helper returns for the job is placed unchanged in rptfile. An
                // exception leaves rptfile unset and fills the error instead.
                oRep.rptfile = oReport.RptGeneratedGetFile(p_oReq.rptjob);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("RptGenGetFile error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }
        #endregion
        #endregion

        #region GROUPS PART
        #region GROUP WIDGET
        /// <summary>
        /// Get group list
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupListRep GroupList(GroupListReq p_oReq)
        {
            // Returns one page of statement groups and the total count for the logged user. It
            // uses the "BKGROUP" widget configuration instead of "BKREPORT".
            if (Debug)
                Console.WriteLine("GroupList method has been called");

            // INITIALISATION
            GroupListRep oRep = new GroupListRep() { error = new Erreur() };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_LIST_))
                {
                    oRep.error.number = _RIGHT_GROUP_LIST_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Indexing throws KeyNotFoundException when the workgroup or the "BKGROUP" entry
                // is missing, and the exception is caught below.
                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // Unlike the report listing, the sort column is forwarded without any name
                // mapping.
                GRPSTMT.GrpListParams stGrpListParams = new GRPSTMT.GrpListParams();
                stGrpListParams.sortedcolumn = p_oReq.sortedColumn;
                stGrpListParams.sortorder = p_oReq.sortOrder;
                stGrpListParams.pagesize = p_oReq.pageSize;
                stGrpListParams.currentpage = p_oReq.currentPage;
                stGrpListParams.usercode = m_oLoggedUser.Code;
                // As with reports, a filter is always created, and the four request criteria are
                // copied only when the request supplies a filter.
                stGrpListParams.filter = new GRPSTMT.GrpListFilter();
                if (p_oReq.filter != null)
                {
                    stGrpListParams.filter.grpname = p_oReq.filter.grpname;
                    stGrpListParams.filter.grpprivate = p_oReq.filter.grpprivate;
                    stGrpListParams.filter.grppublic = p_oReq.filter.grppublic;
                    stGrpListParams.filter.grptype = p_oReq.filter.grptype;
                }

                // totalRecords is passed by reference straight into the reply field, so the helper
                // writes the count directly onto the reply.
                oRep.grouplist = oGroup.GroupList(stGrpListParams, ref oRep.totalRecords);
            }
            catch (Exception e)
            {
                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return oRep;
            }

            return oRep;
        }
        // PARAMETRES DU WIDGET
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public WidgetGroupParamRep WidgetGroupParam()
        {
            // Returns the group widget's display settings for the current profile. It needs no
            // request and is gated by the same right as GroupList.
            if (Debug)
                Console.WriteLine("WidgetGroupParam method has been called");

            // INITIALISATION
            WidgetGroupParamRep oRep = new WidgetGroupParamRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_LIST_))
                {
                    oRep.error.number = _RIGHT_GROUP_LIST_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The profile decides whether the XML widget model is consulted at all.
                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;

                if (strWidgetMode != "SELFWORKING")
                {
                    // The XPath selects the model of the "BKGROUP" widget whose m attribute equals
                    // the profile, for example model[@m = 'ADMIN'] for a profile of ADMIN.
                    XPathNavigator objNavModel = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKGROUP']/model[@m = '" + strWidgetMode + "']");
                    if (objNavModel.SelectSingleNode("display/copyrights").ToString() == "false")
                        oRep.copyrights = false;

                    oRep.widgetprofile = strWidgetMode;
                }

                return oRep;
            }
            catch (Exception e)
            {
                // Unlike GroupList, a failure here is also recorded as an error in the user's
                // statement-group audit log before the reply is filled.
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("WidgetGroupParam error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

                return oRep;
            }
        }
        #endregion

        #region GROUP MANAGEMENT


        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupDataListRep GroupDataList(GroupDataListReq p_oReq)
        {
            // Lists the data items available for one group type, optionally narrowed by group
            // name, with labels in the logged user's language.
            if (Debug)
                Console.WriteLine("GroupDataList method has been called");

            // INITIALISATION
            GroupDataListRep oRep = new GroupDataListRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_DETAILS_))
                {
                    oRep.error.number = _RIGHT_GROUP_DETAILS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // A missing type is turned into an exception, so it reaches the same
                // audit-and-reply path as any other failure.
                if (p_oReq.grptype == null)
                    throw new Exception("GROUP DATA TYPE UNKNOWN.");

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // datafilter is created before the call and passed by reference, so the helper can
                // fill it or replace it on the reply.
                oRep.datafilter = new GRPSTMT.GrpListTypeDataFilter();
                // The type arrives as a string and is parsed here: "2" becomes 2, while a
                // non-numeric value such as "x" throws FormatException, which is caught and
                // reported.
                oRep.grplisttypedata = oGroup.GroupListTypeData(Int32.Parse(p_oReq.grptype), p_oReq.grpname, ref oRep.datafilter, m_oLoggedUser.Lang);

            }
            catch (Exception e)
            {
                // Each failure, including a missing type or a parse error, is written to the audit
                // error log before being returned.
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupDataList error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            return oRep;
        }



        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupCreateRep GroupCreate(GroupCreateReq p_oReq)
        {
            // Creates one group from the request, audits the outcome and returns only an error
            // status.
            if (Debug)
                Console.WriteLine("GroupCreate method has been called");

            // The audit text is built once from the localized "Create" resource with the group
            // name. It is used both for a denied-right entry and for the success entry.
            string strAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtgrp.Create", m_oAuditLang), p_oReq.grpname);

            // INITIALISATION
            GroupCreateRep oRep = new GroupCreateRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_CREATE_))
                {
                    // A denied right is audited as the audit text followed by ": " and the
                    // permission message, for example "<create text> : <permission message>".
                    m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(String.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_GROUP_CREATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // The helper's group object is built from the request. The three numeric fields
                // arrive as strings.
                GRPSTMT.Group grouptocreate = new GRPSTMT.Group();
                grouptocreate.grpname = p_oReq.grpname;
                grouptocreate.grpdesc = p_oReq.grpdesc;
                // Type, subtype and public flag are parsed with Int32.Parse. Any non-numeric value
                // throws before GroupCreate is reached, so nothing is written to the database.
                grouptocreate.grptype = Int32.Parse(p_oReq.grptype);
                grouptocreate.grpsubtype = Int32.Parse(p_oReq.grpsubtype);
                grouptocreate.grppublic = Int32.Parse(p_oReq.grppublic);
                grouptocreate.listgroupdata = new List<GRPSTMT.GroupData>();
                // Each request item is copied as a new GroupData holding only typedata and
                // valdata. A null listgroupdata throws here and is reported as an error.
                for (int i = 0; i < p_oReq.listgroupdata.Count; i++)
                {
                    GRPSTMT.GroupData data = new GRPSTMT.GroupData();
                    data.typedata = p_oReq.listgroupdata[i].typedata;
                    data.valdata = p_oReq.listgroupdata[i].valdata;

                    grouptocreate.listgroupdata.Add(data);
                }

                // The creating user's code is passed alongside the group.
                oGroup.GroupCreate(grouptocreate, m_oLoggedUser.Code);

                // AUDIT
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpInfoLog(strAudit);
            }
            catch (Exception e)
            {
                // The success audit entry is written only after GroupCreate returns normally, so a
                // failing create leaves only this error entry.
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupCreate error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            return oRep;
        }
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupUpdateRep GroupUpdate(GroupUpdateReq p_oReq)
        {
            // Updates an existing group's description, visibility and data items, with the same
            // auditing pattern as GroupCreate.
            if (Debug)
                Console.WriteLine("GroupUpdate method has been called");

            string strAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtgrp.Update", m_oAuditLang), p_oReq.grpname);

            // INITIALISATION
            GroupUpdateRep oRep = new GroupUpdateRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_UPDATE_))
                {
                    m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(String.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_GROUP_UPDATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);

                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly us
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // Only name, description, public flag and data items are set, and type and subtype
                // keep the Group defaults. The name is the only field here that identifies the
                // group to the helper.
                GRPSTMT.Group grouptoupdate = new GRPSTMT.Group();
                grouptoupdate.grpname = p_oReq.grpname;
                grouptoupdate.grpdesc = p_oReq.grpdesc;
                grouptoupdate.grppublic = Int32.Parse(p_oReq.grppublic);
                grouptoupdate.listgroupdata = new List<GRPSTMT.GroupData>();
                for (int i = 0; i < p_oReq.listgroupdata.Count; i++)
                {
                    GRPSTMT.GroupData data = new GRPSTMT.GroupData();
                    data.typedata = p_oReq.listgroupdata[i].typedata;
                    data.valdata = p_oReq.listgroupdata[i].valdata;

                    grouptoupdate.listgroupdata.Add(data);
                }

                // The update runs under the logged user's code, and the success audit follows only
                // if it does not throw.
                oGroup.GroupUpdate(grouptoupdate, m_oLoggedUser.Code);

                // AUDIT
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpInfoLog(strAudit);
            }
            catch (Exception e)
            {
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupUpdate error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            return oRep;
        }

        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupGetDataRep GroupGetData(GroupGetDataReq p_oReq)
        {
            // Reads one group by name and reshapes its data items into the key fields that match
            // the group's subtype.
            if (Debug)
                Console.WriteLine("GroupGetData method has been called");

            // INITIALISATION
            GroupGetDataRep oRep = new GroupGetDataRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_DETAILS_))
                {
                    oRep.error.number = _RIGHT_GROUP_DETAILS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // Only the name is set before the call, and GroupGetData fills the rest through
                // the reference.
                GRPSTMT.Group groupToGet = new GRPSTMT.Group();
                groupToGet.grpname = p_oReq.grpname;

                oGroup.GroupGetData(ref groupToGet, m_oLoggedUser.Code);

                // Subtype and public flag are integers on the group and are returned as their
                // decimal strings, for example 1 becomes "1".
                oRep.grpname = groupToGet.grpname;
                oRep.grpsubtype = groupToGet.grpsubtype.ToString();
                oRep.grpdesc = groupToGet.grpdesc;
                oRep.grppublic = groupToGet.grppublic.ToString();
                oRep.listgroupdata = new List<GRPSTMT.GrpListTypeData>();
                // When the helper returns no data items, the reply still carries an empty list
                // rather than null.
                if (groupToGet.listgroupdata != null)
                {
                    for (int i = 0; i < groupToGet.listgroupdata.Count; i++)
                    {
                        GRPSTMT.GrpListTypeData groupData = new GRPSTMT.GrpListTypeData();
                        // The subtype decides the mapping: a company item gives key and name, a
                        // bank item gives key only, and an account item gives key and BIC taken
                        // from descdata.
                        if (groupToGet.grpsubtype == (int)EnumGroupSubType.BANKSTMT_COMPANY)
                        {
                            groupData.company_key = groupToGet.listgroupdata[i].valdata;
                            groupData.company_name = groupToGet.listgroupdata[i].descdata;
                        }
                        else if (groupToGet.grpsubtype == (int)EnumGroupSubType.BANKSTMT_BANK)
                        {
                            groupData.bank_key = groupToGet.listgroupdata[i].valdata;
                        }
                        else if (groupToGet.grpsubtype == (int)EnumGroupSubType.BANKSTMT_CPTE)
                        {
                            groupData.cpte_key = groupToGet.listgroupdata[i].valdata;
                            groupData.cpte_bic = groupToGet.listgroupdata[i].descdata;
                        }

                        // An item is added for each data entry even when the subtype matches none
                        // of the three cases, and in that case all its key fields are left empty.
                        oRep.listgroupdata.Add(groupData);
                    }
                }
            }
            catch (Exception e)
            {
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupGetData error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");

            }
            return oRep;
        }
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupDeleteRep GroupDelete(GroupDeleteReq p_oReq)
        {
            // Deletes several groups by name in one helper call and writes one audit entry per
            // deleted group.
            if (Debug)
                Console.WriteLine("GroupDelete method has been called");

            // INITIALISATION
            GroupDeleteRep oRep = new GroupDeleteRep()
            {
                error = new Erreur()
            };

            // A null or empty name list returns at once with the fresh error object. No rights
            // check runs and no audit entry is written.
            if ((p_oReq.listgrpname == null) ||
                (p_oReq.listgrpname.Length == 0))
                return oRep;

            // Before deletion the audit text names only the first group. It is used if the right
            // is denied.
            string strAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtgrp.Delete", m_oAuditLang), p_oReq.listgrpname[0]);

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_DELETE_))
                {
                    m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(String.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_GROUP_DELETE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }


                if (p_oReq.listgrpname.Length == 0)
                    throw new Exception("NO GROUP HAS BEEN PASSED.");

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;

                // Each name is wrapped in a Group carrying only its name.
                List<GRPSTMT.Group> grouplisttodelete = new List<GRPSTMT.Group>();
                for (int i = 0; i < p_oReq.listgrpname.Length; i++)
                {
                    GRPSTMT.Group groupToDelete = new GRPSTMT.Group();
                    groupToDelete.grpname = p_oReq.listgrpname[i];

                    grouplisttodelete.Add(groupToDelete);
                }

                // On fait un appel pour y aller de manière atomique
                // NELIMPORTE QUELLE ERREUR EDT LEVEE.
                oGroup.GroupDelete(grouplisttodelete, m_oLoggedUser.Code);


                // AUDIT
                for (int i = 0; i < p_oReq.listgrpname.Length; i++)
                {
                    // AUDIT
                    strAudit = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtgrp.Delete", m_oAuditLang), p_oReq.listgrpname[i]);
                    // One info entry per requested name is written, but only after GroupDelete has
                    // returned without throwing. A failure writes only the single error entry from
                    // the catch.
                    m_oLoggedUser.StmtGrpAudit.AddStmtgrpInfoLog(strAudit);
                }
            }
            catch (Exception e)
            {
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupDelete error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            return oRep;
        }

        /// <summary>
        /// Import a group
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcf.Attributes.SwaggerWcfTag("DTS - BANK STATEMENT", false)]
        public GroupImportBatchRep GroupImportBatch(GroupImportBatchReq p_oReq)
        {
            // Imports groups from a base64, zipped upload, runs the batch import and returns the
            // import report zipped and base64-encoded. It is gated by the group-creation right.
            if (Debug)
                Console.WriteLine("GroupImportBatch method has been called");

            // This audit text takes no format argument, so the same text is logged for every
            // import.
            string strAudit = UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtgrp.Import", m_oAuditLang);

            // INITIALISATION
            GroupImportBatchRep oRep = new GroupImportBatchRep()
            {
                error = new Erreur()
            };

            try
            {
                // CHECK RIGHT MANAGEMENT
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_GROUP_CREATE_))
                {
                    m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(String.Format("{0} : {1}", strAudit, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_GROUP_CREATE_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // An upload whose base64 text is empty is rejected before any file work starts.
                if (p_oReq.file.Length == 0)
                    throw new Exception("NO DATA HAS BEEN PASSED.");

                string strWidgetMode = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].Profile;
                GRPSTMT oGroup =
                    new GRPSTMT(m_objNavXmlWidget,
                                strWidgetMode,
                                m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKGROUP"].InitCatalog,
                                m_oLoggedUser);
                oGroup.Debug = Debug;

               
                // UPDATE DB OBJ BECAUSE DSN execute is not strong directly used.
                oGroup.DsnFi = m_oLoggedUser.ActiveConnection;


                
                string filepath = "";
                // The upper-case GUID ties the unzipped input and the report file name together
                // for this one import.
                string fileguid = System.Guid.NewGuid().ToString().ToUpper();               

                // The report path is in the system temp folder, for example "<temp>" + "<random
                // guid>" + "_" + "<FILEGUID>" + "_rptgrp.json", which makes each call's name
                // unique.
                string reportpath = System.IO.Path.GetTempPath() + System.Guid.NewGuid().ToString() + "_" + fileguid + "_rptgrp.json";

                // The base64 text is decoded first, and invalid base64 throws FormatException.
                // JsonHelpers then writes the bytes out, using fileguid and "grp", and returns the
                // path that the import reads.
                filepath = JsonHelpers.UnzipInFile(Convert.FromBase64String(p_oReq.file), fileguid, "grp", false);
                               
                // The import receives the input path and the report path that it is expected to
                // write.
                oGroup.GroupImportBatch(filepath, reportpath);
                // The report is read back as text, zipped and base64-encoded for the reply.
                // File.ReadAllText throws if the report file was not written, and that exception
                // is caught below.
                oRep.rptfile = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(reportpath)));

                // AUDIT
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpInfoLog(strAudit);
            }
            catch (Exception e)
            {
                // Every failure in the import chain, from decoding to reading the report, is
                // audited and returned as an error with no report file.
                m_oLoggedUser.StmtGrpAudit.AddStmtgrpErrorLog(e.Message);

                oRep.error.number = e.HResult;
                oRep.error.description = e.Message;
                if (Debug)
                    Console.WriteLine("GroupImportBatch error : HResult = [" + e.HResult + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }
            return oRep;
        }

        #endregion
        #endregion

    }
}

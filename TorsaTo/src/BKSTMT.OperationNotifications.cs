/*
 * Serves the bank-statement notification and transaction queries of the BKSTMT service as WCF
 * operations tagged for Swagger, each returning a response object rather than throwing. Every
 * method follows the same path: check one right on m_oLoggedUser, read the BKOPERATION profile and
 * catalog for m_strWebWorkgroup from m_dicWidgetInfo, build a DALLEMEX.OPESTMT for that call, copy
 * the request's paging, sorting and filter fields into a sqlparamsnotif or sqlparamstrn, and call
 * the matching OPESTMT query with totalRecords by reference. The list methods can also return
 * filter lists when bGetFiltersList is set, using the widget XML in m_objNavXmlWidget to decide
 * whether origins are shown. The logged user, widget dictionaries, XML navigator and Debug flag
 * are shared class state set outside these methods.
 */
using DevTrends.WCFDataAnnotations;
using Microsoft.Win32;
using System;
using System.IO;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Xml.XPath;
using SwaggerWcf.Attributes;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        /// <summary>
        /// Returns one page of consolidated notifications. When bGetFiltersList is set it also
        /// returns the origin, entity, bank and group lists a client needs to build its filter
        /// controls. The response is created before the try block, so the permission exit, the
        /// exception exit and the normal exit all return the same object.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationConsolidatedNotificationsListRep OperationConsolidatedNotificationsList(OperationConsolidatedNotificationsListReq p_oReq)
        {
            // Console tracing only; it does not change the result.
            if (Debug)
            {
                Console.WriteLine("OperationConsolidatedNotificationsList method has been called");
            }
            OperationConsolidatedNotificationsListRep resp = new OperationConsolidatedNotificationsListRep();
            // error is allocated up front so the later writes to error.number and
            // error.description cannot hit a null, and a caller always receives an Erreur object,
            // with default values on success.
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                // The right constant is cast to the UMAPI function enum for the check and also
                // reused as the error number, so a client can tell which right was missing. The
                // early return happens before any data access.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_CONSOLIDATED_NOTIFICATIONS_))
                {
                    resp.error.number = _RIGHT_OPERATION_CONSOLIDATED_NOTIFICATIONS_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                // The profile and initial catalog come from the BKOPERATION entry of the current
                // workgroup. A missing workgroup or widget key throws KeyNotFoundException, which
                // the catch turns into an error response.
                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                // A new OPESTMT is built for each request from the widget XML, profile, catalog
                // and user. Debug is copied so the data layer's tracing follows the service's
                // flag.
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                // param.filter is always a new object, so when the request carries no filter the
                // data layer still receives a non-null filter that holds only default values.
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.group = p_oReq.filter.group;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    // Account matching is forced to non-exact whatever the client wants; only
                    // OperationTransactionsList passes the client's choice through.
                    param.filter.bMatchExactAccount = false;
                    // The request's libbank text becomes the description criterion.
                    param.filter.description = p_oReq.filter.libbank;
                    param.filter.type = p_oReq.filter.type;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                param.bGetCount = p_oReq.bGetCount;

                // resp.totalRecords is passed by ref so the query writes the count straight into
                // the response field. bGetCount travels with the parameters set just above.
                resp.operationnotificationlist = oOpeStmt.OperationConsolidatedNotificationsList(m_oLoggedUser, param, ref resp.totalRecords);

                // Selects the BKOPERATION model node whose m attribute equals the profile.
                // SelectSingleNode returns null when no such model exists, and the origin branch
                // below checks for that.
                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");

                // Filter lists are loaded after the main query. If one of them fails, the catch
                // returns a response that still holds the page already fetched, alongside the
                // error.
                if (p_oReq.bGetFiltersList)
                {
                    // The SELFWORKING profile always gets origins without consulting the XML. For
                    // other profiles the model's display/origin node decides: text "false" sets
                    // originlist to null and any other text loads it. If no model node matched,
                    // this method never assigns originlist.
                    if (profil == "SELFWORKING")
                    {
                        resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (nvg != null)
                    {
                        // XPathNavigator.ToString yields the node's string value, so this is an
                        // exact, case-sensitive text comparison: "False" would still load the
                        // list.
                        if (nvg.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            resp.originlist = null;
                        }
                        else
                        {
                            resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    // The numeric argument chooses which list AdditionalList returns. The same
                    // values (1000 origins, 2 entities, 1 banks) are used in every method of this
                    // file that loads filter lists. The group list comes from its own call and is
                    // returned only by this method.
                    resp.entitylist = oOpeStmt.AdditionalList(m_oLoggedUser, 2);
                    resp.banklist = oOpeStmt.AdditionalList(m_oLoggedUser, 1);
                    resp.grouplist = oOpeStmt.GroupList(m_oLoggedUser);
                }
            }
            catch (Exception ex)
            {
                // Any exception raised in the try, whether from a dictionary lookup, the query or
                // XML access, is reported as its HResult and message instead of leaving the
                // service. Fields filled before the failure remain in resp.
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    // The stack trace goes only to the console, and only when Debug is on; the
                    // client receives just the number and message.
                    Console.WriteLine("OperationConsolidatedNotificationsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns one page of consolidated notification history. Unlike the list method it copies
        /// no sort settings and loads no filter lists; its filter carries origin, group, a date
        /// range and the two status flags.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationConsolidatedNotificationsHistoRep OperationConsolidatedNotificationsHisto(OperationConsolidatedNotificationsHistoReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationConsolidatedNotificationsHisto method has been called");
            }
            OperationConsolidatedNotificationsHistoRep resp = new OperationConsolidatedNotificationsHistoRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                // This method is gated by the consolidated history right, not by the notification
                // right that the list method uses.
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_CONSOLIDATED_HISTO_))
                {
                    resp.error.number = _RIGHT_OPERATION_CONSOLIDATED_HISTO_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                // Only paging is copied, so sortedColumn and sortOrder keep whatever values a new
                // sqlparamsnotif starts with.
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.group = p_oReq.filter.group;
                    // The date bounds are passed as received; nothing here checks that from
                    // precedes to.
                    param.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                param.bGetCount = p_oReq.bGetCount;

                // The count is written through the ref argument, as in the list method. The rows
                // land in operationnotificationlist.
                resp.operationnotificationlist = oOpeStmt.OperationConsolidatedNotificationsHisto(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");
            }
            catch (Exception ex)
            {
                // The permission check returns from inside the try, so only real exceptions reach
                // this block. A denied right is reported through the right's number, never through
                // an HResult.
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationConsolidatedNotificationsHisto error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns one page of bank-level notifications. It mirrors the consolidated list except
        /// that its filter copies no group and its filter lists contain no group list. It shares
        /// the notification right with OperationNotificationsList and OperationNotificationsTypes.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationBankNotificationsListRep OperationBankNotificationsList(OperationBankNotificationsListReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationBankNotificationsList method has been called");
            }
            OperationBankNotificationsListRep resp = new OperationBankNotificationsListRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_NOTIFICATIONS_))
                {
                    resp.error.number = _RIGHT_OPERATION_NOTIFICATIONS_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                // Origin, bank, account, currency, description, type and the status flags are
                // copied; a group value is not.
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    // As in the consolidated list, exact account matching is off whatever the
                    // request asks for.
                    param.filter.bMatchExactAccount = false;
                    param.filter.description = p_oReq.filter.libbank;
                    param.filter.type = p_oReq.filter.type;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                param.bGetCount = p_oReq.bGetCount;

                // Same parameter object shape, but routed to the bank notification query of
                // OPESTMT.
                resp.operationnotificationlist = oOpeStmt.OperationBankNotificationsList(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");

                // Only the origin, entity and bank lists are produced here, following the same
                // SELFWORKING and display/origin rules as the consolidated list.
                if (p_oReq.bGetFiltersList)
                {
                    if (profil == "SELFWORKING")
                    {
                        resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (nvg != null)
                    {
                        if (nvg.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            resp.originlist = null;
                        }
                        else
                        {
                            resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    resp.entitylist = oOpeStmt.AdditionalList(m_oLoggedUser, 2);
                    resp.banklist = oOpeStmt.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception ex)
            {
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationBankNotificationsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns bank notification history filtered by origin, bank, account currency, a date
        /// range and the status flags. It uses paging without sorting and loads no filter lists.
        /// The history right it checks is the same one OperationNotificationsHisto checks.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationBankNotificationsHistoRep OperationBankNotificationsHisto(OperationBankNotificationsHistoReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationBankNotificationsHisto method has been called");
            }
            OperationBankNotificationsHistoRep resp = new OperationBankNotificationsHistoRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_HISTO_))
                {
                    resp.error.number = _RIGHT_OPERATION_HISTO_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                // As with the other history queries, only page size and page number come from the
                // request.
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.bank = p_oReq.filter.bank;
                    // The account currency is copied without an account number, so the history can
                    // be narrowed by currency across accounts.
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    param.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                param.bGetCount = p_oReq.bGetCount;

                // The rows and the count both come back from the bank history query; the count
                // arrives through the ref argument.
                resp.operationnotificationlist = oOpeStmt.OperationBankNotificationsHisto(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");
            }
            catch (Exception ex)
            {
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationBankNotificationsHisto error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns one page of account-level notifications, which has the widest notification
        /// filter in this file. It adds entity and two typed date criteria, and it takes its
        /// description from libaccount. Filter lists match those of the bank list.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationNotificationsListRep OperationNotificationsList(OperationNotificationsListReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationNotificationsList method has been called");
            }
            OperationNotificationsListRep resp = new OperationNotificationsListRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_NOTIFICATIONS_))
                {
                    resp.error.number = _RIGHT_OPERATION_NOTIFICATIONS_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    // Entity is copied only here among the notification queries; the other
                    // notification methods leave it at its default.
                    param.filter.entity = p_oReq.filter.entity;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.group = p_oReq.filter.group;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    param.filter.bMatchExactAccount = false;
                    // The description criterion comes from libaccount here, whereas the
                    // consolidated and bank lists use libbank.
                    param.filter.description = p_oReq.filter.libaccount;
                    param.filter.type = p_oReq.filter.type;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                    // Each date criterion is a type/value pair copied unchanged; how the type
                    // qualifies the date is left to OPESTMT.
                    param.filter.searchdate1type = p_oReq.filter.searchdate1type;
                    param.filter.searchdate1 = p_oReq.filter.searchdate1;
                    param.filter.searchdate2type = p_oReq.filter.searchdate2type;
                    param.filter.searchdate2 = p_oReq.filter.searchdate2;
                }

                param.bGetCount = p_oReq.bGetCount;

                // Rows go to operationnotificationlist and the count through the ref argument, as
                // in the other notification lists.
                resp.operationnotificationlist = oOpeStmt.OperationNotificationsList(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");

                // The origin, entity and bank lists are loaded the same way as in
                // OperationBankNotificationsList.
                if (p_oReq.bGetFiltersList)
                {
                    if (profil == "SELFWORKING")
                    {
                        resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (nvg != null)
                    {
                        if (nvg.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            resp.originlist = null;
                        }
                        else
                        {
                            resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    resp.entitylist = oOpeStmt.AdditionalList(m_oLoggedUser, 2);
                    resp.banklist = oOpeStmt.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception ex)
            {
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationNotificationsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns notification types for an account, filtered by origin, account, currency, type,
        /// status flags and a single creation date. It uses paging without sorting and loads no
        /// filter lists.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationNotificationsTypesRep OperationNotificationsTypes(OperationNotificationsTypesReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationNotificationsTypes method has been called");
            }
            OperationNotificationsTypesRep resp = new OperationNotificationsTypesRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_NOTIFICATIONS_))
                {
                    resp.error.number = _RIGHT_OPERATION_NOTIFICATIONS_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    // Both bounds of the date range take the same creationdate value, so the query
                    // receives a range whose start and end are equal.
                    param.filter.searchdatefrom = p_oReq.filter.creationdate;
                    param.filter.searchdateto = p_oReq.filter.creationdate;
                    param.filter.type = p_oReq.filter.type;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                // bGetCount is still passed, so a client can request a total for the type list as
                // it does for the other lists.
                param.bGetCount = p_oReq.bGetCount;

                // The types come back in operationnotificationlist, the same response field name
                // the list methods use.
                resp.operationnotificationlist = oOpeStmt.OperationNotificationsTypes(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profil + "']");
            }
            catch (Exception ex)
            {
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationNotificationsTypes error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns account notification history filtered by origin, account, currency, a date range
        /// and status flags. It uses paging only and is gated by the same history right as
        /// OperationBankNotificationsHisto.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationNotificationsHistoRep OperationNotificationsHisto(OperationNotificationsHistoReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationNotificationsHisto method has been called");
            }
            OperationNotificationsHistoRep resp = new OperationNotificationsHistoRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamsnotif param = null;
            XPathNavigator nvg;
            string profil;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_HISTO_))
                {
                    resp.error.number = _RIGHT_OPERATION_HISTO_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, profil, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamsnotif();
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                param.filter = new DALLEMEX.OPESTMT.sqlfilternotif();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    // The date range is copied directly, with no adjustment of the bounds.
                    param.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    param.filter.searchdateto = p_oReq.filter.searchdateto;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                }

                param.bGetCount = p_oReq.bGetCount;

                // The count arrives through the ref argument; the rows fill
                // operationnotificationlist.
                resp.operationnotificationlist = oOpeStmt.OperationNotificationsHisto(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + profil + "']");
            }
            catch (Exception ex)
            {
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationNotificationsHisto error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

        /// <summary>
        /// Returns one page of transactions using the transaction parameter and filter types. When
        /// bGetFiltersList is set it also returns origin, entity, bank and currency lists, and the
        /// text of two JSON description files read from the install directory.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationTransactionsListRep OperationTransactionsList(OperationTransactionsListReq p_oReq)
        {
            if (Debug)
            {
                Console.WriteLine("OperationTransactionsList method has been called");
            }
            OperationTransactionsListRep resp = new OperationTransactionsListRep();
            resp.error = new Erreur();
            DALLEMEX.OPESTMT oOpeStmt = null;
            DALLEMEX.OPESTMT.sqlparamstrn param = null;
            XPathNavigator nvg;

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UMAPILib.UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_TRANSACTIONS_))
                {
                    resp.error.number = _RIGHT_OPERATION_TRANSACTIONS_;
                    resp.error.description = _PERMISSION_ERROR_MSG_;
                    return resp;
                }

                // profil is kept for the XPath lookup and the SELFWORKING test; the constructor
                // below reads the same Profile entry again, so both hold the same value.
                string profil = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                oOpeStmt = new DALLEMEX.OPESTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                oOpeStmt.Debug = Debug;

                param = new DALLEMEX.OPESTMT.sqlparamstrn();
                param.sortedColumn = p_oReq.sortedColumn;
                param.sortOrder = p_oReq.sortOrder;
                param.pageSize = p_oReq.pageSize;
                param.currentPage = p_oReq.currentPage;
                // As with the notification queries, a new filter object ensures the data layer
                // never receives a null filter.
                param.filter = new DALLEMEX.OPESTMT.sqlfiltertrn();
                if (p_oReq.filter != null)
                {
                    param.filter.origin = p_oReq.filter.origin;
                    param.filter.entity = p_oReq.filter.entity;
                    param.filter.bank = p_oReq.filter.bank;
                    param.filter.creditindicator = p_oReq.filter.creditindicator;
                    param.filter.status = p_oReq.filter.status;
                    param.filter.withpendingstatus = p_oReq.filter.withpendingstatus;
                    param.filter.withinfostatus = p_oReq.filter.withinfostatus;
                    param.filter.type = p_oReq.filter.type;
                    param.filter.account = p_oReq.filter.account;
                    param.filter.accountcurr = p_oReq.filter.accountcurr;
                    // This is the only method in this file that passes the client's exact-account
                    // flag through rather than forcing it to false.
                    param.filter.bMatchExactAccount = p_oReq.filter.bMatchExactAccount;
                    param.filter.libbank = p_oReq.filter.libbank;
                    // Booking and creation dates each form an independent from/to range.
                    param.filter.searchbookingdatefrom = p_oReq.filter.searchbookingdatefrom;
                    param.filter.searchbookingdateto = p_oReq.filter.searchbookingdateto;
                    param.filter.searchcreationdatefrom = p_oReq.filter.searchcreationdatefrom;
                    param.filter.searchcreationdateto = p_oReq.filter.searchcreationdateto;
                    // Amount criteria come as two type/value pairs for each of searchamount,
                    // searchtrnamount, searchinstramount and searchcontramount; the last three
                    // also carry a currency, copied further down.
                    param.filter.searchamount1type = p_oReq.filter.searchamount1type;
                    param.filter.searchamount1 = p_oReq.filter.searchamount1;
                    param.filter.searchamount2type = p_oReq.filter.searchamount2type;
                    param.filter.searchamount2 = p_oReq.filter.searchamount2;
                    param.filter.searchdescription = p_oReq.filter.searchdescription;
                    param.filter.searchreference = p_oReq.filter.searchreference;
                    param.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    param.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    param.filter.searchendid = p_oReq.filter.searchendid;
                    param.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    param.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    param.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    param.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    param.filter.searchdebname = p_oReq.filter.searchdebname;
                    param.filter.searchcredname = p_oReq.filter.searchcredname;
                    param.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    param.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    param.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    param.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    param.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    param.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    param.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    param.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    param.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    param.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    param.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    param.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    param.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    param.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    param.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }

                param.bGetCount = p_oReq.bGetCount;

                // Results go to accounttransactionlist rather than operationnotificationlist, and
                // the count is filled through the ref argument.
                resp.accounttransactionlist = oOpeStmt.OperationTransactionList(m_oLoggedUser, param, ref resp.totalRecords);

                nvg = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + profil + "']");

                if (p_oReq.bGetFiltersList)
                {
                    if (profil == "SELFWORKING")
                    {
                        resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (nvg != null)
                    {
                        if (nvg.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            resp.originlist = null;
                        }
                        else
                        {
                            resp.originlist = oOpeStmt.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    // The same entity and bank list arguments are used as in the notification list
                    // methods.
                    resp.entitylist = oOpeStmt.AdditionalList(m_oLoggedUser, 2);
                    resp.banklist = oOpeStmt.AdditionalList(m_oLoggedUser, 1);

                    // The currency list is built only when filter lists are requested, using a
                    // fresh Currency object each time.
                    DTSCOMMONPAY.SERVEROBRLib.Currency oCurrency = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                    int lngCode;
                    // Maps the user's Lang code to the number GetCcyList expects: "0C" gives 1036,
                    // "0A" gives 1034, and any other value, including null, falls to 1033 through
                    // default.
                    switch (m_oLoggedUser.Lang)
                    {
                        case "0C": lngCode = 1036; break;
                        case "0A": lngCode = 1034; break;
                        default: lngCode = 1033; break;
                    }
                    resp.currencylist = oCurrency.GetCcyList(lngCode);

                    // load json : types and retcodes
                    String xrtInstallPath = "";
                    // The directory holding the JSON files comes from the INSTALLPATH value of
                    // this key under HKEY_LOCAL_MACHINE.
                    RegistryKey objRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                    if (objRegKey != null)
                    {
                        xrtInstallPath = objRegKey.GetValue("INSTALLPATH").ToString();
                        // The key is closed as soon as the value has been read, which releases its
                        // handle.
                        objRegKey.Close();
                    }
                    // Compares the last character with a backslash and appends one when it is
                    // missing. For example, "D:\Apps" becomes "D:\Apps\", while "D:\Apps\" is left
                    // unchanged.
                    if (String.Compare(xrtInstallPath.Substring(xrtInstallPath.Length - 1, 1), @"\") != 0)
                    {
                        xrtInstallPath = xrtInstallPath + @"\";
                    }
                    // Both files are returned as raw text in types and retcodes without being
                    // parsed here. A read failure, such as a missing file, goes to the catch
                    // block, and the response still carries the lists loaded before it.
                    resp.types = File.ReadAllText(xrtInstallPath + @"\dts_cibdesc.json");
                    resp.retcodes = File.ReadAllText(xrtInstallPath + @"\dts_retcodedesc.json");
                }
            }
            catch (Exception ex)
            {
                // Same mapping as the other methods: the HResult and message of whichever step
                // failed, with any already-filled lists left in place.
                resp.error.number = ex.HResult;
                resp.error.description = ex.Message;
                if (Debug)
                {
                    Console.WriteLine("OperationTransactionsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                }
                return resp;
            }

            return resp;
        }

    }
}

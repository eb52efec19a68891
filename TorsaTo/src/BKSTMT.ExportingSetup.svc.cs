/*
 * Exposes the create, read, update, list and delete operations of a service for bank statement
 * export setups, each turning a request object into a response object that always carries an
 * `Erreur`. Every method looks up the BKEXPORT widget profile for the current web workgroup and
 * builds an `EXPORTSTMT` from the shared widget XML navigator, that profile, its init catalog and
 * the logged user. The methods then check the user's rights and delegate the reads and writes to
 * that object. Failures come back as an error number and description in the response instead of as
 * exceptions. Create, update and delete also write info or error entries to the user's
 * statement-export audit log. Update and delete additionally enforce the four-eyes and activation
 * policies read from `PasswordPolicyWeb`.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;
using System.Xml.XPath;
using UMAPILib;
using DevTrends.WCFDataAnnotations;

using systemMC = System.ComponentModel.DataAnnotations;
using SwaggerWcf.Attributes;
using DALLEMEX;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region DTSBKSTMT

        /// <summary>
        /// Returns the export setups visible to the user for the requested account, plus the widget
        /// profile. When `getlist` is "1" it also returns the user, origin, account and bank lookup
        /// lists, so a single call can feed the list screen and its filters. The access right is
        /// checked before any widget or data lookup happens.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportListRep ExportingExportList(ExportingExportListReq p_oReq)
        {

            if (Debug) Console.WriteLine("ExportingExportList method has been called");
            //Res serveur
            ExportingExportListRep oReturn = new ExportingExportListRep();
            // The error object is created before any check, so a client always receives a non-null
            // error and only its number and description change when a check fails or an exception
            // is caught.
            oReturn.error = new Erreur();
            // Starting with an empty list means a refused or failed call still returns an empty
            // exports collection rather than null.
            oReturn.exports = new List<EXPORTSTMT.Export>();

            try
            {
                //Check d'accès 
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_ACCESS_))
                {
                    // The error number reuses the numeric code of the missing right, so a client
                    // can tell which permission was refused.
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_ACCESS_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }


                // Looking up a workgroup or a BKEXPORT entry that is absent from the dictionaries
                // throws, and that exception ends in the catch block below as an HResult error.
                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                // The last constructor argument is the target user; list and read calls pass null
                // because they are not acting on behalf of another user.
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, null);
                oExportStmt.Debug = Debug;
                // The account number from the request is passed straight through as the filter for
                // the list.
                oReturn.exports = oExportStmt.ExportList(m_oLoggedUser, p_oReq.accountnumber);
                oReturn.widgetprofile = widProfile;
                // Any value other than exactly "1" skips the lookup lists, which then stay at
                // their response defaults.
                if (p_oReq.getlist == "1")
                {
                    oReturn.userlist = oExportStmt.UserList(m_oLoggedUser);

                    // Only the SELFWORKING profile asks the export object for a full origin list.
                    // Any other profile yields either no origins or just the profile name itself,
                    // depending on the widget XML.
                    if (widProfile == "SELFWORKING")
                    {
                        oReturn.originlist = oExportStmt.OriginList(m_oLoggedUser);
                    }
                    else
                    {
                        // Finds the model element whose m attribute equals the profile name under
                        // the BKEXPORT widget. When no such model exists the navigator is null and
                        // both display checks below are skipped.
                        XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKEXPORT']/model[@m = '" + widProfile + "']");
                        if (modelNavigator != null && modelNavigator.SelectSingleNode("display/copyrights").ToString() == "false")
                        {
                            oReturn.copyrights = false;
                        }
                        // A display/origin flag of "false" hides origin selection entirely by
                        // returning null rather than an empty list.
                        if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oReturn.originlist = null;
                        }
                        else
                        {
                            // Otherwise the profile name is offered as the only origin, for
                            // example a profile "XYZ" gives an origin list of ["XYZ"].
                            oReturn.originlist = new List<string>();
                            oReturn.originlist.Add(widProfile);
                        }
                    }
                    // Account and bank lists are fetched for every profile whenever the lookup
                    // lists are requested.
                    oReturn.accountlist = oExportStmt.AccountList(m_oLoggedUser);
                    oReturn.banklist = oExportStmt.BankList(m_oLoggedUser);
                }
            }
            catch (Exception ex)
            {
                // Any exception is turned into a normal response carrying the exception's HResult
                // and message, so the service never faults to the client from here.
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;

                if (Debug) Console.WriteLine("ExportingExportList error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        /// <summary>
        /// Loads one export setup by element id together with the origin, account and bank lookup
        /// lists needed to edit it. The response fields are filled by the export object through
        /// `ExportGetData`. A user without the edit right gets an error response with the lookup
        /// lists cleared.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportDataRep ExportingExportData(ExportingExportDataReq p_oReq)
        {
            if (Debug) Console.WriteLine("ExportingExportData method has been called");
            //Res serveur
            ExportingExportDataRep oReturn = new ExportingExportDataRep();
            // The data object and its three lists are pre-created so that a response returned
            // early or after an exception still has non-null accounts, banks and fields
            // collections.
            oReturn.error = new Erreur();
            oReturn.data = new EXPORTSTMT.ExportData();
            oReturn.data.accounts = new List<string>();
            oReturn.data.banks = new List<string>();
            oReturn.data.fields = new List<string>();

            try
            {
                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, null);
                oExportStmt.Debug = Debug;

                // Origin handling is the same as in the list call: SELFWORKING asks the export
                // object, and other profiles depend on the model's display/origin flag.
                if (widProfile == "SELFWORKING")
                {
                    oReturn.originlist = oExportStmt.OriginList(m_oLoggedUser);
                }
                else
                {
                    XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKEXPORT']/model[@m = '" + widProfile + "']");
                    if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                    {
                        oReturn.originlist = null;
                    }
                    else
                    {
                        oReturn.originlist = new List<string>();
                        oReturn.originlist.Add(widProfile);
                    }
                }
                // These lists are built before the edit right is checked; the permission branch
                // below nulls them again so they never reach an unauthorised caller.
                oReturn.accountlist = oExportStmt.AccountList(m_oLoggedUser);
                oReturn.banklist = oExportStmt.BankList(m_oLoggedUser);

                //Get Export record
                EXPORTSTMT.Export oExportRep = new EXPORTSTMT.Export();
                // The element id arrives as a string; a missing or non-numeric value throws during
                // parsing and is reported through the catch block.
                oExportStmt.GetExportFromElmntid(m_oLoggedUser, long.Parse(p_oReq.elmntid), ref oExportRep);

                // The right is tested only after the record has been read, so a bad id yields a
                // parse or lookup error even for a user who lacks the edit right.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_EDIT_))
                {
                    oReturn.originlist = null;
                    oReturn.accountlist = null;
                    oReturn.banklist = null;
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_EDIT_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    // On the allowed path execution continues to `ExportGetData`, which fills the
                    // pre-created data object through its ref parameter.
                    return oReturn;
                }

                //form the request
                oExportStmt.ExportGetData(m_oLoggedUser, oExportRep, ref oReturn.data);

            }
            catch (Exception ex)
            {
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;

                if (Debug) Console.WriteLine("ExportingExportData error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        /// <summary>
        /// Returns the origin and account lists to use when creating or updating an export on
        /// behalf of the user named in `foruser`. No bank list is returned here.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportForUserListRep ExportingExportForUserList(ExportingExportForUserListReq p_oReq)
        {
            if (Debug) Console.WriteLine("ExportingExportForUserList method has been called");
            //Res serveur
            ExportingExportForUserListRep oReturn = new ExportingExportForUserListRep();
            oReturn.error = new Erreur();

            try
            {
                // Either the create right or the update right is enough; the call is refused only
                // when the user has neither.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_CREATE_)
                    && !m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_UPDATE_))
                {
                    // When both rights are missing, the error number reports the create right's
                    // code.
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_CREATE_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                // The target user from the request is passed to the export object, so the account
                // list it returns is built for that user.
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, p_oReq.foruser);
                oExportStmt.Debug = Debug;

                if (widProfile == "SELFWORKING")
                {
                    oReturn.originlist = oExportStmt.OriginList(m_oLoggedUser);
                }
                else
                {
                    XPathNavigator modelNavigator = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKEXPORT']/model[@m = '" + widProfile + "']");
                    if (modelNavigator != null && modelNavigator.SelectSingleNode("display/origin").ToString() == "false")
                    {
                        oReturn.originlist = null;
                    }
                    else
                    {
                        oReturn.originlist = new List<string>();
                        oReturn.originlist.Add(widProfile);
                    }
                }
                oReturn.accountlist = oExportStmt.AccountList(m_oLoggedUser);
            }
            catch (Exception ex)
            {
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;

                if (Debug) Console.WriteLine("ExportingExportForUserList error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        /// <summary>
        /// Validates a new export setup request field by field and stores it through
        /// `ExportCreate`, returning the new element id. Validation failures return error 1 for
        /// subtype, 2 for the import perimeter and 3 for the execution and generation schedule.
        /// Each refusal and each exception is written to the audit error log, while success goes to
        /// the info log.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportCreateRep ExportingExportCreate(ExportingExportCreateReq p_oReq)
        {
            if (Debug) Console.WriteLine("ExportingExportCreate method has been called");

            // The audit text is formatted from a localized resource with the requested name and
            // origin, and every later audit entry in this method is prefixed with it.
            string auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Create", m_oAuditLang), p_oReq.name, p_oReq.origin);
            //Res serveur
            ExportingExportCreateRep oReturn = new ExportingExportCreateRep();
            oReturn.error = new Erreur();

            try
            {
                // A refused create is audited before returning, unlike the read calls, which
                // return without logging.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_CREATE_))
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _PERMISSION_ERROR_MSG_));
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_CREATE_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, p_oReq.foruser);
                oExportStmt.Debug = Debug;

                //Export
                EXPORTSTMT.Export oExportInfo = new EXPORTSTMT.Export();
                // The header fields are copied as-is; only type and subtype are checked below.
                oExportInfo.origin = p_oReq.origin;
                oExportInfo.foruser = p_oReq.foruser;
                oExportInfo.language = p_oReq.language;
                oExportInfo.type = p_oReq.type;
                oExportInfo.subtype = p_oReq.subtype;
                oExportInfo.name = p_oReq.name;
                oExportInfo.title = p_oReq.title;
                oExportInfo.format = p_oReq.format;

                bool error = false;
                // Only types "101" and "102" have their subtype checked: "101" accepts "1" to "3"
                // and "102" accepts "4" to "6". Any other type passes with any subtype, for
                // example type "102" with subtype "2" fails while type "103" with subtype "2"
                // passes.
                switch (oExportInfo.type)
                {
                    case "101":
                        if (oExportInfo.subtype != "1" && oExportInfo.subtype != "2" && oExportInfo.subtype != "3")
                        {
                            error = true;
                        }
                        break;
                    case "102":
                        if (oExportInfo.subtype != "4" && oExportInfo.subtype != "5" && oExportInfo.subtype != "6")
                        {
                            error = true;
                        }
                        break;
                }

                // Returns error number 1; the same flag is reused afterwards, and since this
                // branch returns whenever it is set, it is false on entry to the next block.
                if (error)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, "Bad subtype"));
                    oReturn.error.number = 1;
                    oReturn.error.description = "Bad subtype";
                    return oReturn;
                }

                //ExportFilter
                EXPORTSTMT.ExportData oData = new EXPORTSTMT.ExportData();
                //Import
                if (p_oReq.imppertyp != null)
                {
                    // Each import perimeter type requires its own value fields: "0" needs
                    // `curimpperval`, "1" needs both `fiximp` dates, "2" needs `curopedateperval`
                    // and "3" needs both `fixopedate` dates.
                    oData.imppertyp = p_oReq.imppertyp;
                    // A value outside "0" to "3" matches no case, so it is accepted with no
                    // perimeter values copied.
                    switch (oData.imppertyp)
                    {
                        case "0":
                            if (p_oReq.curimpperval == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.curimpperval = p_oReq.curimpperval;
                            }
                            break;
                        case "1":
                            if (p_oReq.fiximpdatefrom == null || p_oReq.fiximpdateto == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.fiximpdatefrom = p_oReq.fiximpdatefrom;
                                oData.fiximpdateto = p_oReq.fiximpdateto;
                            }
                            break;
                        case "2":
                            if (p_oReq.curopedateperval == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.curopedateperval = p_oReq.curopedateperval;
                            }
                            break;
                        case "3":
                            if (p_oReq.fixopedatedatefrom == null || p_oReq.fixopedatedateto == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.fixopedatedatefrom = p_oReq.fixopedatedatefrom;
                                oData.fixopedatedateto = p_oReq.fixopedatedateto;
                            }
                            break;
                    }
                }
                else
                {
                    // Unlike update, create rejects a request with no import perimeter type at
                    // all.
                    error = true;
                }

                // Returns error number 2 for any missing perimeter value.
                if (error)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, "Bad perimeter period value"));
                    oReturn.error.number = 2;
                    oReturn.error.description = "Bad perimeter period value";
                    return oReturn;
                }

                oData.onlynotexported = p_oReq.onlynotexported;

                // The scope depends on the requested type: "102" uses banks and every other type
                // uses accounts, so the unused list is left unset.
                if (p_oReq.type == "102")
                {
                    oData.allbanks = p_oReq.allbanks;
                    if (oData.allbanks == "0")
                    {
                        // Explicit bank codes are copied only when `allbanks` is "0". Copying a
                        // null array throws and ends in the catch block.
                        oData.banks = new List<String>(p_oReq.banks);
                    }
                }
                else
                {
                    oData.allaccounts = p_oReq.allaccounts;
                    if (oData.allaccounts == "0")
                    {
                        oData.accounts = new List<String>(p_oReq.accounts);
                    }
                }

                // The field list is always copied, so a request without fields fails through the
                // catch rather than through the validation error path.
                oData.fields = new List<String>(p_oReq.fields);

                oData.execdatefrom = p_oReq.execdatefrom;

                oData.execdateto = p_oReq.execdateto;
                // The execution end mode "1" needs an end date and "2" needs a count; any other
                // value needs neither.
                if (oData.execdateto == "1")
                {
                    if (p_oReq.execdatetodate == null)
                    {
                        error = true;
                    }
                    else
                    {
                        oData.execdatetodate = p_oReq.execdatetodate;
                    }
                }
                else if (oData.execdateto == "2")
                {
                    if (p_oReq.execdatetonb == null)
                    {
                        error = true;
                    }
                    else
                    {
                        oData.execdatetonb = p_oReq.execdatetonb;
                    }
                }

                // Execution time and period type are copied without validation.
                oData.exectime = p_oReq.exectime;
                oData.periodtype = p_oReq.periodtype;

                // Period type "1" is daily. A `periodday` of "0" additionally needs `perioddaynb`,
                // and any other `periodday` value needs nothing more.
                if (oData.periodtype == "1")
                {
                    oData.periodday = p_oReq.periodday;
                    if (oData.periodday == "0")
                    {
                        if (p_oReq.perioddaynb == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.perioddaynb = p_oReq.perioddaynb;
                        }
                    }
                }
                else if (oData.periodtype == "2")
                {
                    // Weekly periods need `periodweeknb`, while the seven day flags are copied as
                    // given without checks.
                    if (p_oReq.periodweeknb == null)
                    {
                        error = true;
                    }
                    else
                    {
                        oData.periodweeknb = p_oReq.periodweeknb;
                        oData.periodweekmonday = p_oReq.periodweekmonday;
                        oData.periodweektuesday = p_oReq.periodweektuesday;
                        oData.periodweekwednesday = p_oReq.periodweekwednesday;
                        oData.periodweekthursday = p_oReq.periodweekthursday;
                        oData.periodweekfriday = p_oReq.periodweekfriday;
                        oData.periodweeksaturday = p_oReq.periodweeksaturday;
                        oData.periodweeksunday = p_oReq.periodweeksunday;
                    }
                }
                else
                {
                    // Any period type other than "1" or "2", including null, is handled as monthly
                    // and requires `periodmonth`.
                    if (p_oReq.periodmonth == null)
                    {
                        error = true;
                    }
                    else
                    {
                        oData.periodmonth = p_oReq.periodmonth;
                        // Month mode "0" needs a day and a count, and any other month mode needs
                        // the rank position, rank day and rank count. For example, `periodmonth`
                        // "1" with a null `periodmonthrankday` sets the error.
                        if (oData.periodmonth == "0")
                        {
                            if (p_oReq.periodmonthnumday == null || p_oReq.periodmonthnumnb == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.periodmonthnumday = p_oReq.periodmonthnumday;
                                oData.periodmonthnumnb = p_oReq.periodmonthnumnb;
                            }
                        }
                        else if (p_oReq.periodmonthrankpos == null || p_oReq.periodmonthrankday == null || p_oReq.periodmonthranknb == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.periodmonthrankpos = p_oReq.periodmonthrankpos;
                            oData.periodmonthrankday = p_oReq.periodmonthrankday;
                            oData.periodmonthranknb = p_oReq.periodmonthranknb;
                        }
                    }
                }

                // This single check covers both the execution end-date checks and the period
                // checks, so a missing `execdatetodate` is also reported as error 3.
                if (error)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, "Bad generation period value"));
                    oReturn.error.number = 3;
                    oReturn.error.description = "Bad generation period value";
                    return oReturn;
                }


                // The export info is passed by ref, and the element id returned below is read from
                // it after the store.
                oExportStmt.ExportCreate(m_oLoggedUser, ref oExportInfo, oData);
                //launch waiting task if exist
                if (ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup))
                {
                    // When a handle is registered for the user's workgroup, signalling it releases
                    // whatever is waiting on it, so the new export is picked up without waiting
                    // for another wake-up.
                    ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set();
                }

                oReturn.elmntid = oExportInfo.elmntid;
                // The info entry is written only after the store and the signal have completed
                // without throwing.
                m_oLoggedUser.StmtExpAudit.AddStmtexpInfoLog(auditmsg);
            }
            catch (Exception ex)
            {
                // Exceptions are audited with the same prefix before being returned as HResult
                // errors.
                m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, ex.Message));
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;


                if (Debug) Console.WriteLine("ExportingExportCreate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        /// <summary>
        /// Changes an existing export setup identified by `elmntid` after the update-right,
        /// four-eyes and activation checks pass. Only the name, title, format, language, target
        /// user and the filter and schedule data can change. The stored record's type decides
        /// whether the bank or the account scope applies. Schedule fields left null in the request
        /// are simply not set, while present ones are validated as in create.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportUpdateRep ExportingExportUpdate(ExportingExportUpdateReq p_oReq)
        {
            if (Debug) Console.WriteLine("ExportingExportUpdate method has been called");

            //Res serveur
            ExportingExportUpdateRep oReturn = new ExportingExportUpdateRep();
            oReturn.error = new Erreur();

            // This first audit text holds only the id, so failures that happen before the record
            // is read (profile lookup, id parsing, record read) are logged against the id.
            string auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Update.Id", m_oAuditLang), p_oReq.elmntid);
            try
            {
                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, p_oReq.foruser);
                oExportStmt.Debug = Debug;

                //Get Info Export
                EXPORTSTMT.Export oExportInfo = new EXPORTSTMT.Export();
                // The stored record supplies the name, origin, last acting user, active flag and
                // type used by the checks below.
                oExportStmt.GetExportFromElmntid(m_oLoggedUser, long.Parse(p_oReq.elmntid), ref oExportInfo);
                // Once the record is known, the audit prefix is rebuilt with the stored name and
                // origin for all later entries.
                auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Update", m_oAuditLang), oExportInfo.name, oExportInfo.origin);

                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_UPDATE_))
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _PERMISSION_ERROR_MSG_));
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_UPDATE_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                // The policy object is built from the logged user, and its two flags decide
                // whether the four-eyes and activation rules apply.
                PasswordPolicyWeb oPwdPolicies = new PasswordPolicyWeb(m_oLoggedUser);
                // With four-eyes enabled, the user who performed the last action on an export may
                // not be the one who updates it next.
                if (oPwdPolicies.FourEyesBankexport && oExportInfo.lastactionuser == m_strWebUser)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _4EYES_ERROR_MSG_));
                    oReturn.error.number = _4EYES_ERROR_;
                    oReturn.error.description = _4EYES_ERROR_MSG_;
                    return oReturn;
                }

                // With the activation policy enabled, an export that is currently active cannot be
                // updated.
                if (oPwdPolicies.ActivateBankexport && oExportInfo.active)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _ACTIVATED_ERROR_MSG_));
                    oReturn.error.number = _ACTIVATED_ERROR_;
                    oReturn.error.description = _ACTIVATED_ERROR_MSG_;
                    return oReturn;
                }

                //Export
                EXPORTSTMT.Export oExportNewValues = new EXPORTSTMT.Export();
                // Origin, type and subtype are not taken from the request, so they cannot be
                // changed through an update.
                oExportNewValues.foruser = p_oReq.foruser;
                oExportNewValues.language = p_oReq.language;
                oExportNewValues.name = p_oReq.name;
                oExportNewValues.title = p_oReq.title;
                oExportNewValues.format = p_oReq.format;

                //ExportFilter
                EXPORTSTMT.ExportData oData = new EXPORTSTMT.ExportData();
                bool error = false;

                // There is no null check here, so an absent perimeter type matches no case and
                // passes without error.
                oData.imppertyp = p_oReq.imppertyp;

                switch (oData.imppertyp)
                {
                    case "0":
                        if (p_oReq.curimpperval == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.curimpperval = p_oReq.curimpperval;
                        }
                        break;
                    case "1":
                        if (p_oReq.fiximpdatefrom == null || p_oReq.fiximpdateto == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.fiximpdatefrom = p_oReq.fiximpdatefrom;
                            oData.fiximpdateto = p_oReq.fiximpdateto;
                        }
                        break;
                    case "2":
                        if (p_oReq.curopedateperval == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.curopedateperval = p_oReq.curopedateperval;
                        }
                        break;
                    case "3":
                        if (p_oReq.fixopedatedatefrom == null || p_oReq.fixopedatedateto == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.fixopedatedatefrom = p_oReq.fixopedatedatefrom;
                            oData.fixopedatedateto = p_oReq.fixopedatedateto;
                        }
                        break;
                }

                // The audit entry and the returned description use different wording for this
                // error, but the error number stays 2 as in create.
                if (error)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, "Bad perimeter period value"));
                    oReturn.error.number = 2;
                    oReturn.error.description = "Bad perimeter import period value";
                    return oReturn;
                }

                oData.onlynotexported = p_oReq.onlynotexported;

                // The scope uses the stored type rather than a requested one, because type cannot
                // change on update.
                if (oExportInfo.type == "102")
                {
                    oData.allbanks = p_oReq.allbanks;
                    if (oData.allbanks == "0")
                    {
                        oData.banks = new List<String>(p_oReq.banks);
                    }
                }
                else
                {
                    oData.allaccounts = p_oReq.allaccounts;
                    if (oData.allaccounts == "0")
                    {
                        oData.accounts = new List<String>(p_oReq.accounts);
                    }
                }

                oData.fields = new List<String>(p_oReq.fields);

                // Each execution and schedule group is applied only when its lead field is
                // present, and a missing group stays unset in the data passed to `ExportUpdate`.
                if (p_oReq.execdatefrom != null)
                {
                    oData.execdatefrom = p_oReq.execdatefrom;
                }

                if (p_oReq.execdateto != null)
                {
                    oData.execdateto = p_oReq.execdateto;
                    if (oData.execdateto == "1")
                    {
                        if (p_oReq.execdatetodate == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.execdatetodate = p_oReq.execdatetodate;
                        }
                    }
                    else if (oData.execdateto == "2")
                    {
                        if (p_oReq.execdatetonb == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.execdatetonb = p_oReq.execdatetonb;
                        }
                    }
                }

                if (p_oReq.exectime != null)
                {
                    oData.exectime = p_oReq.exectime;
                }

                // When a period type is given, it is validated exactly as in create, with any type
                // other than "1" or "2" treated as monthly.
                if (p_oReq.periodtype != null)
                {
                    oData.periodtype = p_oReq.periodtype;

                    if (oData.periodtype == "1")
                    {
                        oData.periodday = p_oReq.periodday;
                        if (oData.periodday == "0")
                        {
                            if (p_oReq.perioddaynb == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.perioddaynb = p_oReq.perioddaynb;
                            }
                        }
                    }
                    else if (oData.periodtype == "2")
                    {
                        if (p_oReq.periodweeknb == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.periodweeknb = p_oReq.periodweeknb;
                            oData.periodweekmonday = p_oReq.periodweekmonday;
                            oData.periodweektuesday = p_oReq.periodweektuesday;
                            oData.periodweekwednesday = p_oReq.periodweekwednesday;
                            oData.periodweekthursday = p_oReq.periodweekthursday;
                            oData.periodweekfriday = p_oReq.periodweekfriday;
                            oData.periodweeksaturday = p_oReq.periodweeksaturday;
                            oData.periodweeksunday = p_oReq.periodweeksunday;
                        }
                    }
                    else
                    {
                        if (p_oReq.periodmonth == null)
                        {
                            error = true;
                        }
                        else
                        {
                            oData.periodmonth = p_oReq.periodmonth;
                            if (oData.periodmonth == "0")
                            {
                                if (p_oReq.periodmonthnumday == null || p_oReq.periodmonthnumnb == null)
                                {
                                    error = true;
                                }
                                else
                                {
                                    oData.periodmonthnumday = p_oReq.periodmonthnumday;
                                    oData.periodmonthnumnb = p_oReq.periodmonthnumnb;
                                }
                            }
                            else if (p_oReq.periodmonthrankpos == null || p_oReq.periodmonthrankday == null || p_oReq.periodmonthranknb == null)
                            {
                                error = true;
                            }
                            else
                            {
                                oData.periodmonthrankpos = p_oReq.periodmonthrankpos;
                                oData.periodmonthrankday = p_oReq.periodmonthrankday;
                                oData.periodmonthranknb = p_oReq.periodmonthranknb;
                            }
                        }
                    }
                }

                // Error 3 again covers both the execution end-date checks and the period checks.
                if (error)
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, "Bad generation period value"));
                    oReturn.error.number = 3;
                    oReturn.error.description = "Bad generation period value";
                    return oReturn;
                }

                // Both the stored record and the new values are passed, so `ExportUpdate` receives
                // the old and the new state of the export.
                oExportStmt.ExportUpdate(m_oLoggedUser, oExportInfo, oExportNewValues, oData);
                m_oLoggedUser.StmtExpAudit.AddStmtexpInfoLog(auditmsg);
            }
            catch (Exception ex)
            {
                m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, ex.Message));
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;

                if (Debug) Console.WriteLine("ExportingExportUpdate error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        /// <summary>
        /// Deletes the export setups whose ids are listed, skipping those blocked by the four-eyes
        /// or activation policy. The response reports the deleted ids in `successlist`. If an
        /// exception interrupts the loop, the id being processed is returned in `itemerror`.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public ExportingExportDeleteRep ExportingExportDelete(ExportingExportDeleteReq p_oReq)
        {
            if (Debug) Console.WriteLine("ExportingExportDelete method has been called");
            //Res serveur
            ExportingExportDeleteRep oReturn = new ExportingExportDeleteRep();
            oReturn.error = new Erreur();

            // A null or empty list returns at once with no error set and a null `successlist`.
            if (p_oReq.exportslist == null || p_oReq.exportslist.Length == 0)
            {
                return oReturn;
            }

            // Until a record is read, the audit prefix names only the first id.
            string auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Delete.Id", m_oAuditLang), p_oReq.exportslist[0]);

            oReturn.successlist = new List<string>();

            // Holds the id currently being processed, so the catch block can report which item was
            // being handled when an exception interrupted the loop.
            string itemerr = null;

            try
            {
                string widProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].Profile;
                EXPORTSTMT oExportStmt = new EXPORTSTMT(m_objNavXmlWidget, widProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKEXPORT"].InitCatalog, m_oLoggedUser, null);
                oExportStmt.Debug = Debug;

                //Get Info Export
                EXPORTSTMT.Export oExportInfo = new EXPORTSTMT.Export();
                // The first id's record is used for the audit text of the permission check, and
                // the right is checked once for the whole batch.
                oExportStmt.GetExportFromElmntid(m_oLoggedUser, long.Parse(p_oReq.exportslist[0]), ref oExportInfo);
                auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Delete", m_oAuditLang), oExportInfo.name, oExportInfo.origin);

                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_EXPORT_SETUP_DELETE_))
                {
                    m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _PERMISSION_ERROR_MSG_));
                    oReturn.error.number = _RIGHT_EXPORT_SETUP_DELETE_;
                    oReturn.error.description = _PERMISSION_ERROR_MSG_;
                    return oReturn;
                }

                // Both policy flags are read once before the loop and apply to every item.
                PasswordPolicyWeb oPwdPolicies = new PasswordPolicyWeb(m_oLoggedUser);
                bool PwdPolicy4Eyes = oPwdPolicies.FourEyesBankexport;
                bool is4EyeFailed = false;
                bool PwdPolicyActivate = oPwdPolicies.ActivateBankexport;
                bool isActivateFailed = false;

                // Items are processed in request order, and a blocked item is skipped without
                // stopping the loop. For example, ids [7, 8, 9] where only 8 is active under the
                // activation policy delete 7 and 9, and return the activation error with
                // `successlist` [7, 9].
                for (int i = 0; i < p_oReq.exportslist.Length; i++)
                {
                    // The same export object is refilled for each id, and the audit prefix is
                    // rebuilt from its name and origin.
                    oExportStmt.GetExportFromElmntid(m_oLoggedUser, long.Parse(p_oReq.exportslist[i]), ref oExportInfo);
                    auditmsg = String.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtexp.Delete", m_oAuditLang), oExportInfo.name, oExportInfo.origin);
                    // `itemerr` is set before the policy checks, so it always names the item being
                    // handled, skipped or not.
                    itemerr = p_oReq.exportslist[i];

                    // Four-eyes applies per item; an export last touched by this user is audited,
                    // flagged and skipped.
                    if (PwdPolicy4Eyes && oExportInfo.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _4EYES_ERROR_MSG_));
                        is4EyeFailed = true;
                        continue;
                    }

                    // Active exports are skipped under the activation policy in the same way.
                    if (PwdPolicyActivate && oExportInfo.active)
                    {
                        m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, _ACTIVATED_ERROR_MSG_));
                        isActivateFailed = true;
                        continue;
                    }

                    //EXPORT
                    oExportStmt.ExportDelete(m_oLoggedUser, oExportInfo);
                    // An id is added to the success list only after its delete call returns, so
                    // the list reflects the deletions completed before any exception.
                    oReturn.successlist.Add(itemerr);
                    m_oLoggedUser.StmtExpAudit.AddStmtexpInfoLog(auditmsg);
                }

                // When both kinds of skip occurred, the four-eyes error is the one reported.
                // Either error is returned alongside the partial `successlist`.
                if (is4EyeFailed)
                {
                    oReturn.error.number = _4EYES_ERROR_;
                    oReturn.error.description = _4EYES_ERROR_MSG_;
                    return oReturn;
                }

                if (isActivateFailed)
                {
                    oReturn.error.number = _ACTIVATED_ERROR_;
                    oReturn.error.description = _ACTIVATED_ERROR_MSG_;
                    return oReturn;
                }
            }
            catch (Exception ex)
            {
                // Deletes already done before the exception stay in `successlist`, and the id
                // being handled when the exception occurred is added as `itemerror`.
                m_oLoggedUser.StmtExpAudit.AddStmtexpErrorLog(String.Format("{0} : {1}", auditmsg, ex.Message));
                if (itemerr != null)
                {
                    // `itemerr` is still null only when the exception occurred before the loop
                    // started, for example while parsing the first id.
                    oReturn.itemerror = itemerr;
                }
                oReturn.error.number = ex.HResult;
                oReturn.error.description = ex.Message;

                if (Debug) Console.WriteLine("ExportingExportDelete error : HResult = [" + ex.HResult.ToString() + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oReturn;
            }
            return oReturn;
        }

        #endregion
    }
}

/*
 * Serves the bank-statement operation and status calls of the partial BKSTMT class. Each call
 * builds a fresh DALLEMEX data object from the current workgroup's widget profile and catalog:
 * OPESTMT for operations, STATUSSTMT for status. It copies the request into that object's own
 * parameter types and puts the results into a reply object. All calls except the two options
 * getters first check a user right on m_oLoggedUser. Failures go into the reply's Erreur rather
 * than being thrown, as the right code for a refused permission or as the exception's HResult and
 * message otherwise. The options getters also read the widget XML in m_objNavXmlWidget to decide
 * which lists and flags to show, and read a JSON type description from an install folder found in
 * the registry.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.XPath;
using System.ServiceModel;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;
using UMAPILib;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region Operation Details

        /// <summary>
        /// Returns one page of operation detail rows from OPESTMT.OperationDetailList, sorted,
        /// paged and filtered as the request asks, together with the total row count written back
        /// through a ref argument.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationDetailsListRep OperationDetailsList(OperationDetailsListReq p_oReq)
        {

            // Console tracing in every method here is gated on Debug, so normal runs print
            // nothing, while Debug runs also print full stack traces on failure.
            if (Debug)
                Console.WriteLine("OperationDetailsList method has been called");

            // The error object is attached before the try, so every return path carries a non-null
            // error: the permission refusal, the catch and the success path, which leaves it as
            // constructed.
            OperationDetailsListRep objResult = new OperationDetailsListRep();
            objResult.error = new Erreur();

            try
            {
                // The right constant is cast to the UMAPI function enum for the check. On refusal
                // the same constant becomes the error number, so a caller can tell which right was
                // lacking, and no data access takes place.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_DETAILS_))
                {
                    objResult.error.number = _RIGHT_OPERATION_DETAILS_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                // Profile and InitCatalog come from the BKOPERATION widget entry of the current
                // workgroup. An absent workgroup or widget key makes the dictionary indexer throw
                // KeyNotFoundException, which the catch turns into an error reply.
                string m_strDBBKSTMTOPEProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                // A new OPESTMT is built for each call, so nothing is kept between requests beyond
                // what it reads from the widget XML and the logged user.
                DALLEMEX.OPESTMT objBKOPE = new DALLEMEX.OPESTMT(m_objNavXmlWidget, m_strDBBKSTMTOPEProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                objBKOPE.Debug = Debug;

                // Paging and sorting are copied field by field because the service contract types
                // and the DALLEMEX parameter types are separate classes with matching field names.
                DALLEMEX.OPESTMT.sqlparamsdet oSqlDet = new DALLEMEX.OPESTMT.sqlparamsdet();
                oSqlDet.sortedColumn = p_oReq.sortedColumn;
                oSqlDet.sortOrder = p_oReq.sortOrder;
                oSqlDet.pageSize = p_oReq.pageSize;
                oSqlDet.currentPage = p_oReq.currentPage;
              
                // The filter is created even when the request carries none, so OperationDetailList
                // always receives a filter object; with a null request filter its fields keep
                // their defaults.
                oSqlDet.filter = new DALLEMEX.OPESTMT.sqlfilterdet();
                if (p_oReq.filter != null)
                {
                    oSqlDet.filter.identry = p_oReq.filter.identry;
                    oSqlDet.filter.type = p_oReq.filter.type;
                    oSqlDet.filter.searchdescription = p_oReq.filter.searchdescription;
                    oSqlDet.filter.searchreference = p_oReq.filter.searchreference;
                    oSqlDet.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    oSqlDet.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    oSqlDet.filter.searchendid = p_oReq.filter.searchendid;
                    oSqlDet.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    oSqlDet.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    oSqlDet.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    oSqlDet.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    oSqlDet.filter.searchdebname = p_oReq.filter.searchdebname;
                    oSqlDet.filter.searchcredname = p_oReq.filter.searchcredname;
                    // Amount criteria come in two numbered pairs for each of trnamount,
                    // instramount and contramount, each value with its own type field, and each
                    // family has one currency field further down.
                    oSqlDet.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    oSqlDet.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    oSqlDet.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    oSqlDet.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    oSqlDet.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    oSqlDet.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    oSqlDet.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    oSqlDet.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    oSqlDet.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    oSqlDet.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    oSqlDet.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    oSqlDet.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    oSqlDet.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    oSqlDet.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    oSqlDet.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }
                // bGetCount is passed through unchanged; this method does not itself decide
                // whether a count is computed.
                oSqlDet.bGetCount = p_oReq.bGetCount;

                // totalRecords is passed by ref straight into the reply, which compiles only
                // because it is a field rather than a property; the returned list becomes
                // accountdetaillist.
                objResult.accountdetaillist = objBKOPE.OperationDetailList(m_oLoggedUser, oSqlDet, ref objResult.totalRecords);
            }
            catch (Exception ex)
            {
                // Any failure, including one from the data layer, is reported as its HResult and
                // Message, and the exception is not rethrown to the service host.
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("OperationDetailsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Has OPESTMT write data for the requested lastrun and type into a temporary JSON file,
        /// then returns that file's content compressed and Base64 encoded in a single string.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationGetDataToCtrlRep OperationGetDataToCtrl(OperationGetDataToCtrlReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("OperationGetDataToCtrl method has been called");

            // filename starts empty, so the cleanup check at the end can tell whether a path was
            // ever built.
            string filename = "";
            OperationGetDataToCtrlRep objResult = new OperationGetDataToCtrlRep();
            objResult.error = new Erreur();

            try
            {
                // This call is guarded by the notifications right, not by the details right that
                // OperationDetailsList checks.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_NOTIFICATIONS_))
                {
                    objResult.error.number = _RIGHT_OPERATION_NOTIFICATIONS_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                string m_strDBBKSTMTOPEProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                DALLEMEX.OPESTMT objBKOPE = new DALLEMEX.OPESTMT(m_objNavXmlWidget, m_strDBBKSTMTOPEProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                objBKOPE.Debug = Debug;

                // Two fresh GUIDs give each call its own file name in the temp folder, so
                // concurrent calls do not write to or read from the same file.
                filename = Path.GetTempPath() + Guid.NewGuid().ToString() + "_" + Guid.NewGuid().ToString() + "_opectrl.json";
                // OPESTMT writes the file itself; this method knows only the path and reads the
                // file back after the call returns.
                objBKOPE.OperationGetDataToCtrl(m_oLoggedUser, filename, p_oReq.lastrun, p_oReq.type);

                // The whole file is read as text, compressed to bytes by JsonHelpers.Zip and
                // Base64 encoded so the bytes fit in the string field file of the reply.
                objResult.file = Convert.ToBase64String(JsonHelpers.Zip(File.ReadAllText(filename)));
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("OperationGetDataToCtrl error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            // Deletion runs only on the success path, because the catch returns earlier, and only
            // outside Debug mode; with Debug set the file stays in the temp folder.
            if (filename != "" && File.Exists(filename) && !Debug)
                File.Delete(filename);

            return objResult;
        }

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationOptionsGetRep OperationOptionsGet()
        {

            if (Debug)
                Console.WriteLine("OperationOptionsGet method has been called");

            OperationOptionsGetRep objResult = new OperationOptionsGetRep();
            objResult.error = new Erreur();

            try
            {
                string m_strDBBKSTMTOPEProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                DALLEMEX.OPESTMT objBKOPE = new DALLEMEX.OPESTMT(m_objNavXmlWidget, m_strDBBKSTMTOPEProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                objBKOPE.Debug = Debug;

                // options is filled through a ref argument, so, like totalRecords, it is a field
                // of the reply.
                objBKOPE.OperationOptionsGet(m_oLoggedUser, ref objResult.options);

                //if hiding origin stuff
                if (m_strDBBKSTMTOPEProfile == "SELFWORKING")
                {
                    objResult.originlist = objBKOPE.AdditionalList(m_oLoggedUser, 1000);
                }
                else
                {
                    XPathNavigator objNav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKOPERATION']/model[@m = '" + m_strDBBKSTMTOPEProfile + "']");
                    if (objNav != null)
                    {
                        // XPathNavigator.ToString returns the node's text value, so only the exact
                        // lowercase text false changes the flag. Any other text leaves it alone,
                        // and nothing here ever sets it to true.
                        if (objNav.SelectSingleNode("display/copyrights").ToString() == "false")
                            objResult.copyrights = false;
                        // An origin display value of false sends originlist as null; any other
                        // value loads it with AdditionalList code 1000, the same call the
                        // SELFWORKING branch makes.
                        if (objNav.SelectSingleNode("display/origin").ToString() == "false")
                            objResult.originlist = null;
                        else
                            objResult.originlist = objBKOPE.AdditionalList(m_oLoggedUser, 1000);
                    }
                }
                // The entity and bank lists are loaded for every profile, using codes 2 and 1
                // respectively.
                objResult.entitylist = objBKOPE.AdditionalList(m_oLoggedUser, 2);
                objResult.banklist = objBKOPE.AdditionalList(m_oLoggedUser, 1);

                //hotfix read transaction file to avoid having duplicated values between bkstmt and bkstatus...
                string strXRT = "";
                // The install folder comes from the INSTALLPATH value under this local-machine
                // key. If the key cannot be opened, strXRT stays empty.
                Microsoft.Win32.RegistryKey objRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
                if (objRegKey != null)
                {
                    strXRT = objRegKey.GetValue("INSTALLPATH").ToString();
                    objRegKey.Close();
                }
                // A backslash is appended unless the last character already is one. With an empty
                // strXRT, Substring is called with a start of -1 and throws
                // ArgumentOutOfRangeException, which ends in the error reply.
                if (String.Compare(strXRT.Substring(strXRT.Length - 1, 1), "\\") != 0)
                    strXRT = strXRT + "\\";

                // The type description is returned as raw text in types and is not parsed here.
                // Because the catch returns this same reply object, the options and lists filled
                // earlier are still sent if this read fails.
                objResult.types = System.IO.File.ReadAllText(strXRT + "\\dts_cibdesc.json");
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("OperationOptionsGet error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Saves name and value option pairs through OPESTMT and records the outcome in the
        /// operation audit log of the logged user.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public OperationOptionsSaveRep OperationOptionsSave(OperationOptionsSaveReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("OperationOptionsSave method has been called");

            OperationOptionsSaveRep objResult = new OperationOptionsSaveRep();
            objResult.error = new Erreur();

            // The audit label is resolved in m_oAuditLang before the try, so it is ready for the
            // refusal and success entries; the failure entry in the catch logs only the exception
            // message.
            string strHistoStep = UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtacc.OptionsSave", m_oAuditLang);
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_OPTIONS_))
                {
                    // A refused save is written to the audit log as an error, unlike the list
                    // calls, which refuse without auditing.
                    m_oLoggedUser.StmtOpeAudit.AddStmtopeErrorLog(String.Format("{0} : {1}", strHistoStep, _PERMISSION_ERROR_MSG_));
                    objResult.error.number = _RIGHT_OPERATION_OPTIONS_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                string m_strDBBKSTMTOPEProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile;
                DALLEMEX.OPESTMT objBKOPE = new DALLEMEX.OPESTMT(m_objNavXmlWidget, m_strDBBKSTMTOPEProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser);
                objBKOPE.Debug = Debug;

                // Request options are copied into OPESTMT.OperationOption objects in request
                // order. List.ForEach needs options to be non-null; a null list raises
                // NullReferenceException, which ends in the audited error reply.
                List<DALLEMEX.OPESTMT.OperationOption> optionsList = new List<DALLEMEX.OPESTMT.OperationOption>();
                p_oReq.options.ForEach(opt =>
                {
                    DALLEMEX.OPESTMT.OperationOption objOption = new DALLEMEX.OPESTMT.OperationOption();
                    objOption.name = opt.name;
                    objOption.value = opt.value;
                    optionsList.Add(objOption);
                });

                // Options are saved for the logged user passed in, not for a user named in the
                // request.
                objBKOPE.OperationOptionsSave(m_oLoggedUser, optionsList);

                // The info audit entry is written only after OperationOptionsSave returns without
                // throwing.
                m_oLoggedUser.StmtOpeAudit.AddStmtopeInfoLog(strHistoStep);
            }
            catch (Exception ex)
            {
                // Failures are audited before the reply is filled, so the audit log and the reply
                // carry the same message.
                m_oLoggedUser.StmtOpeAudit.AddStmtopeErrorLog(ex.Message);
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("OperationOptionsSave error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        #endregion

        #region Status

        /// <summary>
        /// Returns one page of status file rows from STATUSSTMT. When bGetFiltersList is set, it
        /// also returns the origin and bank lists used to build filter choices.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public StatusFilesListRep StatusFilesList(StatusFilesListReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("StatusFilesList method has been called");

            StatusFilesListRep objResult = new StatusFilesListRep();
            objResult.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_STATUS_FILES_))
                {
                    objResult.error.number = _RIGHT_STATUS_FILES_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                // The status calls use the BKSTATUS widget entry rather than BKOPERATION, so both
                // the profile and the catalog can differ from those of the operation calls.
                string m_strDBBKSTMTSTATUSProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].Profile;
                DALLEMEX.STATUSSTMT objBKSTATUS = new DALLEMEX.STATUSSTMT(m_objNavXmlWidget, m_strDBBKSTMTSTATUSProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].InitCatalog, m_oLoggedUser);
                objBKSTATUS.Debug = Debug;

                DALLEMEX.STATUSSTMT.sqlparamsfile oSqlFile = new DALLEMEX.STATUSSTMT.sqlparamsfile();
                oSqlFile.sortedColumn = p_oReq.sortedColumn;
                oSqlFile.sortOrder = p_oReq.sortOrder;
                oSqlFile.pageSize = p_oReq.pageSize;
                oSqlFile.currentPage = p_oReq.currentPage;
                #region search filter
                // As for operation details, an empty filter object is sent when the request has no
                // filter.
                oSqlFile.filter = new DALLEMEX.STATUSSTMT.sqlfilterfile();
                if (p_oReq.filter != null)
                {
                    oSqlFile.filter.origin = p_oReq.filter.origin;
                    oSqlFile.filter.bank = p_oReq.filter.bank;
                    oSqlFile.filter.libbank = p_oReq.filter.libbank;
                    oSqlFile.filter.status = p_oReq.filter.status;
                    oSqlFile.filter.reference = p_oReq.filter.reference;
                    // Date criteria are copied as from and to pairs with no order or range check
                    // made in this method.
                    oSqlFile.filter.statusdatefrom = p_oReq.filter.statusdatefrom;
                    oSqlFile.filter.statusdateto = p_oReq.filter.statusdateto;
                    oSqlFile.filter.statusorigin = p_oReq.filter.statusorigin;
                    oSqlFile.filter.laststatus = p_oReq.filter.laststatus;
                }
                #endregion
                oSqlFile.bGetCount = p_oReq.bGetCount;

                // The page and its count are fetched before the filter lists, so if loading a list
                // fails, the rows already placed in the reply are still returned with the error.
                objResult.statusfilelist = objBKSTATUS.StatusFilesList(m_oLoggedUser, oSqlFile, ref objResult.totalRecords);
                XPathNavigator objNav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKSTATUS']/model[@m = '" + m_strDBBKSTMTSTATUSProfile + "']");
                // Filter lists are optional for each call. Without bGetFiltersList the reply
                // carries only rows and count, and originlist and banklist keep their defaults.
                if (p_oReq.bGetFiltersList)
                {
                    // Origin handling matches the options getters: SELFWORKING always loads it,
                    // other profiles follow display/origin in their model node, and a profile with
                    // no model node leaves originlist at its default.
                    if (m_strDBBKSTMTSTATUSProfile == "SELFWORKING")
                    {
                        objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else
                    {
                        if (objNav != null)
                        {
                            if (objNav.SelectSingleNode("display/origin").ToString() == "false")
                                objResult.originlist = null;
                            else
                                objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }
                    // Whenever filter lists are requested, the bank list is loaded whatever the
                    // profile.
                    objResult.banklist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("StatusFilesList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Follows the same flow as StatusFilesList for remittance rows, guarded by the remittances
        /// right and with a wider filter.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public StatusRemittancesListRep StatusRemittancesList(StatusRemittancesListReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("StatusRemittancesList method has been called");

            StatusRemittancesListRep objResult = new StatusRemittancesListRep();
            objResult.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_STATUS_REMITTANCES_))
                {
                    objResult.error.number = _RIGHT_STATUS_REMITTANCES_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                string m_strDBBKSTMTSTATUSProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].Profile;
                DALLEMEX.STATUSSTMT objBKSTATUS = new DALLEMEX.STATUSSTMT(m_objNavXmlWidget, m_strDBBKSTMTSTATUSProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].InitCatalog, m_oLoggedUser);
                objBKSTATUS.Debug = Debug;

                DALLEMEX.STATUSSTMT.sqlparamsremittance oSqlRemittance = new DALLEMEX.STATUSSTMT.sqlparamsremittance();
                oSqlRemittance.sortedColumn = p_oReq.sortedColumn;
                oSqlRemittance.sortOrder = p_oReq.sortOrder;
                oSqlRemittance.pageSize = p_oReq.pageSize;
                oSqlRemittance.currentPage = p_oReq.currentPage;

                // This filter adds account, execution dates and two amount pairs, amount1 and
                // amount2, each with its own type field, in the same shape as the amount criteria
                // of the operation details filter.
                oSqlRemittance.filter = new DALLEMEX.STATUSSTMT.sqlfilterremittance();
                if (p_oReq.filter != null)
                {
                    oSqlRemittance.filter.idmes = p_oReq.filter.idmes;
                    oSqlRemittance.filter.origin = p_oReq.filter.origin;
                    oSqlRemittance.filter.bank = p_oReq.filter.bank;
                    oSqlRemittance.filter.libbank = p_oReq.filter.libbank;
                    oSqlRemittance.filter.account = p_oReq.filter.account;
                    oSqlRemittance.filter.status = p_oReq.filter.status;
                    oSqlRemittance.filter.remid = p_oReq.filter.remid;
                    oSqlRemittance.filter.amount1type = p_oReq.filter.amount1type;
                    oSqlRemittance.filter.amount1 = p_oReq.filter.amount1;
                    oSqlRemittance.filter.amount2type = p_oReq.filter.amount2type;
                    oSqlRemittance.filter.amount2 = p_oReq.filter.amount2;
                    oSqlRemittance.filter.statusdatefrom = p_oReq.filter.statusdatefrom;
                    oSqlRemittance.filter.statusdateto = p_oReq.filter.statusdateto;
                    oSqlRemittance.filter.execdatefrom = p_oReq.filter.execdatefrom;
                    oSqlRemittance.filter.execdateto = p_oReq.filter.execdateto;
                    oSqlRemittance.filter.idultimate = p_oReq.filter.idultimate;
                    oSqlRemittance.filter.accountowner = p_oReq.filter.accountowner;
                    oSqlRemittance.filter.statusorigin = p_oReq.filter.statusorigin;
                    oSqlRemittance.filter.statusinfos = p_oReq.filter.statusinfos;
                    // laststatus is carried here as in the file filter; the transaction filter
                    // below has no such field.
                    oSqlRemittance.filter.laststatus = p_oReq.filter.laststatus;
                }
                oSqlRemittance.bGetCount = p_oReq.bGetCount;

                // Rows come from STATUSSTMT.StatusRemittancesList, and the count again lands
                // directly in totalRecords through ref.
                objResult.statusremittancelist = objBKSTATUS.StatusRemittancesList(m_oLoggedUser, oSqlRemittance, ref objResult.totalRecords);

                XPathNavigator objNav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKSTATUS']/model[@m = '" + m_strDBBKSTMTSTATUSProfile + "']");
                // The filter list logic is identical to StatusFilesList, so a change to origin or
                // bank handling has to be repeated in all three status list calls.
                if (p_oReq.bGetFiltersList)
                {
                    if (m_strDBBKSTMTSTATUSProfile == "SELFWORKING")
                    {
                        objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else
                    {
                        if (objNav != null)
                        {
                            if (objNav.SelectSingleNode("display/origin").ToString() == "false")
                                objResult.originlist = null;
                            else
                                objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }
                    objResult.banklist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("StatusRemittancesList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Follows the same flow again for transaction rows, guarded by the transactions right.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public StatusTransactionsListRep StatusTransactionsList(StatusTransactionsListReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("StatusTransactionsList method has been called");

            StatusTransactionsListRep objResult = new StatusTransactionsListRep();
            objResult.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_STATUS_TRANSACTIONS_))
                {
                    objResult.error.number = _RIGHT_STATUS_TRANSACTIONS_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                string m_strDBBKSTMTSTATUSProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].Profile;
                DALLEMEX.STATUSSTMT objBKSTATUS = new DALLEMEX.STATUSSTMT(m_objNavXmlWidget, m_strDBBKSTMTSTATUSProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].InitCatalog, m_oLoggedUser);
                objBKSTATUS.Debug = Debug;

                DALLEMEX.STATUSSTMT.sqlparamstransaction oSqlTransaction = new DALLEMEX.STATUSSTMT.sqlparamstransaction();
                oSqlTransaction.sortedColumn = p_oReq.sortedColumn;
                oSqlTransaction.sortOrder = p_oReq.sortOrder;
                oSqlTransaction.pageSize = p_oReq.pageSize;
                oSqlTransaction.currentPage = p_oReq.currentPage;

                // This is the widest of the three status filters. It adds name, iban and agid
                // fields for both the deb and cred sides, and ultdebname and ultcredname.
                oSqlTransaction.filter = new DALLEMEX.STATUSSTMT.sqlfiltertransaction();
                if (p_oReq.filter != null)
                {
                    // idmes and idrem are copied like every other criterion; this method gives
                    // them no special treatment.
                    oSqlTransaction.filter.idmes = p_oReq.filter.idmes;
                    oSqlTransaction.filter.idrem = p_oReq.filter.idrem;
                    oSqlTransaction.filter.origin = p_oReq.filter.origin;
                    oSqlTransaction.filter.bank = p_oReq.filter.bank;
                    oSqlTransaction.filter.libbank = p_oReq.filter.libbank;
                    oSqlTransaction.filter.account = p_oReq.filter.account;
                    oSqlTransaction.filter.status = p_oReq.filter.status;
                    oSqlTransaction.filter.remid = p_oReq.filter.remid;
                    oSqlTransaction.filter.trnid = p_oReq.filter.trnid;
                    oSqlTransaction.filter.description = p_oReq.filter.description;
                    oSqlTransaction.filter.amount1type = p_oReq.filter.amount1type;
                    oSqlTransaction.filter.amount1 = p_oReq.filter.amount1;
                    oSqlTransaction.filter.amount2type = p_oReq.filter.amount2type;
                    oSqlTransaction.filter.amount2 = p_oReq.filter.amount2;
                    oSqlTransaction.filter.statusdatefrom = p_oReq.filter.statusdatefrom;
                    oSqlTransaction.filter.statusdateto = p_oReq.filter.statusdateto;
                    oSqlTransaction.filter.execdatefrom = p_oReq.filter.execdatefrom;
                    oSqlTransaction.filter.execdateto = p_oReq.filter.execdateto;
                    oSqlTransaction.filter.accsrvref = p_oReq.filter.accsrvref;
                    oSqlTransaction.filter.credschid = p_oReq.filter.credschid;
                    oSqlTransaction.filter.mdteid = p_oReq.filter.mdteid;
                    oSqlTransaction.filter.statusid = p_oReq.filter.statusid;
                    oSqlTransaction.filter.origcredschid = p_oReq.filter.origcredschid;
                    oSqlTransaction.filter.origmdteid = p_oReq.filter.origmdteid;
                    oSqlTransaction.filter.ultdebname = p_oReq.filter.ultdebname;
                    oSqlTransaction.filter.debname = p_oReq.filter.debname;
                    oSqlTransaction.filter.debiban = p_oReq.filter.debiban;
                    oSqlTransaction.filter.debagid = p_oReq.filter.debagid;
                    oSqlTransaction.filter.ultcredname = p_oReq.filter.ultcredname;
                    oSqlTransaction.filter.credname = p_oReq.filter.credname;
                    oSqlTransaction.filter.crediban = p_oReq.filter.crediban;
                    oSqlTransaction.filter.credagid = p_oReq.filter.credagid;
                    // statusorigin is the last criterion copied; unlike the file and remittance
                    // filters, there is no laststatus here.
                    oSqlTransaction.filter.statusorigin = p_oReq.filter.statusorigin;
                }
                oSqlTransaction.bGetCount = p_oReq.bGetCount;

                // Rows come from STATUSSTMT.StatusTransactionsList, with the count written into
                // totalRecords by ref.
                objResult.statustransactionlist = objBKSTATUS.StatusTransactionsList(m_oLoggedUser, oSqlTransaction, ref objResult.totalRecords);

                XPathNavigator objNav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKSTATUS']/model[@m = '" + m_strDBBKSTMTSTATUSProfile + "']");
                // The origin and bank lists follow the same rules as in the other two status list
                // calls.
                if (p_oReq.bGetFiltersList)
                {
                    if (m_strDBBKSTMTSTATUSProfile == "SELFWORKING")
                    {
                        objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else
                    {
                        if (objNav != null)
                        {
                            if (objNav.SelectSingleNode("display/origin").ToString() == "false")
                                objResult.originlist = null;
                            else
                                objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }
                    objResult.banklist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("StatusTransactionsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Mirrors OperationOptionsGet against STATUSSTMT and the BKSTATUS model, with no user
        /// right check and no entity list.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public StatusOptionsGetRep StatusOptionsGet()
        {

            if (Debug)
                Console.WriteLine("StatusOptionsGet method has been called");

            StatusOptionsGetRep objResult = new StatusOptionsGetRep();
            objResult.error = new Erreur();

            try
            {
                string m_strDBBKSTMTSTATUSProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].Profile;
                DALLEMEX.STATUSSTMT objBKSTATUS = new DALLEMEX.STATUSSTMT(m_objNavXmlWidget, m_strDBBKSTMTSTATUSProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].InitCatalog, m_oLoggedUser);
                objBKSTATUS.Debug = Debug;

                // Status options are filled by ref into the options field of the reply.
                objBKSTATUS.StatusOptionsGet(m_oLoggedUser, ref objResult.options);

                //if hiding origin stuff
                if (m_strDBBKSTMTSTATUSProfile == "SELFWORKING")
                {
                    objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                }
                else
                {
                    XPathNavigator objNav = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKSTATUS']/model[@m = '" + m_strDBBKSTMTSTATUSProfile + "']");
                    if (objNav != null)
                    {
                        if (objNav.SelectSingleNode("display/copyrights").ToString() == "false")
                            objResult.copyrights = false;
                        if (objNav.SelectSingleNode("display/origin").ToString() == "false")
                            objResult.originlist = null;
                        else
                            objResult.originlist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1000);
                    }
                }
                // Only the bank list is loaded for every profile; no entity list is returned by
                // this getter.
                objResult.banklist = objBKSTATUS.AdditionalList(m_oLoggedUser, 1);

                //hotfix read transaction file to avoid having duplicated values between bkstmt and bkstatus...
                string strXRT = "";
                // Reads the same registry value and the same dts_cibdesc.json as
                // OperationOptionsGet, so both getters return identical types text.
                Microsoft.Win32.RegistryKey objRegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\\XRT\\Common");
                if (objRegKey != null)
                {
                    strXRT = objRegKey.GetValue("INSTALLPATH").ToString();
                    objRegKey.Close();
                }
                // With an empty strXRT, this Substring call throws before the file read, and the
                // reply returns with the options and lists already filled.
                if (String.Compare(strXRT.Substring(strXRT.Length - 1, 1), "\\") != 0)
                    strXRT = strXRT + "\\";

                objResult.types = System.IO.File.ReadAllText(strXRT + "\\dts_cibdesc.json");
            }
            catch (Exception ex)
            {
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("StatusOptionsGet error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        /// <summary>
        /// Saves status option pairs through STATUSSTMT, auditing through StmtStatusAudit rather
        /// than StmtOpeAudit.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public StatusOptionsSaveRep StatusOptionsSave(StatusOptionsSaveReq p_oReq)
        {

            if (Debug)
                Console.WriteLine("StatusOptionsSave method has been called");

            StatusOptionsSaveRep objResult = new StatusOptionsSaveRep();
            objResult.error = new Erreur();

            // The audit label uses the same resource key as OperationOptionsSave, so both savers
            // write the same step text, each to its own audit log.
            string strHistoStep = UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtacc.OptionsSave", m_oAuditLang);
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_STATUS_OPTIONS_))
                {
                    // A refused status options save is audited as an error before the reply
                    // returns.
                    m_oLoggedUser.StmtStatusAudit.AddStmtstatusErrorLog(String.Format("{0} : {1}", strHistoStep, _PERMISSION_ERROR_MSG_));
                    objResult.error.number = _RIGHT_STATUS_OPTIONS_;
                    objResult.error.description = _PERMISSION_ERROR_MSG_;
                    return objResult;
                }

                string m_strDBBKSTMTSTATUSProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].Profile;
                DALLEMEX.STATUSSTMT objBKSTATUS = new DALLEMEX.STATUSSTMT(m_objNavXmlWidget, m_strDBBKSTMTSTATUSProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKSTATUS"].InitCatalog, m_oLoggedUser);
                objBKSTATUS.Debug = Debug;

                // Options are copied into STATUSSTMT.StatusOption objects in request order; a null
                // options list throws here and is reported as an error.
                List<DALLEMEX.STATUSSTMT.StatusOption> optionsList = new List<DALLEMEX.STATUSSTMT.StatusOption>();
                p_oReq.options.ForEach(opt =>
                {
                    DALLEMEX.STATUSSTMT.StatusOption objOption = new DALLEMEX.STATUSSTMT.StatusOption();
                    objOption.name = opt.name;
                    objOption.value = opt.value;
                    optionsList.Add(objOption);
                });

                objBKSTATUS.StatusOptionsSave(m_oLoggedUser, optionsList);

                // The info entry is written only after StatusOptionsSave returns without throwing.
                m_oLoggedUser.StmtStatusAudit.AddStmtstatusInfoLog(strHistoStep);
            }
            catch (Exception ex)
            {
                // The exception message goes to the status audit log and into the reply.
                m_oLoggedUser.StmtStatusAudit.AddStmtstatusErrorLog(ex.Message);
                objResult.error.number = ex.HResult;
                objResult.error.description = ex.Message;
                if (Debug)
                    Console.WriteLine("StatusOptionsSave error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return objResult;
            }

            return objResult;
        }

        #endregion
}
}

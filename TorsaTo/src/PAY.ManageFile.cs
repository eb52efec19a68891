using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Web.Configuration;


using System.IO.Compression;
using System.IO;
using System.Resources;
using System.Web.Services;

using System.Xml.Schema;
using System.Xml.XPath;
using DevTrends.WCFDataAnnotations;
using SwaggerWcf.Attributes;
using Sage.SCDTSServer;
using UMAPILib;
using XRTLogin;

namespace TorsaTo
{
    public partial class PAY : IPAY
    {
        /// <summary>
        /// Copyrights & Origine du produit
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT", false)]
		public PayCopyrightsGetRep PayCopyrightsGet(PayCopyrightsGetReq p_oReq)
		{
            if (Debug) Console.WriteLine("PayCopyrightsGet method has been called");

            // The response and its error object are built before the try, so the permission,
            // success and failure paths all return the same non-null error object; only failures
            // write into it.
            PayCopyrightsGetRep rep = new PayCopyrightsGetRep();
            rep.error = new Erreur();

            try
            {
                // Profil utilisé et copyrights
                rep.widgetprofile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos[p_oReq.widget].Profile;

                if (rep.widgetprofile == "SELFWORKING")
                {
                    rep.products = m_OriginList(m_OriginRights(rep.widgetprofile));
                }
                else
                {
                    XPathNavigator objNavWidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = '" + p_oReq.widget + "']/model[@m = '" + rep.widgetprofile + "']");
                    if (objNavWidget != null)
                    {
                        XPathNavigator objNavCopyrights = objNavWidget.SelectSingleNode("display/copyrights");
                        if (objNavCopyrights != null && objNavCopyrights.Value.ToString() == "false")
                        {
                            rep.copyrights = false;
                        }

                        // The origin node decides the products list only when it exists. The text
                        // "false" yields null, and any other text yields a one-item list holding
                        // the profile name, for example profile "P1" with origin "true" gives
                        // ["P1"]. Without the node, products stays unset.
                        XPathNavigator objNavOrigin = objNavWidget.SelectSingleNode("display/origin");
                        if (objNavOrigin != null)
                        {
                            if (objNavOrigin.Value.ToString() == "false")
                            {
                                rep.products = null;
                            }
                            else
                            {
                                rep.products = new List<string>();
                                rep.products.Add(rep.widgetprofile);
                            }
                        }
                    }     
                }
            }
            catch (Exception e)
            {
                // Failures from the dictionary lookups or the XPath queries land here, and their
                // HResult and message are handed back to the caller in the response.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayCopyrightsGet error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
		}

        /// <summary>
        /// LISTE FICHIERS
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT", false)]
        public PayManageFileParentListRep PayManageFileParentList(PayManageFileParentListReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileParentList method has been called");

            PayManageFileParentListRep rep = new PayManageFileParentListRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_ACCESSLIST_))
                {
                    // A missing right is reported by putting that right's own code into
                    // error.number with the fixed permission message. The method returns before
                    // any database object is built, so parentlist and totalRecords stay unset.
                    rep.error.number = _RIGHT_MANAGEFILE_ACCESSLIST_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Profil utilisé
                string strProfileWidget = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYMANAGEFILE"].Profile;

                // The profile and initial catalog come from the "PAYMANAGEFILE" widget entry of
                // the web workgroup, not of the user's own workgroup. The list operations for
                // parent files pass these, together with the widget XML and the user code, to the
                // MANAGEFILE constructor.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE(m_objNavXmlWidget, strProfileWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYMANAGEFILE"].InitCatalog, m_oLoggedUser.Code);
                MFILE.DebugMode = Debug;
                // The DSN type must match the logged user's connection kind (Oracle or anything
                // else). It is set together with DsnFi before ParentList runs, since MANAGEFILE
                // receives no other connection details.
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Param
                DTSCOMMONPAY.MANAGEFILE.ParentFileParams oManageFileRep = new DTSCOMMONPAY.MANAGEFILE.ParentFileParams();
                // Sort column and order are upper-cased before being handed on, so "asc" becomes
                // "ASC". A null sortedColumn or sortOrder throws here and comes back as an error
                // response instead of a list.
                oManageFileRep.sortedColumn = p_oReq.sortedColumn.ToUpper();
                oManageFileRep.sortOrder = p_oReq.sortOrder.ToUpper();
                oManageFileRep.pageSize = p_oReq.pageSize;
                oManageFileRep.currentPage = p_oReq.currentPage;

                oManageFileRep.filter = new DTSCOMMONPAY.MANAGEFILE.ParentFileFilter();
                // A filter object is always attached, even when the request carries none. In that
                // case its search fields keep their defaults, and with a request filter every
                // field is copied one to one.
                if (p_oReq.filter != null)
                {
                    oManageFileRep.filter.searchdescription = p_oReq.filter.searchdescription;
                    oManageFileRep.filter.searchpayor = p_oReq.filter.searchpayor;
                    oManageFileRep.filter.searchaccount = p_oReq.filter.searchaccount;
                    oManageFileRep.filter.searchfileano = p_oReq.filter.searchfileano;
                    oManageFileRep.filter.searchstatus = p_oReq.filter.searchstatus;
                    oManageFileRep.filter.searchexecdatefrom = p_oReq.filter.searchexecdatefrom;
                    oManageFileRep.filter.searchexecdateto = p_oReq.filter.searchexecdateto;
                    oManageFileRep.filter.searchamount1type = p_oReq.filter.searchamount1type;
                    oManageFileRep.filter.searchamount1 = p_oReq.filter.searchamount1;
                    oManageFileRep.filter.searchamount2type = p_oReq.filter.searchamount2type;
                    oManageFileRep.filter.searchamount2 = p_oReq.filter.searchamount2;
                }

                // Chargement
                rep.parentlist = new List<DTSCOMMONPAY.MANAGEFILE.ParentFile>();

                // ParentList fills the page into rep.parentlist and writes a count into indicator
                // through the ref parameter. That count becomes totalRecords, separate from the
                // number of rows on the current page, so a client can page through
                // pageSize/currentPage.
                int indicator = 0;
                MFILE.ParentList(ref indicator, ref rep.parentlist, oManageFileRep);

                rep.totalRecords = indicator;
            }
            catch (Exception e)
            {
                // Any failure in the permission check, MANAGEFILE setup or ParentList ends here.
                // parentlist may then be null or partly filled, depending on where the exception
                // was raised.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileParentList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// DETAIL FICHIER
        /// </summary>
        /// <param name="fileid"></param>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT", false)]
        public PayManageFileParentDataListRep PayManageFileParentDataList(string fileid, PayManageFileParentDataListReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileParentDataList method has been called");

            PayManageFileParentDataListRep rep = new PayManageFileParentDataListRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_ACCESSDET_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_ACCESSDET_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Profil utilisé
                string strProfileWidget = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYMANAGEFILE"].Profile;

                // The detail list builds MANAGEFILE the same way as the parent list, from the
                // PAYMANAGEFILE widget profile and initial catalog of the web workgroup.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE(m_objNavXmlWidget, strProfileWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["PAYMANAGEFILE"].InitCatalog, m_oLoggedUser.Code);
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Param
                DTSCOMMONPAY.MANAGEFILE.ParentFileDataParams oManageFileDataRep = new DTSCOMMONPAY.MANAGEFILE.ParentFileDataParams();
                // A null sortedColumn or sortOrder throws here, exactly as in the parent list, and
                // is returned as an error.
                oManageFileDataRep.sortedColumn = p_oReq.sortedColumn.ToUpper();
                oManageFileDataRep.sortOrder = p_oReq.sortOrder.ToUpper();
                oManageFileDataRep.pageSize = p_oReq.pageSize;
                oManageFileDataRep.currentPage = p_oReq.currentPage;
                // The file whose transaction lines are listed comes from the fileid argument of
                // the operation, not from the request body, and travels inside the parameter
                // object.
                oManageFileDataRep.fileid = fileid;

                oManageFileDataRep.filter = new DTSCOMMONPAY.MANAGEFILE.ParentFileDataFilter();
                // Only six search fields exist for lines: transaction, payor, account, execution
                // date range and linked file. A null request filter leaves them at their defaults.
                if (p_oReq.filter != null)
                {
                    oManageFileDataRep.filter.searchtrn = p_oReq.filter.searchtrn;
                    oManageFileDataRep.filter.searchpayor = p_oReq.filter.searchpayor;
                    oManageFileDataRep.filter.searchaccount = p_oReq.filter.searchaccount;
                    oManageFileDataRep.filter.searchexecdatefrom = p_oReq.filter.searchexecdatefrom;
                    oManageFileDataRep.filter.searchexecdateto = p_oReq.filter.searchexecdateto;
                    oManageFileDataRep.filter.searchlinkfile = p_oReq.filter.searchlinkfile;
                }

                // Chargement
                rep.parentdatalist = new List<DTSCOMMONPAY.MANAGEFILE.ParentFileData>();

                // indicator receives the total line count for this file from ParentDataList, while
                // parentdatalist holds only the requested page.
                int indicator = 0;
                MFILE.ParentDataList(ref indicator, ref rep.parentdatalist, oManageFileDataRep);

                rep.totalRecords = indicator;
            }
            catch (Exception e)
            {
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileParentDataList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// EDITION FICHIER
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT", false)]
        public PayManageFileEditionRep PayManageFileEdition(PayManageFileEditionReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileEdition method has been called");

            PayManageFileEditionRep rep = new PayManageFileEditionRep();
            rep.error = new Erreur();
            // The edition path is declared outside the try so the finally block can see it.
            // Starting it at "" means File.Exists is false if the permission check fails or
            // Edition throws, and then nothing is deleted.
            string strFileReturn = "";

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_EDITION_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_EDITION_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // The parameterless constructor is used here because edition only needs the
                // connection settings, not the widget profile or catalog.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Edition
                strFileReturn = MFILE.Edition(p_oReq.fileid, m_oLoggedUser.Workgroup);

                // Edition returns a file path for the given file and the user's workgroup. If no
                // file exists at that path, filecontent stays unset and the error object stays
                // untouched, so the caller sees an empty but successful reply.
                if (File.Exists(strFileReturn))
                {
                    // The single edition file is zipped by JsonHelpers.ZipInFile, which returns
                    // the zip's path. The zip bytes, not the raw edition, are base64-encoded into
                    // filecontent.
                    List<string> lstFileToZip = new List<string>() { strFileReturn };
                    string strZipFile = JsonHelpers.ZipInFile(lstFileToZip);

                    // Return file 64
                    byte[] arrBkFilePdf = File.ReadAllBytes(strZipFile);
                    rep.filecontent = Convert.ToBase64String(arrBkFilePdf);
                }
            }
            catch (Exception e)
            {
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileEdition error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }
            finally
            {
                // This cleanup runs after a normal return, a permission return or an exception.
                // The edition file is removed only when Debug is off, so in debug mode it stays on
                // disk for inspection.
                if (!Debug && File.Exists(strFileReturn))
                {
                    File.Delete(strFileReturn); // remove temp edition file
                }
            }

            return rep;
        }

        /// <summary>
        /// SORTIE DE FICHIER
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileDropOutRep PayManageFileDropOut(PayManageFileDropOutReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileDropOut method has been called");

            PayManageFileDropOutRep rep = new PayManageFileDropOutRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_DROPOUTFILE_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_DROPOUTFILE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Drop-out only needs the connection, so MANAGEFILE is built with its
                // parameterless constructor before the file id and cause from the request are
                // passed to DropOut.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Drop Out
                MFILE.DropOut(p_oReq.fileid, p_oReq.cause);
            }
            catch (Exception e)
            {
                // This catch does not return early. It falls through to the single return below,
                // which gives the same response as returning here.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileDropOut error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }

            return rep;
        }

        /// <summary>
        /// FIN DE TRAITEMENT
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileEndWorkFlowRep PayManageFileEndWorkFlow(PayManageFileEndWorkFlowReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileEndWorkFlow method has been called");

            PayManageFileEndWorkFlowRep rep = new PayManageFileEndWorkFlowRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_ENDWORKFLOW_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_ENDWORKFLOW_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Ending the workflow needs the connection settings plus the transport settings
                // set just below, all in place before EndWorkFlow is called.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // These transport settings are set only in the two end-of-workflow operations.
                // TransportWorkgroup is read from the entry of the logged user's workgroup rather
                // than m_strWebWorkgroup. TransportUser is the federated user's code, or an empty
                // string when no federated user is present.
                MFILE.HashSendFileCmd = HashSendFileCmd;
                MFILE.TransportWorkgroup = m_dicWidgetInfo[m_oLoggedUser.Workgroup].TransportWorkgroup;
                MFILE.TransportUser = (m_oFederatedUser != null ? m_oFederatedUser.Code : "");

                // EndWorkFlow
                MFILE.EndWorkFlow(p_oReq.fileid, m_oLoggedUser.Workgroup, AfBkfileRoot);
            }
            catch (Exception e)
            {
                // Errors from EndWorkFlow, which also receives the user's workgroup and
                // AfBkfileRoot, are reported through the error object like the other operations.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileEndWorkFlow error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// GENERATION DU FICHIER LIE
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageGenLinkFileRep PayManageGenLinkFile(PayManageGenLinkFileReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageGenLinkFile method has been called");

            PayManageGenLinkFileRep rep = new PayManageGenLinkFileRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_DELLINKFILE_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_DELLINKFILE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Liste des RowID
                List<DTSCOMMONPAY.MANAGEFILE.ParentFileDataId> lstParentFileData = new List<DTSCOMMONPAY.MANAGEFILE.ParentFileDataId>();
                // Each requested transaction becomes a ParentFileDataId. pos arrives as text and
                // goes through int.Parse, so a non-numeric or empty position throws a
                // FormatException, and a null trnlist throws, before GenLinkFile runs. In both
                // cases linkfileid is left unset.
                for (int i = 0; i < p_oReq.trnlist.Count; i++)
                {
                    DTSCOMMONPAY.MANAGEFILE.ParentFileDataId oParentFileData = new DTSCOMMONPAY.MANAGEFILE.ParentFileDataId();
                    oParentFileData.fileid = p_oReq.trnlist[i].fileid;
                    oParentFileData.position = int.Parse(p_oReq.trnlist[i].pos);
                    oParentFileData.hpnum = p_oReq.trnlist[i].hpnum;

                    // After the loop, the list is reordered by hpnum and then by position before
                    // generation. Two lines with the same hpnum and positions 7 and 2 reach
                    // GenLinkFile as 2 then 7, whatever order the client sent them in.
                    lstParentFileData.Add(oParentFileData);
                }

                // Tri par hpnum et par position
                lstParentFileData = lstParentFileData.OrderBy(o => o.hpnum).ThenBy(o => o.position).ToList();

                // Génération du fichier lié
                rep.linkfileid = MFILE.GenLinkFile(lstParentFileData);
            }
            catch (Exception e)
            {
                // As in drop-out, the catch falls through to the shared return. linkfileid is only
                // set when GenLinkFile completes without throwing.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageGenLinkFile error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }

            return rep;
        }

        /// <summary>
        /// Liste du fichier lié (Avec parentfileid et type fichier)
        /// </summary>
        /// <param name="fileid"></param>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        [SwaggerWcfTag("DTS - PAYMENT", false)]
        public PayManageFileChildListRep PayManageFileChildList(string fileid, PayManageFileChildListReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileChildList method has been called");

            PayManageFileChildListRep rep = new PayManageFileChildListRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_ACCESSLIST_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_ACCESSLIST_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Unlike the two parent-file lists, the child list builds MANAGEFILE without the
                // widget profile and catalog.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // Param
                DTSCOMMONPAY.MANAGEFILE.ChildFileParams oManageFileRep = new DTSCOMMONPAY.MANAGEFILE.ChildFileParams();
                // The request's sort column and order are upper-cased and, when null, throw as in
                // the other lists.
                oManageFileRep.sortedColumn = p_oReq.sortedColumn.ToUpper();
                oManageFileRep.sortOrder = p_oReq.sortOrder.ToUpper();
                oManageFileRep.pageSize = p_oReq.pageSize;
                oManageFileRep.currentPage = p_oReq.currentPage;

                oManageFileRep.filter = new DTSCOMMONPAY.MANAGEFILE.ChildFileFilter();
                // Child files can be filtered only by payor, account and execution date range.
                if (p_oReq.filter != null)
                {
                    oManageFileRep.filter.searchpayor = p_oReq.filter.searchpayor;
                    oManageFileRep.filter.searchaccount = p_oReq.filter.searchaccount;
                    oManageFileRep.filter.searchexecdatefrom = p_oReq.filter.searchexecdatefrom;
                    oManageFileRep.filter.searchexecdateto = p_oReq.filter.searchexecdateto;
                }

                // Chargement
                rep.childlist = new List<DTSCOMMONPAY.MANAGEFILE.ChildFile>();

                // The parent file id is passed to ChildList as a separate argument rather than
                // inside the parameter object. indicator comes back as the total number of child
                // rows, used for totalRecords.
                int indicator = 0;
                MFILE.ChildList(ref indicator, ref rep.childlist, oManageFileRep, fileid);

                rep.totalRecords = indicator;
            }
            catch (Exception e)
            {
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileChildList error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// SUPPRESSION DU FICHIER LIE
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileDelLinkFileRep PayManageFileDelLinkFile(PayManageFileDelLinkFileReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileDelLinkFile method has been called");

            PayManageFileDelLinkFileRep rep = new PayManageFileDelLinkFileRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_DELLINKFILE_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_DELLINKFILE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // Deletion needs only the connection settings. The linked file is named by the
                // fileid in the request.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // DelLinkFile
                MFILE.DelLinkFile(p_oReq.fileid);
            }
            catch (Exception e)
            {
                // The catch falls through to the shared return, so a failed deletion still yields
                // a response whose error carries the exception's HResult and message.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileDelLinkFile error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
            }

            return rep;
        }

        /// <summary>
        /// Fin de traitement du fichier lié
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileEndWorkFlowLinkFileRep PayManageFileEndWorkFlowLinkFile(PayManageFileEndWorkFlowLinkFileReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileEndWorkFlowLinkFile method has been called");

            PayManageFileEndWorkFlowLinkFileRep rep = new PayManageFileEndWorkFlowLinkFileRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_ENDWORKFLOW_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_ENDWORKFLOW_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // The linked-file variant mirrors PayManageFileEndWorkFlow: same right, same
                // connection setup and the same transport settings. It then calls
                // EndWorkFlowLinkFile with the user's workgroup and AfBkfileRoot.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // TransportWorkgroup comes from the logged user's workgroup entry, and
                // TransportUser falls back to an empty string when there is no federated user.
                MFILE.HashSendFileCmd = HashSendFileCmd;
                MFILE.TransportWorkgroup = m_dicWidgetInfo[m_oLoggedUser.Workgroup].TransportWorkgroup;
                MFILE.TransportUser = (m_oFederatedUser != null ? m_oFederatedUser.Code : "");

                // EndWorkFlow
                MFILE.EndWorkFlowLinkFile(p_oReq.fileid, m_oLoggedUser.Workgroup, AfBkfileRoot);
            }
            catch (Exception e)
            {
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileEndWorkFlowLinkFile error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }

        /// <summary>
        /// Modif info de paiement
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileModifDataRep PayManageFileModifData(PayManageFileModifDataReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileModifData method has been called");

            PayManageFileModifDataRep rep = new PayManageFileModifDataRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_MODDATAFILE_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_MODDATAFILE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // MANAGEFILE is built with connection settings only. The request values are then
                // passed to ModifData unchanged, without any parsing or validation at this level.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // ModifData
                MFILE.ModifData(p_oReq.fileid, p_oReq.pos, p_oReq.hpnum, p_oReq.dataurgt, p_oReq.datafees, p_oReq.datadateexec, p_oReq.dataecomotif);
            }
            catch (Exception e)
            {
                // Errors raised by ModifData, for example for an unknown line, come back through
                // the error object with their HResult and message.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileEndWorkFlowLinkFile error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }
            
            return rep;
        }

        /// <summary>
        /// Réinitialiser les données lié au compte IBAN et date execution
        /// </summary>
        /// <param name="p_oReq"></param>
        /// <returns></returns>
        public PayManageFileReinitDataRep PayManageFileReinitData(PayManageFileReinitDataReq p_oReq)
        {
            if (Debug) Console.WriteLine("PayManageFileReinitData method has been called");

            PayManageFileReinitDataRep rep = new PayManageFileReinitDataRep();
            rep.error = new Erreur();

            try
            {
                // PERMISSION
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_MANAGEFILE_MODDATAFILE_))
                {
                    rep.error.number = _RIGHT_MANAGEFILE_MODDATAFILE_;
                    rep.error.description = _PERMISSION_ERROR_MSG_;

                    return rep;
                }

                // The reset uses the same data-modification right and connection setup as
                // ModifData. It identifies the payment line by the same fileid, pos and hpnum
                // triple.
                ZALDALIN.MANAGEFILE MFILE = new ZALDALIN.MANAGEFILE();
                MFILE.DebugMode = Debug;
                if (m_oLoggedUser.IsOracleConnection())
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Oracle;
                }
                else
                {
                    MFILE.DsnFiType = (short)ZALDALIN.DsnType.Otherwise;
                }
                MFILE.DsnFi = m_oLoggedUser.ActiveConnection;

                // ReinitData
                MFILE.ReinitData(p_oReq.fileid, p_oReq.pos, p_oReq.hpnum);
            }
            catch (Exception e)
            {
                // A failed reset is reported through the error object rather than thrown to the
                // service layer.
                rep.error.number = e.HResult;
                rep.error.description = e.Message;

                if (Debug) Console.WriteLine("PayManageFileReinitData error : HResult = [" + e.HResult.ToString() + "] ,Message = [" + e.Message + "], StackTrace = [" + e.StackTrace + "]");
                return rep;
            }

            return rep;
        }
    }
}

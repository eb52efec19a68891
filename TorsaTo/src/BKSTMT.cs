/*
 * Serves the intraday bank-statement operations of the BKSTMT WCF service: balances at three
 * levels, transactions, transaction details, and reading and saving intraday options. Each method
 * builds a new INTRASTMT server object from the BKINTRADAY widget's profile and initial catalog
 * for the current web workgroup (m_dicWidgetInfo[m_strWebWorkgroup]). It then copies paging,
 * sorting and filter values from the request into an INTRASTMT parameter object and puts the
 * server's result into a reply object. All methods except IntradayOptionsGet first check a right
 * on m_oLoggedUser. List methods can also return origin, entity, bank and other filter lists,
 * shaped by the profile's model node in the m_objNavXmlWidget XML. No exception leaves a method: a
 * refused right or any failure is reported through the reply's error number and description.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using System.ServiceModel.Activation;
using System.Text;
using DevTrends.WCFDataAnnotations;    // WCF Data validation
using System.ComponentModel.DataAnnotations;
// SWAGGER
using SwaggerWcf.Attributes;
using UMAPILib;
using static UMAPILib.UmapiEnums;
using System.Xml.XPath;
using DALLEMEX;

namespace TorsaTo
{
    /// <summary>
    /// Start of WCF Service Implementation
    /// </summary>
    public partial class BKSTMT : IBKSTMT
    {
        #region INTRAGLOBALBALANCE
        /// <summary>
        /// Service method: IntradayConsolidatedBalancesList
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayConsolidatedBalancesListRep IntradayConsolidatedBalancesList(IntradayConsolidatedBalancesListReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayConsolidatedBalancesList method has been called");

            IntradayConsolidatedBalancesListRep oRep = new IntradayConsolidatedBalancesListRep();

            // The error object is created before the try, so every return path hands back a
            // non-null error: a refused right, a caught exception, or success. Its fields are only
            // written on refusal or failure.
            oRep.error = new Erreur();
            try
            {
                // The rights check sits inside the try, so an exception from IsAllowedTo is also
                // reported through the reply. On refusal, error.number is the right's own
                // constant, which lets the caller tell which right failed. No INTRASTMT object is
                // built and no query runs.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_CONSOLIDATED_BALANCES_))
                {
                    oRep.error.number = _RIGHT_INTRADAY_CONSOLIDATED_BALANCES_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);

                // A new INTRASTMT is built on every call from the workgroup's BKINTRADAY profile
                // and catalog, so no server object is shared between calls. Only this service's
                // Debug setting is passed on to it.
                oINTRASTMT.Debug = Debug;

                // Paging and sort values go to the server exactly as received; this method neither
                // checks nor defaults them.
                INTRASTMT.sqlparamsbal oSqlParams = new INTRASTMT.sqlparamsbal();
                oSqlParams.sortedColumn = p_oReq.sortedColumn;
                oSqlParams.sortOrder = p_oReq.sortOrder;
                oSqlParams.pageSize = p_oReq.pageSize;
                oSqlParams.currentPage = p_oReq.currentPage;
                // A filter object is always allocated, so the server never receives a null filter.
                // When the request has no filter, this empty sqlfilterbal is sent unchanged.
                oSqlParams.filter = new INTRASTMT.sqlfilterbal();

                if (p_oReq.filter != null)
                {
                    // The consolidated query copies group but not entity, and it maps the
                    // request's libbank into the server filter's description field.
                    oSqlParams.filter.origin = p_oReq.filter.origin;
                    oSqlParams.filter.bank = p_oReq.filter.bank;
                    oSqlParams.filter.group = p_oReq.filter.group;
                    oSqlParams.filter.creditindicator = p_oReq.filter.creditindicator;
                    oSqlParams.filter.account = p_oReq.filter.account;
                    oSqlParams.filter.accountcurr = p_oReq.filter.accountcurr;
                    // Exact account matching is always off for balance queries. Only
                    // IntradayTransactionsList takes this flag from the request.
                    oSqlParams.filter.bMatchExactAccount = false;
                    oSqlParams.filter.description = p_oReq.filter.libbank;
                }
                // bGetCount is copied outside the null check, so it applies even when the request
                // has no filter.
                oSqlParams.bGetCount = p_oReq.bGetCount;

                // totalRecords is passed by ref, so the server writes the record count straight
                // into the reply. The C# ref rule means it must be a field, not a property. The
                // balances are fetched before the filter lists, so if a list call later throws,
                // the reply carries both the balances and the error.
                oRep.accountbalancelist = oINTRASTMT.IntradayConsolidatedBalancesList(m_oLoggedUser, oSqlParams, ref oRep.totalRecords);

                // The profile is placed in the XPath as a quoted literal to find the BKINTRADAY
                // model for this profile. If no model matches, oNavNode is null and, for any
                // profile other than SELFWORKING, originlist is left unassigned.
                XPathNavigator oNavNode = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + strProfile + "']");

                // The filter lists are built only when the caller asks for them; otherwise only
                // the data and the count are returned.
                if (p_oReq.bGetFiltersList)
                {
                    // The SELFWORKING profile always gets the origin list, without reading the
                    // widget XML.
                    if (strProfile == "SELFWORKING")
                    {
                        oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (oNavNode != null)
                    {
                        // XPathNavigator.ToString returns the node's string value, so this is an
                        // exact, case-sensitive comparison of the display/origin text with
                        // "false". Only that exact text makes originlist explicitly null; any
                        // other text loads the list.
                        if (oNavNode.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    // The entity and bank lists come from AdditionalList with the codes shown. The
                    // group list is added only in this consolidated reply.
                    oRep.entitylist = oINTRASTMT.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1);
                    oRep.grouplist = oINTRASTMT.GroupList(m_oLoggedUser);
                }

            }
            catch (Exception ex)
            {
                // Any exception becomes the error number (its HResult) and the message. The stack
                // trace is written to the console only when Debug is set.
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayConsolidatedBalancesList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                // The return inside the catch and the one after the try return the same reply
                // object, so both paths give the caller the same shape.
                return oRep;
            }
            return oRep;
        }
        #endregion

        #region INTRABANKBALANCE
        /// <summary>
        /// Service method: IntradayBankBalancesList
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayBankBalancesListRep IntradayBankBalancesList(IntradayBankBalancesListReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayBankBalancesList method has been called");

            IntradayBankBalancesListRep oRep = new IntradayBankBalancesListRep();

            oRep.error = new Erreur();
            try
            {
                // This method checks the same right as IntradayBalancesList, so a refusal here
                // reports that shared right number.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_BALANCES_))
                {
                    oRep.error.number = _RIGHT_INTRADAY_BALANCES_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);

                oINTRASTMT.Debug = Debug;

                INTRASTMT.sqlparamsbal oSqlParams = new INTRASTMT.sqlparamsbal();
                oSqlParams.sortedColumn = p_oReq.sortedColumn;
                oSqlParams.sortOrder = p_oReq.sortOrder;
                oSqlParams.pageSize = p_oReq.pageSize;
                oSqlParams.currentPage = p_oReq.currentPage;
                oSqlParams.filter = new INTRASTMT.sqlfilterbal();

                if (p_oReq.filter != null)
                {
                    // The bank-level query copies neither entity nor group; libbank again fills
                    // description.
                    oSqlParams.filter.origin = p_oReq.filter.origin;
                    oSqlParams.filter.bank = p_oReq.filter.bank;
                    oSqlParams.filter.creditindicator = p_oReq.filter.creditindicator;
                    oSqlParams.filter.account = p_oReq.filter.account;
                    oSqlParams.filter.accountcurr = p_oReq.filter.accountcurr;
                    oSqlParams.filter.bMatchExactAccount = false;
                    oSqlParams.filter.description = p_oReq.filter.libbank;
                }
                oSqlParams.bGetCount = p_oReq.bGetCount;

                // totalRecords is filled by ref as in the consolidated method, and the query again
                // runs before the filter lists.
                oRep.accountbalancelist = oINTRASTMT.IntradayBankBalancesList(m_oLoggedUser, oSqlParams, ref oRep.totalRecords);

                XPathNavigator oNavNode = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + strProfile + "']");

                // The same origin, entity and bank logic as the consolidated method applies here,
                // but no group list is returned.
                if (p_oReq.bGetFiltersList)
                {
                    if (strProfile == "SELFWORKING")
                    {
                        oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (oNavNode != null)
                    {
                        if (oNavNode.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    oRep.entitylist = oINTRASTMT.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1);
                }

            }
            catch (Exception ex)
            {
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayBankBalancesList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion

        #region INTRABALANCE
        /// <summary>
        /// Service method: IntradayBalancesList
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayBalancesListRep IntradayBalancesList(IntradayBalancesListReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayBalancesList method has been called");

            IntradayBalancesListRep oRep = new IntradayBalancesListRep();

            oRep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_BALANCES_))
                {
                    oRep.error.number = _RIGHT_INTRADAY_BALANCES_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);

                oINTRASTMT.Debug = Debug;

                INTRASTMT.sqlparamsbal oSqlParams = new INTRASTMT.sqlparamsbal();
                oSqlParams.sortedColumn = p_oReq.sortedColumn;
                oSqlParams.sortOrder = p_oReq.sortOrder;
                oSqlParams.pageSize = p_oReq.pageSize;
                oSqlParams.currentPage = p_oReq.currentPage;
                oSqlParams.filter = new INTRASTMT.sqlfilterbal();

                if (p_oReq.filter != null)
                {
                    oSqlParams.filter.origin = p_oReq.filter.origin;
                    // This is the only balance method that copies both entity and group. Its
                    // description comes from libaccount rather than libbank.
                    oSqlParams.filter.entity = p_oReq.filter.entity;
                    oSqlParams.filter.bank = p_oReq.filter.bank;
                    oSqlParams.filter.group = p_oReq.filter.group;
                    oSqlParams.filter.creditindicator = p_oReq.filter.creditindicator;
                    oSqlParams.filter.account = p_oReq.filter.account;
                    oSqlParams.filter.accountcurr = p_oReq.filter.accountcurr;
                    oSqlParams.filter.bMatchExactAccount = false;
                    oSqlParams.filter.description = p_oReq.filter.libaccount;
                }
                oSqlParams.bGetCount = p_oReq.bGetCount;

                // totalRecords is filled by ref; a failure in the filter lists below still leaves
                // these balances in the reply.
                oRep.accountbalancelist = oINTRASTMT.IntradayBalancesList(m_oLoggedUser, oSqlParams, ref oRep.totalRecords);

                XPathNavigator oNavNode = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + strProfile + "']");

                if (p_oReq.bGetFiltersList)
                {
                    if (strProfile == "SELFWORKING")
                    {
                        oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (oNavNode != null)
                    {
                        if (oNavNode.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    oRep.entitylist = oINTRASTMT.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1);
                }

            }
            catch (Exception ex)
            {
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayBalancesList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion

        #region INTRASTMT
        /// <summary>
        /// Service method: IntradayTransactionsList
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayTransactionsListRep IntradayTransactionsList(IntradayTransactionsListReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayTransactionsList method has been called");

            IntradayTransactionsListRep oRep = new IntradayTransactionsListRep();

            oRep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_TRANSACTIONS_))
                {
                    oRep.error.number = _RIGHT_INTRADAY_TRANSACTIONS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);
                // strProfile is read above but the constructor repeats the dictionary lookup; both
                // give the same profile, which the XPath below uses.
                oINTRASTMT.Debug = Debug;

                // Transactions use their own parameter and filter types (sqlparamstrn and
                // sqlfiltertrn), which carry many more search fields than the balance filters.
                INTRASTMT.sqlparamstrn oSqlParams = new INTRASTMT.sqlparamstrn();
                oSqlParams.sortedColumn = p_oReq.sortedColumn;
                oSqlParams.sortOrder = p_oReq.sortOrder;
                oSqlParams.pageSize = p_oReq.pageSize;
                oSqlParams.currentPage = p_oReq.currentPage;
                oSqlParams.filter = new INTRASTMT.sqlfiltertrn();

                if (p_oReq.filter != null)
                {
                    oSqlParams.filter.origin = p_oReq.filter.origin;
                    oSqlParams.filter.entity = p_oReq.filter.entity;
                    oSqlParams.filter.bank = p_oReq.filter.bank;
                    oSqlParams.filter.creditindicator = p_oReq.filter.creditindicator;
                    oSqlParams.filter.type = p_oReq.filter.type;
                    oSqlParams.filter.account = p_oReq.filter.account;
                    oSqlParams.filter.accountcurr = p_oReq.filter.accountcurr;
                    // Unlike the balance methods, exact account matching comes from the caller
                    // here.
                    oSqlParams.filter.bMatchExactAccount = p_oReq.filter.bMatchExactAccount;
                    oSqlParams.filter.libbank = p_oReq.filter.libbank;
                    // Date ranges, and each amount given as a type plus a value (two slots for
                    // each of the statement, transaction, instructed and counter amounts), are
                    // copied unchanged. This method does no ordering or completeness checks.
                    oSqlParams.filter.searchbookingdatefrom = p_oReq.filter.searchbookingdatefrom;
                    oSqlParams.filter.searchbookingdateto = p_oReq.filter.searchbookingdateto;
                    oSqlParams.filter.searchvaluedatefrom = p_oReq.filter.searchvaluedatefrom;
                    oSqlParams.filter.searchvaluedateto = p_oReq.filter.searchvaluedateto;
                    oSqlParams.filter.searchamount1type = p_oReq.filter.searchamount1type;
                    oSqlParams.filter.searchamount1 = p_oReq.filter.searchamount1;
                    oSqlParams.filter.searchamount2type = p_oReq.filter.searchamount2type;
                    oSqlParams.filter.searchamount2 = p_oReq.filter.searchamount2;
                    oSqlParams.filter.searchdescription = p_oReq.filter.searchdescription;
                    oSqlParams.filter.searchreference = p_oReq.filter.searchreference;
                    oSqlParams.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    oSqlParams.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    oSqlParams.filter.searchendid = p_oReq.filter.searchendid;
                    oSqlParams.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    oSqlParams.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    oSqlParams.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    oSqlParams.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    oSqlParams.filter.searchdebname = p_oReq.filter.searchdebname;
                    oSqlParams.filter.searchcredname = p_oReq.filter.searchcredname;
                    oSqlParams.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    oSqlParams.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    oSqlParams.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    oSqlParams.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    oSqlParams.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    oSqlParams.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    oSqlParams.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    oSqlParams.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    oSqlParams.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    oSqlParams.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    oSqlParams.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    oSqlParams.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    oSqlParams.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    oSqlParams.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    oSqlParams.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }
                oSqlParams.bGetCount = p_oReq.bGetCount;

                // The result goes into accounttransactionlist, and the count is written by ref
                // into totalRecords.
                oRep.accounttransactionlist = oINTRASTMT.IntradayTransactionList(m_oLoggedUser, oSqlParams, ref oRep.totalRecords);

                XPathNavigator oNavNode = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + strProfile + "']");

                if (p_oReq.bGetFiltersList)
                {
                    if (strProfile == "SELFWORKING")
                    {
                        oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (oNavNode != null)
                    {
                        if (oNavNode.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }

                    oRep.entitylist = oINTRASTMT.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1);
                    // The code passed to GetCcyList depends on the user's Lang: "0C" gives 1036,
                    // "0A" gives 1034, and any other value gives 1033. For example, Lang "0A"
                    // selects 1034.
                    oRep.currencylist = new DTSCOMMONPAY.SERVEROBRLib.Currency().GetCcyList((m_oLoggedUser.Lang == "0C" ? 1036 : (m_oLoggedUser.Lang == "0A" ? 1034 : 1033)));
                    string strInstallPath = "";
                    // The install folder comes from the INSTALLPATH value of a local-machine
                    // registry key. If the key is absent, strInstallPath stays empty and the next
                    // lines run on the empty string.
                    Microsoft.Win32.RegistryKey oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                    if (oReg != null)
                    {
                        strInstallPath = oReg.GetValue("INSTALLPATH").ToString();
                        oReg.Close();
                    }
                    // A trailing backslash is added when the path does not end with one. For
                    // example, "D:\App" becomes "D:\App\", and the JSON file name is appended to
                    // that.
                    if (string.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), @"\") != 0) strInstallPath = strInstallPath + @"\";
                    // types holds the raw JSON text of the file as a string; it is not parsed
                    // here. A missing or unreadable file throws, and the catch reports it.
                    oRep.types = System.IO.File.ReadAllText(strInstallPath + @"\dts_cibdesc.json");
                }

            }
            catch (Exception ex)
            {
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayTransactionsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion

        #region INTRADETAILS
        /// <summary>
        /// Service method: IntradayDetailsList
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayDetailsListRep IntradayDetailsList(IntradayDetailsListReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayDetailsList method has been called");

            IntradayDetailsListRep oRep = new IntradayDetailsListRep();

            oRep.error = new Erreur();
            try
            {
                // Details are guarded by their own right, separate from the transaction and
                // balance rights.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_DETAILS_))
                {
                    oRep.error.number = _RIGHT_INTRADAY_DETAILS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);
                // A new server object is built for each call, as elsewhere. This method reads no
                // profile-specific XML and builds no filter lists.
                oINTRASTMT.Debug = Debug;

                INTRASTMT.sqlparamsdet oSqlParams = new INTRASTMT.sqlparamsdet();
                oSqlParams.sortedColumn = p_oReq.sortedColumn;
                oSqlParams.sortOrder = p_oReq.sortOrder;
                oSqlParams.pageSize = p_oReq.pageSize;
                oSqlParams.currentPage = p_oReq.currentPage;
                // The details filter is keyed by identry rather than by origin, entity, bank or
                // account. Its search fields match the transaction search fields above, without
                // the date ranges.
                oSqlParams.filter = new INTRASTMT.sqlfilterdet();

                if (p_oReq.filter != null)
                {
                    oSqlParams.filter.identry = p_oReq.filter.identry;
                    oSqlParams.filter.type = p_oReq.filter.type;
                    oSqlParams.filter.searchdescription = p_oReq.filter.searchdescription;
                    oSqlParams.filter.searchreference = p_oReq.filter.searchreference;
                    oSqlParams.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    oSqlParams.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    oSqlParams.filter.searchendid = p_oReq.filter.searchendid;
                    oSqlParams.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    oSqlParams.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    oSqlParams.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    oSqlParams.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    oSqlParams.filter.searchdebname = p_oReq.filter.searchdebname;
                    oSqlParams.filter.searchcredname = p_oReq.filter.searchcredname;
                    oSqlParams.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    oSqlParams.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    oSqlParams.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    oSqlParams.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    oSqlParams.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    oSqlParams.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    oSqlParams.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    oSqlParams.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    oSqlParams.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    oSqlParams.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    oSqlParams.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    oSqlParams.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    oSqlParams.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    oSqlParams.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    oSqlParams.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }
                oSqlParams.bGetCount = p_oReq.bGetCount;

                // The detail rows go into accountdetaillist, and the count is written by ref into
                // totalRecords.
                oRep.accountdetaillist = oINTRASTMT.IntradayDetailList(m_oLoggedUser, oSqlParams, ref oRep.totalRecords);
            }
            catch (Exception ex)
            {
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayDetailsList error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion

        #region INTRAOPTIONS
        /// <summary>
        /// Service method: IntradayOptionsGet
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayOptionsGetRep IntradayOptionsGet()
        {
            // This method takes no request, so the entity and bank lists are always returned
            // rather than depending on a bGetFiltersList flag.
            if (Debug) Console.WriteLine("IntradayOptionsGet method has been called");

            IntradayOptionsGetRep oRep = new IntradayOptionsGetRep();

            oRep.error = new Erreur();
            try
            {
                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);

                oINTRASTMT.Debug = Debug;
                // The server fills the reply's options field by ref, using the logged-in user.
                oINTRASTMT.IntradayOptionsGet(m_oLoggedUser, ref oRep.options);

                if (strProfile == "SELFWORKING")
                {
                    oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                }
                else
                {
                    XPathNavigator oNavNode = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKINTRADAY']/model[@m = '" + strProfile + "']");

                    if (oNavNode != null)
                    {
                        if (oNavNode.SelectSingleNode("display/copyrights").ToString() == "false") oRep.copyrights = false;
                        if (oNavNode.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }
                }

                // The entity and bank lists are filled after the origin decision. An exception
                // from them still returns the options that were already read.
                oRep.entitylist = oINTRASTMT.AdditionalList(m_oLoggedUser, 2);
                oRep.banklist = oINTRASTMT.AdditionalList(m_oLoggedUser, 1);
                string strInstallPath = "";
                // The install path is resolved the same way as in IntradayTransactionsList, so
                // both replies load the same JSON descriptor file into types.
                Microsoft.Win32.RegistryKey oReg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                if (oReg != null)
                {
                    strInstallPath = oReg.GetValue("INSTALLPATH").ToString();
                    oReg.Close();
                }
                if (string.Compare(strInstallPath.Substring(strInstallPath.Length - 1, 1), @"\") != 0) strInstallPath = strInstallPath + @"\";
                oRep.types = System.IO.File.ReadAllText(strInstallPath + @"\dts_cibdesc.json");
            }
            catch (Exception ex)
            {
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayOptionsGet error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Service method: IntradayOptionsSave
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public IntradayOptionsSaveRep IntradayOptionsSave(IntradayOptionsSaveReq p_oReq)
        {
            if (Debug) Console.WriteLine("IntradayOptionsSave method has been called");

            IntradayOptionsSaveRep oRep = new IntradayOptionsSaveRep();

            oRep.error = new Erreur();

            // The audit label is resolved before the try so that both the permission-denied log
            // and the exception log can use it, and it is written in m_oAuditLang rather than the
            // user's language.
            string strActionType = UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtacc.OptionsSave", m_oAuditLang);
            try
            {
                // This is the only method that writes a refused right to the intraday statement
                // audit. The log entry is the localized action label followed by the permission
                // message.
                if (!m_oLoggedUser.IsAllowedTo((UmapiFunctionsEnum)_RIGHT_INTRADAY_OPTIONS_))
                {
                    m_oLoggedUser.StmtIntraAudit.AddStmtintraErrorLog(string.Format("{0} : {1}", strActionType, _PERMISSION_ERROR_MSG_));
                    oRep.error.number = _RIGHT_INTRADAY_OPTIONS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // Profile
                string strProfile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile;

                // Server
                INTRASTMT oINTRASTMT = new INTRASTMT(m_objNavXmlWidget, strProfile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser);

                oINTRASTMT.Debug = Debug;
                // Each request option is copied into a new INTRASTMT.IntradayOption, keeping the
                // request order. A null options list throws inside the try and ends in the catch's
                // audit and error path.
                System.Collections.Generic.List<INTRASTMT.IntradayOption> options = new System.Collections.Generic.List<INTRASTMT.IntradayOption>();
                p_oReq.options.ForEach(opt =>
                {
                    INTRASTMT.IntradayOption op = new INTRASTMT.IntradayOption();
                    op.name = opt.name;
                    op.value = opt.value;
                    options.Add(op);
                });
                // The info audit entry is written only after IntradayOptionsSave returns. If the
                // save throws, no info entry is logged; the catch writes an error entry instead.
                oINTRASTMT.IntradayOptionsSave(m_oLoggedUser, options);
                m_oLoggedUser.StmtIntraAudit.AddStmtintraInfoLog(strActionType);
            }
            catch (Exception ex)
            {
                // The failure audit records only the exception message, without the action label
                // used for the permission refusal.
                m_oLoggedUser.StmtIntraAudit.AddStmtintraErrorLog(ex.Message);
                oRep.error.number = ex.HResult;
                oRep.error.description = ex.Message;
                if (Debug) Console.WriteLine("IntradayOptionsSave error : HResult = [" + ex.HResult + "] ,Message = [" + ex.Message + "], StackTrace = [" + ex.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion

    } // Class BKSTMT
}

/*
 * Serves the bank-statement account calls of the service: balance lists and history, manual
 * balance corrections, transaction and detail lists, and reading and saving account options. Each
 * call first creates a reply whose error object is filled instead of throwing, and most calls then
 * check a right of the logged user. It then builds an AccountSts object from the BKACCOUNT widget
 * settings of the current web workgroup, copies request fields into a parameter object and hands
 * them to AccountSts. The calls share the logged user, the widget dictionary, the widget XML
 * navigator, the audit language and the Debug flag. Corrections and option saves also write info
 * or error entries to the user's statement audit log.
 */
using SwaggerWcf.Attributes;
using System;
using System.Collections.Generic;
using System.Xml.XPath;
using UMAPILib;
using AccountSts = DALLEMEX.ACCTSTMT;
namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        #region Fonctions Account

        /// <summary>
        /// Returns one page of account balances. A balancetype of "0" selects the
        /// _RIGHT_ACCOUNT_BALANCES_ right and passes true as the balance flag to the data call. Any
        /// other value selects the _VAL_ right and passes false. When bGetFiltersList is set, the
        /// reply also gets the origin, entity and bank lists.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountBalancesListRep AccountBalancesList(AccountBalancesListReq p_oReq)
        {
            // Traces go only to the console, and only when Debug is on.
            if (Debug)
                Console.WriteLine("AccountBalancesList method has been called");

            // The error object is created before any check, so every return path hands back a
            // reply whose error can be read.
            AccountBalancesListRep oRep = new AccountBalancesListRep();
            oRep.error = new Erreur();

            // Everything that can fail runs inside this try, so exceptions from lookups or data
            // access reach the client as reply errors rather than as service faults.
            try
            {
                //SOFT-5299 la fonction dépend du type de poste choisi 
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCES_ : _RIGHT_ACCOUNT_BALANCES_VAL_)))
                {
                    // The number returned is the right that was checked, so the client can tell
                    // which permission is missing. For example, a balancetype of "0" reports
                    // _RIGHT_ACCOUNT_BALANCES_.
                    oRep.error.number = (p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCES_ : _RIGHT_ACCOUNT_BALANCES_VAL_);
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    // This early return skips all data access, so only the error is set in the
                    // reply.
                    return oRep;
                }

                // The profile of the BKACCOUNT widget for this workgroup drives both the
                // AccountSts object and the origin-list choice further down.
                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;

                // A new AccountSts is built on each call from the widget XML, the profile, the
                // init catalog and the logged user. No instance is kept between calls.
                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, widget_profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                // Copying Debug lets the data layer trace whenever the service does.
                oAccount.Debug = Debug;

                // Sorting and paging values are copied from the request without any check here.
                AccountSts.sqlparamsbal sqlparams = new AccountSts.sqlparamsbal();
                sqlparams.sortedColumn = p_oReq.sortedColumn;
                sqlparams.sortOrder = p_oReq.sortOrder;
                sqlparams.pageSize = p_oReq.pageSize;
                sqlparams.currentPage = p_oReq.currentPage;
                // A filter object is always created, so AccountSts gets one even when the request
                // has none. Its fields then keep their defaults.
                sqlparams.filter = new AccountSts.sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    sqlparams.filter.origin = p_oReq.filter.origin;
                    sqlparams.filter.entity = p_oReq.filter.entity;
                    sqlparams.filter.bank = p_oReq.filter.bank;
                    sqlparams.filter.group = p_oReq.filter.group;
                    sqlparams.filter.creditindicator = p_oReq.filter.creditindicator;
                    sqlparams.filter.account = p_oReq.filter.account;
                    sqlparams.filter.accountcurr = p_oReq.filter.accountcurr;
                    sqlparams.filter.bMatchExactAccount = false; // always false here - change only in correction dialog or direct request
                    // The request's libaccount field is passed on as the filter's description.
                    sqlparams.filter.description = p_oReq.filter.libaccount;
                    // Only the upper date bound is used for the current balance list. The history
                    // call takes both bounds.
                    sqlparams.filter.searchdateto = p_oReq.filter.searchdateto;
                }
                // bGetCount tells the data call whether to compute the total. The total is written
                // into totalRecords through the ref argument below.
                sqlparams.bGetCount = p_oReq.bGetCount;

                // oRep.totalRecords is passed by ref, so the data call fills the reply's count
                // directly. The ternary maps balancetype "0" to true and every other value to
                // false, and useintradays is passed through unchanged.
                oRep.accountbalancelist = oAccount.AccountBalancesList(m_oLoggedUser, sqlparams, ref oRep.totalRecords, (p_oReq.filter.balancetype == "0" ? true : false), p_oReq.filter.useintradays);

                // Looks up the model element whose m attribute equals the profile. If no model
                // matches, oNavWidget is null and the origin list is left unset, unless the
                // profile is SELFWORKING.
                XPathNavigator oNavWidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + widget_profile + "']");

                // Filter lists are built only on request. Without the flag, the reply carries only
                // the page of balances and the count.
                if (p_oReq.bGetFiltersList)
                {
                    // The SELFWORKING profile always gets the origin list and never reads the XML
                    // display setting.
                    if(widget_profile == "SELFWORKING") {
                        oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                    } else if (oNavWidget != null) {
                        // XPathNavigator.ToString returns the node's string value. The comparison
                        // is case-sensitive: only the exact text "false" leaves originlist null,
                        // and any other text loads it.
                        if (oNavWidget.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                        }

                    }

                    // The entity and bank lists are loaded whatever the profile or XML setting.
                    oRep.entitylist = oAccount.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oAccount.AdditionalList(m_oLoggedUser, 1);
                }
            }
            catch (Exception excp)
            {
                // The exception's HResult and Message become the reply error. Any reply fields
                // filled before the exception stay in place, for example the balance page when a
                // filter-list call fails.
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountBalancesList error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Returns one page of balance history for an account. It uses the same balancetype mapping
        /// as the list, with the _RIGHT_ACCOUNT_HISTO_ rights. Unlike the list, it copies no sort
        /// fields and never builds filter lists.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountBalancesHistoRep AccountBalancesHisto(AccountBalancesHistoReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("AccountBalancesHisto method has been called");

            AccountBalancesHistoRep oRep = new AccountBalancesHistoRep();
            oRep.error = new Erreur();

            try
            {
                //SOFT-5299 la fonction dépend du type de poste choisi 
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)(p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_HISTO_ : _RIGHT_ACCOUNT_HISTO_VAL_)))
                {
                    // As with the list, the error number is the history right that was checked for
                    // this balancetype.
                    oRep.error.number = (p_oReq.filter.balancetype == "0" ? _RIGHT_ACCOUNT_HISTO_ : _RIGHT_ACCOUNT_HISTO_VAL_);
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The AccountSts object is set up the same way as for the current balance list.
                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;

                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, widget_profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                AccountSts.sqlparamsbal sqlparams = new AccountSts.sqlparamsbal();
                // Only paging is copied. sortedColumn and sortOrder keep whatever defaults
                // sqlparamsbal gives them.
                sqlparams.pageSize = p_oReq.pageSize;
                sqlparams.currentPage = p_oReq.currentPage;
                sqlparams.filter = new AccountSts.sqlfilterbal();
                if (p_oReq.filter != null)
                {
                    // The history filter narrows by origin, account and currency, plus a date
                    // range and a closing-balance range.
                    sqlparams.filter.origin = p_oReq.filter.origin;
                    sqlparams.filter.account = p_oReq.filter.account;
                    sqlparams.filter.accountcurr = p_oReq.filter.accountcurr;
                    sqlparams.filter.searchdatefrom = p_oReq.filter.searchdatefrom;
                    sqlparams.filter.searchdateto = p_oReq.filter.searchdateto;
                    // The closing-balance bounds are copied as given. No check is made here that
                    // the lower bound is below the upper one.
                    sqlparams.filter.searchclosbalto = p_oReq.filter.searchclosbalto;
                    sqlparams.filter.searchclosbalfrom = p_oReq.filter.searchclosbalfrom;
                }
                sqlparams.bGetCount = p_oReq.bGetCount;

                // The history data call gets the same true/false balance flag and useintradays
                // value as the list call.
                oRep.accountbalancelist = oAccount.AccountBalancesHisto(m_oLoggedUser, sqlparams, ref oRep.totalRecords, (p_oReq.filter.balancetype == "0" ? true : false), p_oReq.filter.useintradays);

                XPathNavigator oNavWidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + widget_profile + "']");
            }
            catch (Exception excp)
            {
                // Errors are returned in the reply, not thrown, as in the other calls.
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountBalancesHisto error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Records a manual balance correction for one account. The steps run in order: build the
        /// audit text, check the right, confirm that the origin, account and currency name exactly
        /// one account, apply the correction, and log success. Each failure inside the try writes
        /// an error audit entry before the reply is returned.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountBalancesCorrectRep AccountBalancesCorrect(AccountBalancesCorrectReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("AccountBalancesCorrect method has been called");

            AccountBalancesCorrectRep oRep = new AccountBalancesCorrectRep();
            oRep.error = new Erreur();

            // The currency is looked up in the list for the user's language. The language maps as
            // follows: "0C" gives 1036, "0A" gives 1034, and anything else gives 1033. If no code
            // matches the request currency, ccy is null.
            DTSCOMMONPAY.SERVEROBRLib.Currency ccylib = new DTSCOMMONPAY.SERVEROBRLib.Currency();
            DTSCOMMONPAY.SERVEROBRLib.Ccy ccy = ccylib.GetCcyList(m_oLoggedUser.Lang == "0C" ? 1036 : m_oLoggedUser.Lang == "0A" ? 1034 : 1033).Find(c => c.Code == p_oReq.accountcurr);
            // The resource key depends on balancetype, and the text is read in the audit language.
            // The label then serves as a format string that receives the date, the amount and the
            // currency.
            var updatelabel = UMAPILib.UMAPIException.resourceManager.GetString(p_oReq.balancetype == "0" ? "Audit.Bkstmt.Stmtacc.BalanceCorrect" : "Audit.Bkstmt.Stmtacc.AvailableBalanceCorrect", m_oAuditLang);
            // The audit message is built first in the try block, so the permission-denied entries
            // and the success entry all carry the same text. The date must be in "yyyy-MM-dd"
            // form, and the amount is formatted with the currency's number of decimals. For
            // example, with NbDec 3 the format is "N3" and 1234.5 is shown as 1,234.500. If the
            // currency is not found, 2 decimals are used.
            try
            {
                // ParseExact throws a FormatException for any trndate not in the exact pattern.
                // The catch below then audits the message and returns it as the error.
                string strOpeMsg = string.Format(updatelabel, System.DateTime.ParseExact(p_oReq.trndate, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture).ToString("d", m_oAuditLang),
                    p_oReq.trnamount.ToString(string.Format("N{0}", ccy != null ? ccy.NbDec : 2), m_oAuditLang), p_oReq.accountcurr);

                //SOFT-5299 la fonction dépend du type de poste choisi 
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)(p_oReq.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCE_CORRECT_ : _RIGHT_ACCOUNT_BALANCE_CORRECT_VAL_)))
                {
                    // The audit entry joins the operation text and the permission message, so the
                    // log shows what was attempted and why it was refused.
                    m_oLoggedUser.StmtAccAudit.AddStmtaccErrorLog(string.Format("{0} : {1}", strOpeMsg, _PERMISSION_ERROR_MSG_));
                    oRep.error.number = (p_oReq.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCE_CORRECT_ : _RIGHT_ACCOUNT_BALANCE_CORRECT_VAL_);
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                //SOFT-6282 check exact correspondace de la route/compte/devise
                AccountSts.sqlparamsbal checkparams = new AccountSts.sqlparamsbal();
                // This check reuses AccountBalancesList with exact account matching, a one-row
                // page and no count. It confirms that origin, account and currency identify a
                // single account among those returned for the logged user. Sorting by ACCOUNT
                // ascending only fixes the row order.
                checkparams.sortedColumn = "ACCOUNT";
                checkparams.sortOrder = "ASC";
                checkparams.pageSize = 1;
                checkparams.currentPage = 1;
                checkparams.filter = new AccountSts.sqlfilterbal();
                checkparams.filter.origin = p_oReq.origin;
                checkparams.filter.account = p_oReq.account;
                checkparams.filter.accountcurr = p_oReq.accountcurr;
                checkparams.filter.bMatchExactAccount = true;
                int testrecords = 0;
                checkparams.bGetCount = false;
                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, widget_profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;
                // useintradays is forced to false for the check, while the balance flag follows
                // balancetype as in the other calls.
                var Accounts = oAccount.AccountBalancesList(m_oLoggedUser, checkparams, ref testrecords, (p_oReq.balancetype == "0" ? true : false), false);
                // Only a list with exactly one entry yields an account. A null list, an empty list
                // and a list of two or more all produce null.
                AccountSts.AccountBalance AccountFound = Accounts != null && Accounts.Count == 1 ? Accounts[0] : null;

                //Aucun résultat ou plusieurs = contrôle raté !
                if (AccountFound == null)
                {
                    // A failed match is audited and reported with the data-permission message. The
                    // error number is still the correction right for this balancetype.
                    m_oLoggedUser.StmtAccAudit.AddStmtaccErrorLog(string.Format("{0} : {1}", strOpeMsg, _DATA_PERMISSION_ERROR_MSG_));
                    oRep.error.number = (p_oReq.balancetype == "0" ? _RIGHT_ACCOUNT_BALANCE_CORRECT_ : _RIGHT_ACCOUNT_BALANCE_CORRECT_VAL_);
                    oRep.error.description = _DATA_PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The correction is applied with the request's own origin, account, currency,
                // date, amount and description. The balance flag is true only for balancetype "0".
                oAccount.AccountBalancesCorrect(m_oLoggedUser, (p_oReq.balancetype == "0" ? true : false), p_oReq.origin, p_oReq.account, p_oReq.accountcurr,
                    p_oReq.trndate, p_oReq.trnamount, p_oReq.description);
                // The success entry is written only after the correction call returns. If that
                // call throws, the catch writes an error entry instead.
                m_oLoggedUser.StmtAccAudit.AddStmtaccInfoLog(strOpeMsg);
            }
            catch(Exception excp)
            {
                // Here the audit entry holds only the exception message, without the operation
                // text built above.
                m_oLoggedUser.StmtAccAudit.AddStmtaccErrorLog(excp.Message);
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountBalancesCorrect error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Returns one page of account transactions. A single right covers every balance type, and
        /// the request's full transaction filter is copied across. When bGetFiltersList is set, the
        /// reply also gets origin, entity, bank and currency lists plus the raw types JSON text.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountTransactionsListRep AccountTransactionsList(AccountTransactionsListReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("AccountTransactionsList method has been called");

            AccountTransactionsListRep oRep = new AccountTransactionsListRep();
            oRep.error = new Erreur();

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_ACCOUNT_TRANSACTIONS_))
                {
                    oRep.error.number = _RIGHT_ACCOUNT_TRANSACTIONS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                // The profile is read from the same dictionary entry both here and in the
                // constructor call, so both get the same value.
                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                AccountSts.sqlparamstrn sqlparams = new AccountSts.sqlparamstrn();
                sqlparams.sortedColumn = p_oReq.sortedColumn;
                sqlparams.sortOrder = p_oReq.sortOrder;
                sqlparams.pageSize = p_oReq.pageSize;
                sqlparams.currentPage = p_oReq.currentPage;
                // As with balances, a filter object is always created, even when the request sends
                // none.
                sqlparams.filter = new AccountSts.sqlfiltertrn();
                if (p_oReq.filter != null)
                {
                    sqlparams.filter.origin = p_oReq.filter.origin;
                    sqlparams.filter.entity = p_oReq.filter.entity;
                    sqlparams.filter.bank = p_oReq.filter.bank;
                    sqlparams.filter.creditindicator = p_oReq.filter.creditindicator;
                    sqlparams.filter.type = p_oReq.filter.type;
                    sqlparams.filter.account = p_oReq.filter.account;
                    sqlparams.filter.accountcurr = p_oReq.filter.accountcurr;
                    // Exact account matching comes from the request here, unlike the balance list,
                    // where it is forced off.
                    sqlparams.filter.bMatchExactAccount = p_oReq.filter.bMatchExactAccount;
                    sqlparams.filter.libbank = p_oReq.filter.libbank;
                    sqlparams.filter.showcorrect = p_oReq.filter.showcorrect;
                    sqlparams.filter.searchbookingdatefrom = p_oReq.filter.searchbookingdatefrom;
                    sqlparams.filter.searchbookingdateto = p_oReq.filter.searchbookingdateto;
                    sqlparams.filter.searchvaluedatefrom = p_oReq.filter.searchvaluedatefrom;
                    sqlparams.filter.searchvaluedateto = p_oReq.filter.searchvaluedateto;
                    // Each amount bound has a type field next to it, and both the type and the
                    // value are passed through unread.
                    sqlparams.filter.searchamount1type = p_oReq.filter.searchamount1type;
                    sqlparams.filter.searchamount1 = p_oReq.filter.searchamount1;
                    sqlparams.filter.searchamount2type = p_oReq.filter.searchamount2type;
                    sqlparams.filter.searchamount2 = p_oReq.filter.searchamount2;
                    sqlparams.filter.searchdescription = p_oReq.filter.searchdescription;
                    sqlparams.filter.searchreference = p_oReq.filter.searchreference;
                    sqlparams.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    sqlparams.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    sqlparams.filter.searchendid = p_oReq.filter.searchendid;
                    sqlparams.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    sqlparams.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    sqlparams.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    sqlparams.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    sqlparams.filter.searchdebname = p_oReq.filter.searchdebname;
                    sqlparams.filter.searchcredname = p_oReq.filter.searchcredname;
                    sqlparams.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    sqlparams.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    sqlparams.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    sqlparams.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    sqlparams.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    sqlparams.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    sqlparams.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    sqlparams.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    sqlparams.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    sqlparams.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    sqlparams.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    sqlparams.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    sqlparams.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    sqlparams.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    sqlparams.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }
                sqlparams.bGetCount = p_oReq.bGetCount;

                // The transaction call takes no balance flag. Only useintradays comes from the
                // request filter.
                oRep.accounttransactionlist = oAccount.AccountTransactionList(m_oLoggedUser, sqlparams, ref oRep.totalRecords, p_oReq.filter.useintradays);

                XPathNavigator oNavWidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + widget_profile + "']");

                // The origin list follows the same rules as in AccountBalancesList: always loaded
                // for SELFWORKING, otherwise governed by display/origin.
                if (p_oReq.bGetFiltersList)
                {
                    if (widget_profile == "SELFWORKING")
                    {
                        oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                    }
                    else if (oNavWidget != null)
                    {
                        if (oNavWidget.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                        }

                    }

                    oRep.entitylist = oAccount.AdditionalList(m_oLoggedUser, 2);
                    oRep.banklist = oAccount.AdditionalList(m_oLoggedUser, 1);
                    DTSCOMMONPAY.SERVEROBRLib.Currency dtsccy = new DTSCOMMONPAY.SERVEROBRLib.Currency();
                    // The currency list uses the same language mapping as the correction call:
                    // "0C" gives 1036, "0A" gives 1034, and anything else gives 1033.
                    oRep.currencylist = dtsccy.GetCcyList(m_oLoggedUser.Lang == "0C" ? 1036 : m_oLoggedUser.Lang == "0A" ? 1034 : 1033);

                    string sInstallPath = "";
                    Microsoft.Win32.RegistryKey RKey;
                    // The install folder is read from the local machine registry. If the key is
                    // missing, the path stays an empty string.
                    RKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                    if (RKey != null)
                    {
                        sInstallPath = RKey.GetValue("INSTALLPATH").ToString();
                        RKey.Close();
                    }
                    // A backslash is appended when the path does not end with one. For example,
                    // D:\App becomes D:\App\.
                    if (String.Compare(sInstallPath.Substring(sInstallPath.Length - 1, 1), @"\") != 0)
                    {
                        sInstallPath = sInstallPath + @"\";
                    }
                    // The description file is read as raw text and returned unparsed in types. A
                    // missing file throws, and the catch reports that as the reply error.
                    oRep.types = System.IO.File.ReadAllText(sInstallPath + @"\dts_cibdesc.json");
                }
            }
            catch (Exception excp)
            {
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountTransactionsList error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Returns one page of the detail rows for an entry. The request gives intra and identry
        /// together with the same search fields used for transactions. No filter lists are built.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountDetailsListRep AccountDetailsList(AccountDetailsListReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("AccountDetailsList method has been called");

            AccountDetailsListRep oRep = new AccountDetailsListRep();
            oRep.error = new Erreur();
            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_ACCOUNT_DETAILS_))
                {
                    oRep.error.number = _RIGHT_ACCOUNT_DETAILS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                AccountSts.sqlparamsdet sqlparams = new AccountSts.sqlparamsdet();
                sqlparams.sortedColumn = p_oReq.sortedColumn;
                sqlparams.sortOrder = p_oReq.sortOrder;
                sqlparams.pageSize = p_oReq.pageSize;
                sqlparams.currentPage = p_oReq.currentPage;
                sqlparams.filter = new AccountSts.sqlfilterdet();
                if (p_oReq.filter != null)
                {
                    // intra and identry are passed through unchanged along with the other search
                    // fields.
                    sqlparams.filter.intra = p_oReq.filter.intra;
                    sqlparams.filter.identry = p_oReq.filter.identry;
                    sqlparams.filter.type = p_oReq.filter.type;
                    sqlparams.filter.searchdescription = p_oReq.filter.searchdescription;
                    sqlparams.filter.searchreference = p_oReq.filter.searchreference;
                    sqlparams.filter.searchchecknum = p_oReq.filter.searchchecknum;
                    sqlparams.filter.searchinstrid = p_oReq.filter.searchinstrid;
                    sqlparams.filter.searchendid = p_oReq.filter.searchendid;
                    sqlparams.filter.searchtrnid = p_oReq.filter.searchtrnid;
                    sqlparams.filter.searchpayinfoid = p_oReq.filter.searchpayinfoid;
                    sqlparams.filter.searchaccsrvref = p_oReq.filter.searchaccsrvref;
                    sqlparams.filter.searchmdteid = p_oReq.filter.searchmdteid;
                    sqlparams.filter.searchdebname = p_oReq.filter.searchdebname;
                    sqlparams.filter.searchcredname = p_oReq.filter.searchcredname;
                    sqlparams.filter.searchtrnamount1type = p_oReq.filter.searchtrnamount1type;
                    sqlparams.filter.searchtrnamount1 = p_oReq.filter.searchtrnamount1;
                    sqlparams.filter.searchtrnamount2type = p_oReq.filter.searchtrnamount2type;
                    sqlparams.filter.searchtrnamount2 = p_oReq.filter.searchtrnamount2;
                    sqlparams.filter.searchinstramount1type = p_oReq.filter.searchinstramount1type;
                    sqlparams.filter.searchinstramount1 = p_oReq.filter.searchinstramount1;
                    sqlparams.filter.searchinstramount2type = p_oReq.filter.searchinstramount2type;
                    sqlparams.filter.searchinstramount2 = p_oReq.filter.searchinstramount2;
                    sqlparams.filter.searchcontramount1type = p_oReq.filter.searchcontramount1type;
                    sqlparams.filter.searchcontramount1 = p_oReq.filter.searchcontramount1;
                    sqlparams.filter.searchcontramount2type = p_oReq.filter.searchcontramount2type;
                    sqlparams.filter.searchcontramount2 = p_oReq.filter.searchcontramount2;
                    sqlparams.filter.searchtrnamountcurr = p_oReq.filter.searchtrnamountcurr;
                    sqlparams.filter.searchinstramountcurr = p_oReq.filter.searchinstramountcurr;
                    sqlparams.filter.searchcontramountcurr = p_oReq.filter.searchcontramountcurr;
                }
                sqlparams.bGetCount = p_oReq.bGetCount;

                // The detail call takes no balance or intraday flag. Only the paging, the filter
                // and the count request reach it.
                oRep.accountdetaillist = oAccount.AccountDetailList(m_oLoggedUser, sqlparams, ref oRep.totalRecords);
            }
            catch (Exception excp)
            {
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountDetailsList error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountOptionsGetRep AccountOptionsGet()
        {
            if (Debug)
                Console.WriteLine("AccountOptionsGet method has been called");

            AccountOptionsGetRep oRep = new AccountOptionsGetRep();
            oRep.error = new Erreur();

            try
            {
                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, widget_profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                // The options are written straight into the reply through the ref argument.
                oAccount.AccountOptionsGet(m_oLoggedUser, ref oRep.options);

                if (widget_profile == "SELFWORKING")
                {
                    oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                }
                else
                {
                    XPathNavigator oNavWidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKACCOUNT']/model[@m = '" + widget_profile + "']");

                    if (oNavWidget != null)
                    {
                        if (oNavWidget.SelectSingleNode("display/copyrights").ToString() == "false")
                        {
                            oRep.copyrights = false;
                        }
                        if (oNavWidget.SelectSingleNode("display/origin").ToString() == "false")
                        {
                            oRep.originlist = null;
                        }
                        else
                        {
                            oRep.originlist = oAccount.AdditionalList(m_oLoggedUser, 1000);
                        }
                    }
                }

                // The entity and bank lists are always returned by this call, not just on request.
                oRep.entitylist = oAccount.AdditionalList(m_oLoggedUser, 2);
                oRep.banklist = oAccount.AdditionalList(m_oLoggedUser, 1);
                string sInstallPath = "";
                Microsoft.Win32.RegistryKey RKey;
                // The same registry lookup and path handling as in AccountTransactionsList supply
                // the folder of the types file.
                RKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\XRT\Common");
                if (RKey != null)
                {
                    sInstallPath = RKey.GetValue("INSTALLPATH").ToString();
                    RKey.Close();
                }
                if (String.Compare(sInstallPath.Substring(sInstallPath.Length - 1, 1), @"\") != 0)
                {
                    sInstallPath = sInstallPath + @"\";
                }
                // The raw JSON text is returned unparsed, as in the transaction list.
                oRep.types = System.IO.File.ReadAllText(sInstallPath + @"\dts_cibdesc.json");
            }
            catch (Exception excp)
            {
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountOptionsGet error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }

        /// <summary>
        /// Saves the user's account options. The right must be held, and the outcome is audited
        /// under the OptionsSave label. The request options are copied one by one into
        /// AccountOption objects and handed to AccountSts in a single call.
        /// </summary>
        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public AccountOptionsSaveRep AccountOptionsSave(AccountOptionsSaveReq p_oReq)
        {
            if (Debug)
                Console.WriteLine("AccountOptionsSave method has been called");

            AccountOptionsSaveRep oRep = new AccountOptionsSaveRep();
            oRep.error = new Erreur();
            // The label is loaded before the try, so the permission and success audit entries
            // share the same text.
            var updatelabel = UMAPILib.UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtacc.OptionsSave", m_oAuditLang);

            try
            {
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_ACCOUNT_OPTIONS_))
                {
                    // A refused save is audited as the label followed by the permission message.
                    m_oLoggedUser.StmtAccAudit.AddStmtaccErrorLog(string.Format("{0} : {1}", updatelabel, _PERMISSION_ERROR_MSG_));

                    oRep.error.number = _RIGHT_ACCOUNT_OPTIONS_;
                    oRep.error.description = _PERMISSION_ERROR_MSG_;
                    return oRep;
                }

                string widget_profile = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile;
                AccountSts oAccount = new AccountSts(m_objNavXmlWidget, widget_profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser);
                oAccount.Debug = Debug;

                List<AccountSts.AccountOption> options = new List<AccountSts.AccountOption>();
                // Options are copied in request order, keeping only name and value. A null options
                // list throws inside the try, so it is audited and returned as an error.
                p_oReq.options.ForEach(opt =>
                {
                    AccountSts.AccountOption oOption = new AccountSts.AccountOption();
                    oOption.name = opt.name;
                    oOption.value = opt.value;
                    options.Add(oOption);
                });

                // All options are saved in one call, and the success entry below is written only
                // after that call returns.
                oAccount.AccountOptionsSave(m_oLoggedUser, options);

                m_oLoggedUser.StmtAccAudit.AddStmtaccInfoLog(updatelabel);
            }
            catch (Exception excp)
            {
                // On failure, only the exception message is audited, without the OptionsSave
                // label.
                m_oLoggedUser.StmtAccAudit.AddStmtaccErrorLog(excp.Message);
                oRep.error.number = excp.HResult;
                oRep.error.description = excp.Message;
                if (Debug)
                    Console.WriteLine("AccountOptionsSave error : HResult = [" + excp.HResult + "] ,Message = [" + excp.Message + "], StackTrace = [" + excp.StackTrace + "]");
                return oRep;
            }
            return oRep;
        }
        #endregion
    }
}

/*
 * Exposes bank-statement deletion-setup activation and deactivation, PDF publishing of statements,
 * and audit display options as service operations, together with the rights numbers, error texts
 * and request and response shapes they use. Each operation picks a per-workgroup widget entry from
 * m_dicWidgetInfo, keyed first by m_strWebWorkgroup and then by a widget name, to get the model
 * profile and init catalog for the data class it creates. Access rights are checked through
 * m_oLoggedUser.IsAllowedTo before any change or export, and deletion changes are written to the
 * user's StmtDelAudit log. Failures are not thrown to the caller: each catch copies the
 * exception's HResult and message into response.error.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.Text;
using System.Web;
using System.Xml.Serialization;

using UMAPILib;
using UmapiEnums = UMAPILib.UmapiEnums;
using System.Text.RegularExpressions;
using System.Xml.XPath;
using System.Diagnostics;
using System.Threading;
using SwaggerWcf.Attributes;
using DevTrends.WCFDataAnnotations;
using System.ComponentModel.DataAnnotations;
using System.Data;
using System.Security.Cryptography;
using System.IO.Compression;
using System.Net.NetworkInformation;
using System.Data.SqlClient;
using DALLEMEX;
using System.Linq.Expressions;

namespace TorsaTo
{
    public partial class BKSTMT : IBKSTMT
    {
        /// <summary>
        /// Texts placed in error.description and appended to audit log lines, as "auditText :
        /// message", when an operation is refused.
        /// </summary>
        private static string _PERMISSION_ERROR_MSG_ = "Permission error";
        private static string _4EYES_ERROR_MSG_ = "4 eyes error";
        private static string _ACTIVATED_ERROR_MSG_ = "Activation error";
        private static string _DATA_PERMISSION_ERROR_MSG_ = "Data permission error";
        /// <summary>
        /// Returned in error.number by DeleteActivate and DeleteDeactivate when at least one item
        /// was skipped under the four-eyes rule.
        /// </summary>
        private static int _4EYES_ERROR_ = 100;
        private static int _ACTIVATED_ERROR_ = 101;

        /// <summary>
        /// Rights numbers below are cast to UmapiEnums.UmapiFunctionsEnum for IsAllowedTo; when a
        /// check fails, the same number is returned as error.number so the caller can tell which
        /// right was missing.
        /// </summary>
        private static int _STMT_IMPORT_CREATE_JOB_ = 6441;
        private static int _STMT_IMPORT_FOLLOW_JOB_ = 6442;

        private static int _RIGHT_ACCOUNT_BALANCES_ = 6450;
        private static int _RIGHT_ACCOUNT_BALANCES_VAL_ = 6451;

        private static int _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_ = 6406;
        private static int _RIGHT_ACCOUNT_CONSOLIDATED_BALANCES_VAL_ = 6407;

        private static int _RIGHT_ACCOUNT_HISTO_ = 6452;
        private static int _RIGHT_ACCOUNT_HISTO_VAL_ = 6453;

        private static int _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_ = 6408;
        private static int _RIGHT_ACCOUNT_CONSOLIDATED_HISTO_VAL_ = 6409;

        private static int _RIGHT_ACCOUNT_BALANCE_CORRECT_ = 6454;
        private static int _RIGHT_ACCOUNT_BALANCE_CORRECT_VAL_ = 6455;

        /// <summary>
        /// Checked by PublishingPdf for the TRNACCOUNT and STMTACCOUNT types.
        /// </summary>
        private static int _RIGHT_ACCOUNT_TRANSACTIONS_ = 6460;
        private static int _RIGHT_ACCOUNT_DETAILS_ = 6461;
        private static int _RIGHT_ACCOUNT_OPTIONS_ = 6405;

        private static int _RIGHT_INTRADAY_BALANCES_ = 6412;
        private static int _RIGHT_INTRADAY_CONSOLIDATED_BALANCES_ = 6414;
        /// <summary>
        /// Checked by PublishingPdf for the TRNINTRADAY type.
        /// </summary>
        private static int _RIGHT_INTRADAY_TRANSACTIONS_ = 6417;
        private static int _RIGHT_INTRADAY_DETAILS_ = 6418;
        private static int _RIGHT_INTRADAY_OPTIONS_ = 6415;

        private static int _RIGHT_OPERATION_NOTIFICATIONS_ = 6422;
        private static int _RIGHT_OPERATION_HISTO_ = 6423;
        private static int _RIGHT_OPERATION_CONSOLIDATED_NOTIFICATIONS_ = 6428;
        private static int _RIGHT_OPERATION_CONSOLIDATED_HISTO_ = 6429;
        /// <summary>
        /// Checked by PublishingPdf for the TRNOPE and STMTOPE types.
        /// </summary>
        private static int _RIGHT_OPERATION_TRANSACTIONS_ = 6425;
        private static int _RIGHT_OPERATION_DETAILS_ = 6426;
        private static int _RIGHT_OPERATION_OPTIONS_ = 6497;

        private static int _RIGHT_STATUS_FILES_ = 6542;
        private static int _RIGHT_STATUS_REMITTANCES_ = 6544;
        private static int _RIGHT_STATUS_TRANSACTIONS_ = 6546;
        private static int _RIGHT_STATUS_OPTIONS_ = 6547;

        private static int _RIGHT_EXPORT_SETUP_ACCESS_ = 6472;
        private static int _RIGHT_EXPORT_SETUP_CREATE_ = 6473;
        private static int _RIGHT_EXPORT_SETUP_EDIT_ = 6474;
        private static int _RIGHT_EXPORT_SETUP_UPDATE_ = 6475;
        private static int _RIGHT_EXPORT_SETUP_DELETE_ = 6476;
        private static int _RIGHT_EXPORT_SETUP_ACTIVATE_ = 6477;
        private static int _RIGHT_EXPORT_SETUP_DEACTIVATE_ = 6478;
        private static int _RIGHT_EXPORT_DOC_LIST_ = 6466;
        private static int _RIGHT_EXPORT_DOC_MANAGE_ = 6467;

        private static int _RIGHT_REPORT_SETUP_ACCESS_ = 6482;
        private static int _RIGHT_REPORT_SETUP_CREATE_ = 6483;
        private static int _RIGHT_REPORT_SETUP_EDIT_ = 6484;
        private static int _RIGHT_REPORT_SETUP_UPDATE_ = 6485;
        private static int _RIGHT_REPORT_SETUP_DELETE_ = 6486;
        private static int _RIGHT_REPORT_SETUP_ACTIVATE_ = 6487;
        private static int _RIGHT_REPORT_SETUP_DEACTIVATE_ = 6488;
        private static int _RIGHT_REPORT_DOC_LIST_ = 6491;
        private static int _RIGHT_REPORT_DOC_MANAGE_ = 6492;

        private static int _RIGHT_GROUP_LIST_ = 6501;
        private static int _RIGHT_GROUP_CREATE_ = 6503;
        private static int _RIGHT_GROUP_UPDATE_ = 6504;
        private static int _RIGHT_GROUP_DELETE_ = 6505;
        private static int _RIGHT_GROUP_DETAILS_ = 6502;

        /// <summary>
        /// DeleteActivate checks _RIGHT_DELETE_SETUP_ACTIVATE_ and DeleteDeactivate checks
        /// _RIGHT_DELETE_SETUP_DEACTIVATE_; the other delete rights are not read by the operations
        /// here.
        /// </summary>
        private static int _RIGHT_DELETE_SETUP_ACCESS_ = 6531;
        private static int _RIGHT_DELETE_SETUP_CREATE_ = 6533;
        private static int _RIGHT_DELETE_SETUP_EDIT_ = 6532;
        private static int _RIGHT_DELETE_SETUP_UPDATE_ = 6534;
        private static int _RIGHT_DELETE_SETUP_DELETE_ = 6535;
        private static int _RIGHT_DELETE_SETUP_ACTIVATE_ = 6536;
        private static int _RIGHT_DELETE_SETUP_DEACTIVATE_ = 6537;

        /// <summary>
        /// When true, every operation writes a call trace and error details to the console, the
        /// flag is copied onto each data object it creates, and PublishingPdf leaves its temporary
        /// PDF on disk.
        /// </summary>
        public static bool Debug = false;

        public static string DefaultWidgetModel = "";

        /// <summary>
        /// Events keyed by workgroup; DeleteActivate sets the Task3 event of the user's workgroup
        /// after each activated item, which releases one thread waiting on that AutoResetEvent.
        /// </summary>
        public static Dictionary<string, AutoResetEvent> ShutdownStmtEventTask1 = null;
        public static Dictionary<string, AutoResetEvent> ShutdownStmtEventTask3 = null;

        /// <summary>
        /// Navigator over the widget XML definitions; it is passed to every data class created
        /// here, and AuditOptionsGet queries it by widget and model name.
        /// </summary>
        private static XPathNavigator m_objNavXmlWidget = null;
        /// <summary>
        /// Outer key is the web workgroup, inner key a widget name such as BKDELETE or BKACCOUNT; a
        /// missing key throws KeyNotFoundException, which the operations' catch blocks return as an
        /// error.
        /// </summary>
        private static Dictionary<string, WidgetInfo> m_dicWidgetInfo = new Dictionary<string, WidgetInfo>();

        /// <summary>
        /// Widget names in the same spelling used as inner keys of DicoWidgetInfos, for example
        /// BKDELETE and BKAUDIT.
        /// </summary>
        private static string[] m_arrListWidget = new string[] {
                "BKACCOUNT",  //  Bank statement account
                "BKIMPORT",
                "BKINTRADAY",  //  Bank statement intraday
                "BKOPERATION", //  Bank statement operation
                "BKSTATUS",  //  Bank statement status
                "BKEXPORT",
                "BKREPORT",
                "BKGROUP",
                "BKDELETE",    //  Deletion
                "BKAUDIT"    // audit
            };

        // Class for json file
        private class defaultwidgetmodel
        {
            /// <summary>
            /// Each entry pairs a tenant with a model and an init catalog, the same pair that
            /// WidgetInfos holds as Profile and InitCatalog.
            /// </summary>
            public string tenant { get; set; }
            public string model { get; set; }
            public string initcatalog { get; set; }
        }

        /// <summary>
        /// Root object whose defaultwidgetmodel property holds the list of per-tenant entries.
        /// </summary>
        private class WidgetDefaultModelList
        {
            public List<defaultwidgetmodel> defaultwidgetmodel { get; set; }
        }

        private class WidgetInfos
        {
            /// <summary>
            /// Profile is the model name handed to the data classes; the value SELFWORKING makes
            /// AuditOptionsGet skip the XML model lookup.
            /// </summary>
            public string Profile { get; set; }
            public string InitCatalog { get; set; }
        }

        private class WidgetInfo
        {
            /// <summary>
            /// Maps a widget name to its profile and catalog for one workgroup.
            /// </summary>
            public Dictionary<string, WidgetInfos> DicoWidgetInfos { get; set; }
        }

        public class Erreur
        {
            /// <summary>
            /// A number of 0 with an empty description means success; otherwise number holds a
            /// right number, _4EYES_ERROR_, or an exception's HResult.
            /// </summary>
            public int number = 0;
            public string description = "";
        }

        public class WidgetImportParamRep
        {
            public Erreur error;
            /// <summary>
            /// Defaults of true and SELFWORKING apply when nothing else is set on the response.
            /// </summary>
            public bool copyrights = true;
            public string widgetprofile = "SELFWORKING";
        }
        //BEGIN DELETE - ACTIVATE  

        // --------------------------------------------------------------------------------------
        // BKSTMT.DeleteActivate

        public class BsPostImportReq
        {
            /// <summary>
            /// The regex only allows the base64 alphabet and padding; RegularExpressionAttribute
            /// requires the whole value to match, so any space or line break fails validation.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9+/=]+", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Description = "JSON flow zipped with gzip and base64 encoded", Required = true, Example = "H4sICCcIEVsAC3Z0c19vay5qc29uAI2UX2vCMBTF3wW/Q+nz2PrP1u0t1lYCW3WpgjD2EGuUgE0ljTCRffcl7XRWltrz0kv5nZubkzYno98zDMOcc8xKnAlaMPPF+KjfSp0u1Q01P+6JJM05ioD5cA3BsjxQtgVbwsQIhgoCEwRjNJu5rttkx2QlCt4JhYwKioXsPMNcHBOcV+unYBIZMQJJGN3h1dR4B9fKZTuuN/CD4XOrJywOTHD5WFdLxei/4dUgduskNdepGcgy0RmstxKjwLeVHCX3T56nM57Pzm4CI8LIhmYU82a66QzARIvejBulTTLkZE1/Y2rreOY6tgPb8weTTidRlL6B5XKpRbs2vYQapUNvIKUiDQL/Ir1Pk+nVHwNyNYViBpbUo2XdQcckozneJSvlcbRwVW4IF+GBc8KyY7WBBdIaEJG0BOss3hfwFY6QOhbLfrL8J3uodUZfJDuoYoxF5bZsy3esFgciuKyuFFPeE+k00YJQHhAOi3yP2RGyNc2wDLZaQmtZcHVv3MBn9rsqPvs9WfwAoFfQLuUEAAA=")]
            public string file { get; set; }

            /// <summary>
            /// One to 128 word characters, matched against the whole value.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("\\w{1,128}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Description = "Client identifier initied.", Required = true, Example = "SXA")]
            public string origin { get; set; }

            /// <summary>
            /// Accepts only the codes "0", "1" or "2", passed as strings.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1", "2" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "0:Remplace, 1:Ajout, 2:Erreur", Required = true, Example = "0")]
            public string mode { get; set; }

            /// <summary>
            /// Only the listed format codes are accepted, compared as exact strings.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "AFB120", "CAMT053", "AEB43", "MT940", "XRTCERG", "CAMT052" ,"MT942", "CAMT054" ,"AFB240","CAMT086" ,"JSON", "PAIN002"}, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "Statement format", Required = true, Example = "AFB120")]
            public string format { get; set; }

            /// <summary>
            /// Statement family code from "1" to "5" as listed in the description.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "1","2","3","4","5" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "1:Account Statement, 2:Intraday Statement, 3:Operation Statement, 4:Fees Statement, 5:Status Statement", Required = true, Example = "1")]
            public string type { get; set; }

            /// <summary>
            /// "1" requests the continuity check and "0" skips it.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0","1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "0:Do not continuity check, 1:Do continuity check", Required = true, Example = "1")]
            public string ctrlconti { get; set; }

            /// <summary>
            /// "1" requests the integrity check and "0" skips it.
            /// </summary>
            [DataMember]
            [Required]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "0:Do not integrity check, 1:Do integrity check", Required = true, Example = "1")]
            public string ctrlinte { get; set; }
        }
        public class BsPostImportRep
        {
            /// <summary>
            /// Job identifier returned to the caller, with error carrying the outcome.
            /// </summary>
            public string idjob;
            public BKSTMT.Erreur error;
        }

        //BEGIN BKSTMT.DeleteActivate

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BKSTMT.DeleteActivateRep DeleteActivate(BKSTMT.DeleteActivateReq p_oReq)
        {
            // Activates each listed deletion setup. An empty or null list returns at once with
            // error 0 and no successlist. The first id is loaded before the rights check, so even
            // a refusal is logged with the setup's name and origin. Items are handled in order;
            // one failing the four-eyes rule is skipped while the others proceed. Example: ids
            // "12" and "15", four-eyes on, and the current user made the last action on 15: 12 is
            // activated, successlist is ["12"] and error.number is 100.
            if (Debug)
                Console.WriteLine("DeleteActivate method has been called");

            BKSTMT.DeleteActivateRep response = new BKSTMT.DeleteActivateRep();
            response.error = new BKSTMT.Erreur();

            if (p_oReq.deleteslist == null || p_oReq.deleteslist.Length == 0)
            {
                return response;
            }
            // This id-based audit text is used if loading the first element throws, because the
            // named form is only built after a successful lookup.
            string auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Activate.Id", m_oAuditLang), p_oReq.deleteslist[0]);

            // successlist is created only past the empty-list return, so callers can find it null
            // when nothing was sent.
            response.successlist = new List<string>();
            string itemerror = null;

            try
            {
                // Profile and InitCatalog come from the BKDELETE entry of the current workgroup.
                string model = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile;
                DELETESTMT dbdelete = new DELETESTMT(m_objNavXmlWidget, model, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog, m_oLoggedUser, null) { Debug = Debug };
                DELETESTMT.Delete finddelete = new DELETESTMT.Delete();
                // Int64.Parse throws on a non-numeric id, and the catch then returns the exception
                // as the error.
                dbdelete.GetDeleteFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.deleteslist[0]), ref finddelete);
                auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Activate", m_oAuditLang), finddelete.name, finddelete.origin);

                // This check happens once for the whole list, not per item, so a refused user
                // changes nothing.
                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_ACTIVATE_))
                {
                    m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, _PERMISSION_ERROR_MSG_));
                    response.error.number = _RIGHT_DELETE_SETUP_ACTIVATE_;
                    response.error.description = _PERMISSION_ERROR_MSG_;

                    return response;
                }

                // FourEyesBankdelete comes from the user's password policy; when it is off, every
                // item is processed regardless of who last changed it.
                var policy = new PasswordPolicyWeb(m_oLoggedUser);
                bool fourEyes = policy.FourEyesBankdelete;
                bool eyesFlag = false;

                for (int i = 0; i < p_oReq.deleteslist.Length; i++)
                {
                    // The same finddelete object is passed by ref and refilled for each id, and
                    // the audit text is rebuilt so each log line names the current item.
                    dbdelete.GetDeleteFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.deleteslist[i]), ref finddelete);
                    auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Activate", m_oAuditLang), finddelete.name, finddelete.origin);

                    // itemerror is set only after the lookup succeeds; on an exception it holds
                    // the last id that reached this line, which is returned as response.itemerror.
                    itemerror = p_oReq.deleteslist[i];

                    // The four-eyes rule refuses an item whose last action was made by the same
                    // web user who is now asking to activate it.
                    if (fourEyes && finddelete.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, _4EYES_ERROR_MSG_));
                        eyesFlag = true;
                    }
                    else
                    {
                        dbdelete.DeleteActivate(m_oLoggedUser, finddelete);

                        // The event is set only when the workgroup has an entry in the dictionary.
                        if (ShutdownStmtEventTask3.ContainsKey(m_oLoggedUser.Workgroup))
                        {
                            ShutdownStmtEventTask3[m_oLoggedUser.Workgroup].Set();
                        }                        

                        response.successlist.Add(itemerror);
                        m_oLoggedUser.StmtDelAudit.AddStmtdelInfoLog(auditstrcode);                       
                    }
                }

                // The four-eyes error is returned after the loop, so successlist still reports the
                // items that were activated.
                if (eyesFlag)
                {
                    response.error.number = _4EYES_ERROR_;
                    response.error.description = _4EYES_ERROR_MSG_;
                    return response;
                }
            }
            catch (Exception err)
            {
                // An exception stops the loop; items handled before it stay activated and remain
                // in successlist.
                m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, err.Message));
                if (itemerror != null)
                    response.itemerror = itemerror;
                response.error.number = err.HResult;
                response.error.description = err.Message;
                if (Debug)
                    Console.WriteLine("DeleteActivate error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                return response;
            }

            return response;
        }

        //END BKSTMT.DeleteActivate
        //BEGIN BKSTMT.DeleteDeactivate

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BKSTMT.DeleteDeactivateRep DeleteDeactivate(BKSTMT.DeleteDeactivateReq p_oReq)
        {
            // Mirrors DeleteActivate with the deactivate right, the Deactivate audit texts and
            // DELETESTMT.DeleteDeactivate, including the empty-list return, the once-per-list
            // rights check and the per-item four-eyes skip; unlike activation, no shutdown event
            // is set.
            if (Debug)
                Console.WriteLine("DeleteDeactivate method has been called");

            BKSTMT.DeleteDeactivateRep response = new BKSTMT.DeleteDeactivateRep();
            response.error = new BKSTMT.Erreur();

            if (p_oReq.deleteslist == null || p_oReq.deleteslist.Length == 0)
            {
                return response;
            }
            string auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Deactivate.Id", m_oAuditLang), p_oReq.deleteslist[0]);

            response.successlist = new List<string>();
            string itemerror = null;

            try
            {
                string model = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].Profile;
                DELETESTMT dbdelete = new DELETESTMT(m_objNavXmlWidget, model, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKDELETE"].InitCatalog, m_oLoggedUser, null) { Debug = Debug };
                DELETESTMT.Delete finddelete = new DELETESTMT.Delete();
                // The first element is loaded before the rights check so a refusal is logged with
                // its name and origin.
                dbdelete.GetDeleteFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.deleteslist[0]), ref finddelete);
                auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Deactivate", m_oAuditLang), finddelete.name, finddelete.origin);

                if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_DELETE_SETUP_DEACTIVATE_))
                {
                    m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, _PERMISSION_ERROR_MSG_));
                    response.error.number = _RIGHT_DELETE_SETUP_DEACTIVATE_;
                    response.error.description = _PERMISSION_ERROR_MSG_;

                    return response;
                }

                var policy = new PasswordPolicyWeb(m_oLoggedUser);
                bool fourEyes = policy.FourEyesBankdelete;
                bool eyesFlag = false;
                for (int i = 0; i < p_oReq.deleteslist.Length; i++)
                {
                    dbdelete.GetDeleteFromElmntid(m_oLoggedUser, Int64.Parse(p_oReq.deleteslist[i]), ref finddelete);
                    auditstrcode = string.Format(UMAPIException.resourceManager.GetString("Audit.Bkstmt.Stmtdel.Deactivate", m_oAuditLang), finddelete.name, finddelete.origin);

                    itemerror = p_oReq.deleteslist[i];

                    // Same four-eyes rule as activation: the user who made the last action cannot
                    // be the one deactivating.
                    if (fourEyes && finddelete.lastactionuser == m_strWebUser)
                    {
                        m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, _4EYES_ERROR_MSG_));
                        eyesFlag = true;
                    }
                    else
                    {
                        dbdelete.DeleteDeactivate(m_oLoggedUser, finddelete);
                        response.successlist.Add(itemerror);
                        m_oLoggedUser.StmtDelAudit.AddStmtdelInfoLog(auditstrcode);
                    }
                }

                // Reported after the loop so successlist keeps the deactivated items.
                if (eyesFlag)
                {
                    response.error.number = _4EYES_ERROR_;
                    response.error.description = _4EYES_ERROR_MSG_;
                    return response;
                }
            }
            catch (Exception err)
            {
                // Items deactivated before the exception stay changed and listed in successlist.
                m_oLoggedUser.StmtDelAudit.AddStmtdelErrorLog(string.Format("{0} : {1}", auditstrcode, err.Message));
                if (itemerror != null)
                    response.itemerror = itemerror;
                response.error.number = err.HResult;
                response.error.description = err.Message;
                if (Debug)
                    Console.WriteLine("DeleteDeactivate error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                return response;
            }

            return response;
        }

        //END BKSTMT.DeleteDeactivate
        //BEGIN STMT.PublishingPdf

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BKSTMT.PublishingPdfRep PublishingPdf(BKSTMT.PublishingPdfReq p_oReq)
        {
            // Dispatches on p_oReq.type to the account, intraday or operation data class, each
            // guarded by its transactions right. Each branch writes a PDF to a temp file named
            // after a fresh GUID, which is also returned as pdfref, zips it and returns the
            // archive as base64 in pdffile. If no file was produced, pdfref is still set, pdffile
            // stays unset and no error is raised.
            if (Debug)
                Console.WriteLine("PublishingPdf method has been called");

            BKSTMT.PublishingPdfRep response = new BKSTMT.PublishingPdfRep();
            response.error = new BKSTMT.Erreur();
            // Kept outside the try so the cleanup after the catch can delete the file whatever
            // happened; it stays empty when a rights check returns early.
            string tmpfilepdf = "";

            try
            {
                switch (p_oReq.type)
                {
                    case "TRNACCOUNT":
                    case "STMTACCOUNT":
                        // Refusal returns before any file is created.
                        if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_ACCOUNT_TRANSACTIONS_))
                        {
                            response.error.number = _RIGHT_ACCOUNT_TRANSACTIONS_;
                            response.error.description =_PERMISSION_ERROR_MSG_;
                            return response;
                        }

                        ACCTSTMT acctstmt = new ACCTSTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKACCOUNT"].InitCatalog, m_oLoggedUser) { Debug = Debug };

                        response.pdfref = Guid.NewGuid().ToString();
                        // Example: with a temp path of C:\Temp\ and GUID 1b2c..., the file is
                        // C:\Temp\1b2c..._publishing.pdf.
                        tmpfilepdf = Path.GetTempPath() + response.pdfref + "_publishing.pdf";

                        // The data class uses the user's active connection for its queries.
                        acctstmt.DsnFi = m_oLoggedUser.ActiveConnection;

                        acctstmt.PublishingPdf(p_oReq.type, p_oReq.listelement, tmpfilepdf);

                        if (File.Exists(tmpfilepdf))
                        {
                            List<string> flsource = new List<string>();
                            flsource.Add(tmpfilepdf);

                            // ZipInFile is given the PDF path and returns the path of the archive,
                            // whose bytes are read and then base64-encoded.
                            byte[] flcontent = File.ReadAllBytes(JsonHelpers.ZipInFile(flsource));
                            response.pdffile = Convert.ToBase64String(flcontent);
                        }

                        break;

                    case "TRNINTRADAY":
                        if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_INTRADAY_TRANSACTIONS_))
                        {
                            response.error.number = _RIGHT_INTRADAY_TRANSACTIONS_;
                            response.error.description = _PERMISSION_ERROR_MSG_;
                            return response;
                        }

                        // Same steps as the account branch, using the BKINTRADAY widget entry.
                        INTRASTMT intrastmt = new INTRASTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKINTRADAY"].InitCatalog, m_oLoggedUser) { Debug = Debug };

                        response.pdfref = Guid.NewGuid().ToString();
                        tmpfilepdf = Path.GetTempPath() + response.pdfref + "_publishing.pdf";

                        intrastmt.DsnFi = m_oLoggedUser.ActiveConnection;

                        intrastmt.PublishingPdf(p_oReq.type, p_oReq.listelement, tmpfilepdf);

                        if (File.Exists(tmpfilepdf))
                        {
                            List<string> flsource = new List<string>();
                            flsource.Add(tmpfilepdf);

                            byte[] flcontent = File.ReadAllBytes(JsonHelpers.ZipInFile(flsource));
                            response.pdffile = Convert.ToBase64String(flcontent);
                        }
                        break;

                    case "TRNOPE":
                    case "STMTOPE":
                        if (!m_oLoggedUser.IsAllowedTo((UmapiEnums.UmapiFunctionsEnum)_RIGHT_OPERATION_TRANSACTIONS_))
                        {
                            response.error.number = _RIGHT_OPERATION_TRANSACTIONS_;
                            response.error.description = _PERMISSION_ERROR_MSG_;
                            return response;
                        }

                        // Same steps as the account branch, using the BKOPERATION widget entry.
                        OPESTMT opestmt = new OPESTMT(m_objNavXmlWidget, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].Profile, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKOPERATION"].InitCatalog, m_oLoggedUser) { Debug = Debug };

                        response.pdfref = Guid.NewGuid().ToString();
                        tmpfilepdf = Path.GetTempPath() + response.pdfref + "_publishing.pdf";

                        opestmt.DsnFi = m_oLoggedUser.ActiveConnection;

                        opestmt.PublishingPdf(p_oReq.type, p_oReq.listelement, tmpfilepdf);

                        if (File.Exists(tmpfilepdf))
                        {
                            List<string> flsource = new List<string>();
                            flsource.Add(tmpfilepdf);

                            byte[] flcontent = File.ReadAllBytes(JsonHelpers.ZipInFile(flsource));
                            response.pdffile = Convert.ToBase64String(flcontent);
                        }
                        break;

                    default:
                        // Any other type lands in the catch, so the caller gets that exception's
                        // HResult with the message "unknown type.".
                        throw new Exception("unknown type.");
                }
            }
            catch (Exception err)
            {
                response.error.number = err.HResult;
                response.error.description = err.Message;
                if (Debug)
                    Console.WriteLine("PublishingPdf error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");
            }

            // The temporary PDF is removed unless Debug is on; File.Exists returns false for the
            // empty path left when no branch created a file.
            if (!Debug && File.Exists(tmpfilepdf))
                File.Delete(tmpfilepdf);

            return response;
        }

        //BEGIN BKSTMT.AuditOptionsGet

        [SwaggerWcfTag("DTS - BANK STATEMENT")]
        public BKSTMT.AuditOptionsGetRep AuditOptionsGet()
        {
            if (Debug)
                Console.WriteLine("AuditOptionsGet method has been called");

            BKSTMT.AuditOptionsGetRep response = new BKSTMT.AuditOptionsGetRep();
            response.error = new BKSTMT.Erreur();

            try
            {
                string lclModel;

                // A workgroup without a BKAUDIT entry throws here and is returned as an error.
                lclModel = m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKAUDIT"].Profile;
                ACCTSTMT dbaudit = new ACCTSTMT(m_objNavXmlWidget, lclModel, m_dicWidgetInfo[m_strWebWorkgroup].DicoWidgetInfos["BKAUDIT"].InitCatalog, m_oLoggedUser) { Debug = Debug };

                // Only named models have a definition in the widget XML to query.
                if (lclModel != "SELFWORKING")
                {
                    // Retrieves XML model informations
                    XPathNavigator navxmlmodelwidget = m_objNavXmlWidget.SelectSingleNode("/widgets/widget[@n = 'BKAUDIT']/model[@m = '" + lclModel + "']");

                    // Get if copyrights is true or false
                    if (navxmlmodelwidget != null)
                    {
                        if (navxmlmodelwidget.SelectSingleNode("display/copyrights").ToString() == "false")
                        {
                            response.copyrights = false;
                        }
                    }
                }
            }
            catch (Exception err)
            {
                response.error.number = err.HResult;
                response.error.description = err.Message;
                if (Debug)
                    Console.WriteLine("AuditOptionsGet error : HResult = [" + err.HResult + "] ,Message = [" + err.Message + "], StackTrace = [" + err.StackTrace + "]");

                return response;
            }
            return response;
        }

        #region Structures

        public class BsFollowImportReq
        {
            /// <summary>
            /// Whole-value match of 1 to 50 letters, digits or hyphens, which fits a GUID written
            /// with hyphens.
            /// </summary>
            [DataMember]
            [Required]
            [RegularExpression("[A-Za-z0-9\\-]{1,50}", ErrorMessage = "Value is not allowed for attribute '{0}'.")]
            [SwaggerWcfProperty(Description = "It is an guid", Required = true, Example = "37166A42-B400-4672-9F4B-54065E3825DC")]
            public string idjob { get; set; }

            /// <summary>
            /// Only the length, up to 128 characters, is checked for origin here, unlike the
            /// word-character regex on BsPostImportReq.
            /// </summary>
            [DataMember]
            [Required]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Client identifier initied.", Required = true, Example = "SXA")]
            public string origin { get; set; }
        }

        public class BsFollowImportRep
        {
            /// <summary>
            /// Follow-up reply: the job id echoed back, the outcome in error, plus file and message
            /// fields.
            /// </summary>
            public string idjob;
            public BKSTMT.Erreur error;
            public string file;
            public string message;
        }
        #endregion Structures
        //END BKSTMT.PublishingPdf

        //BEGIN BALANCE

        public partial class AccountConsolidatedBalancesListFilter
        {
            /// <summary>
            /// "0" selects balances by transaction date and "1" by value date.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "Balance type : 0 for transaction date, 1 for value date", Required = true, Example = "0")]
            public string balancetype { get; set; }

            /// <summary>
            /// Optional filters below only limit the length of free text, up to 128 characters
            /// each.
            /// </summary>
            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Origin", Required = false, Example = "SXA")]
            public string origin { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Bank", Required = false, Example = "BNP")]
            public string bank { get; set; }

            [DataMember]
            [StringLength(128, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Group", Required = false, Example = "GRPSAGE")]
            public string group { get; set; }

            /// <summary>
            /// "&lt;NONE&gt;" is accepted alongside "0" for debtor and "1" for creditor.
            /// </summary>
            [DataMember]
            [EnsureElementInList(new string[] { "<NONE>", "0", "1" }, ErrorMessage = "Value for {0} is incorrect.")]
            [SwaggerWcfProperty(Description = "Credit indicator : 0 (Debtor) or 1 (Creditor)", Required = false, Example = "0")]
            public string creditindicator { get; set; }

            /// <summary>
            /// At most 34 characters; the description allows an exact or partial account number.
            /// </summary>
            [DataMember]
            [StringLength(34, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Exact or partial account number", Required = false, Example = "30001")]
            public string account { get; set; }

            /// <summary>
            /// Currency code of at most 3 characters.
            /// </summary>
            [DataMember]
            [StringLength(3, ErrorMessage = "The attribute '{0}' must be at max {1} characters long.")]
            [SwaggerWcfProperty(Description = "Currency account", Required = false, Example = "EUR")]
            public string accountcurr { get; set; }
        }
    }
}
